' Part 001: opening, connecting and closing the project.
Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' These tests drive Host.OpenProject and Host.CloseProject on a project folder, scripting the
''' dialog answers with Dialogs.Reset and checking the prompts recorded in Dialogs.Seen. On an open,
''' the stored connection is read from Net/Connect.Ini; when it is missing or fails, the user is
''' asked, and a refusal cancels the open. Closing also asks first, and only a Yes clears the query
''' row, compacts and saves.
''' </summary>
Public Class ProjectEventsTests

    <Fact>
    Public Sub FirstOpenAsksForTheConnectionAndStoresItEncrypted()
        Dim folder As String = TestProject.Copy()
        ' The first queued answer accepts the prompt; the second, written with a leading "=",
        ' gives the connection string as the typed reply.
        Dialogs.Reset("Yes", "=" & TestProject.ConnectionString)
        Assert.True(Host.OpenProject(folder))
        Assert.Equal("系统提示|数据库连接错误, 是否需要修改? ", Dialogs.Seen(0))
        Dim stored As String = File.ReadAllText(Path.Combine(folder, "Net", "Connect.Ini"))
        ' The stored text must differ from the plain string and decrypt back to it with the two
        ' keys, so the file never holds the connection in clear.
        Assert.NotEqual(TestProject.ConnectionString, stored)
        Assert.Equal(TestProject.ConnectionString, EncryptFunction.DecryptText(stored, "KEY1_PLACEHOLDER", "KEY2_PLACEHOLDER"))
        ' A successful open goes on to load the global variables and open 登陆窗口, so both are
        ' checked here.
        Assert.Equal(25, GlobalProperties.Vars.Count)
        Assert.Contains("登陆窗口", GlobalProperties.Forms.OpenLog)
    End Sub

    <Fact>
    Public Sub AnsweringNoOrGivingNoConnectionCancelsTheOpen()
        Dialogs.Reset("No")
        Assert.False(Host.OpenProject(TestProject.Copy()))
        Dim folder As String = TestProject.Copy()
        Dialogs.Reset("Yes", "取消")
        Assert.False(Host.OpenProject(folder))
        ' The warning is the dialog at index 2, after two earlier ones in this open.
        Assert.Equal("系统警告|您刚才设置的连接无效, 无法进入系统! ", Dialogs.Seen(2))
        ' A cancelled open leaves no Connect.Ini behind.
        Assert.False(File.Exists(Path.Combine(folder, "Net", "Connect.Ini")))
    End Sub

    <Fact>
    Public Sub NextOpenConnectsFromTheStoredStringAndAsksAgainWhenItsFileIsGone()
        Dim folder As String = TestProject.Open()
        ' Closing asks for confirmation, so a Yes is queued first.
        Dialogs.Reset("Yes")
        Assert.True(Host.CloseProject())
        Dialogs.Reset()
        Assert.True(Host.OpenProject(folder))
        ' No dialog at all proves that the stored string connected on its own.
        Assert.Empty(Dialogs.Seen)
        Assert.True(GlobalProperties.Forms("登陆窗口").Opened)
        Dialogs.Reset("Yes")
        Assert.True(Host.CloseProject())
        ' Deleting the database makes the stored connection fail, so the next open asks again and
        ' takes the new string.
        File.Delete(Path.Combine(folder, "监测数据库.db"))
        Dialogs.Reset("Yes", "=Data Source=second.db")
        Assert.True(Host.OpenProject(folder))
        Assert.Equal("系统提示|数据库连接错误, 是否需要修改? ", Dialogs.Seen(0))
        Dim c As Connection = GlobalProperties.Connections("监测数据库")
        Assert.Equal("Data Source=second.db", c.ConnectionString)
        Using cmd As New SqliteCommand("select count(*) from sqlite_master where name='user_管理'", c.Open())
            Assert.Equal(1L, CLng(cmd.ExecuteScalar()))
        End Using
        Assert.True(File.Exists(Path.Combine(folder, "second.db")))
    End Sub

    <Fact>
    Public Sub ClosingAsksThenClearsTheQueryRowAndSaves()
        TestProject.Open()
        Dim q As Table = GlobalProperties.Tables("_查询")
        q(0, "I1") = "广州"
        Dialogs.Reset("No")
        ' Answering No cancels the close and leaves the query row as it was.
        Assert.False(Host.CloseProject())
        Assert.Equal("广州", q(0, "I1"))
        Syscmd.Log.Clear()
        Dialogs.Reset("Yes")
        Assert.True(Host.CloseProject())
        Assert.True(q.Rows(0).IsNull("I1"))
        ' Compact must come before Save, and the exit is logged in user_日志.
        Assert.Equal({"Project.Compact", "Project.Save"}, Syscmd.Log)
        Assert.Equal(1L, TestProject.Scalar("select count(*) from user_日志 where 操作内容='退出系统'"))
    End Sub

End Class
