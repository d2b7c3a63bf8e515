' Part 026: the login form and the main window.
Imports Mono.Data.Sqlite

Public Class LoginTests

    Public Shared Sub LogIn(Optional ByVal user As String = "admin", Optional ByVal password As String = "admin")
        Dim f As WinForm.Form = GlobalProperties.Forms("登陆窗口")
        f.Controls("ComboBox1").Value = user
        f.Controls("TextBox1").Value = password
        f.Controls("Button_8b6c92c4").PerformClick()
    End Sub

    Public Shared Function LogCount(ByVal text As String) As Long
        Using cmd As New SqliteCommand("select count(*) from user_日志 where 操作内容=@t", GlobalProperties.Connections("监测数据库").Open())
            cmd.Parameters.AddWithValue("@t", text)
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    <Fact>
    Public Sub SeededUserLogsInAndGetsRightsAndTheDateRange()
        TestProject.Open()
        Dim f As WinForm.Form = GlobalProperties.Forms("登陆窗口")
        Assert.True(f.Opened)
        Assert.Contains("admin", CStr(f.Controls("ComboBox1").ComboList))
        LogIn()
        Assert.False(f.Opened)
        Assert.Equal("admin", GlobalProperties.Vars("User"))
        Assert.Equal("(日期>='2010-1-1' And 日期<='2011-2-28')", GlobalProperties.Vars("Rqqx"))
        Assert.Equal(1L, LogCount("进入系统"))
        Assert.True(GlobalProperties.Forms("主窗口").Opened)
    End Sub

    <Fact>
    Public Sub AWrongPasswordKeepsTheFormOpenAndLogsNothing()
        TestProject.Open()
        Dialogs.Reset("OK")
        LogIn("admin", "wrong")
        Assert.Equal("信息提示|用户名或密码不正确,请重新输入! ", Dialogs.Seen.Single())
        Assert.True(GlobalProperties.Forms("登陆窗口").Opened)
        Assert.Equal(0L, LogCount("进入系统"))
    End Sub

End Class
