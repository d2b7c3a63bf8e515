' Part 026: the forms that manage users and move data (用户管理, 权限列表, 日志查询, 交流管理窗口 and its
' editors, 邮件发送窗口, 交流数据导出/导入, 导出数据, 数据合并, 运行环境, Start).
Imports System.IO

Public Class UsersAndExchangeTests

    Private Shared Function Item(ByVal path As String) As RibbonMenu.RibbonItem
        Dim i As Object = GlobalProperties.RibbonTabs
        For Each name In path.Split("/"c)
            i = i(name)
        Next
        Return i
    End Function

    Private Shared Function Form(ByVal name As String) As WinForm.Form
        Return GlobalProperties.Forms(name)
    End Function

    ''' <summary>Opens the project and logs in as the administrator the user forms are kept for.</summary>
    Private Shared Function OpenAsAdministrator() As String
        Dim folder As String = TestProject.Open()
        TestProject.Sql("insert into user_管理 (用户名, 密码) values (@p0, @p1)", "管理员", "admin")
        LoginTests.LogIn("管理员", "admin")
        GlobalProperties.RibbonTabs("Sys").Select()
        Return folder
    End Function

    <Fact>
    Public Sub AUserGivenRightsLogsInWithOnlyThoseAndIsDeleted()
        OpenAsAdministrator()
        Item("Sys/Guanli/User").PerformClick()
        Dim users As Table = GlobalProperties.Tables("用户管理_Table2")
        Form("用户管理").Controls("Button_7209b524").PerformClick()
        Dim i As Integer = users.Position
        users.Edit(i, "用户名", "张三")
        users.Edit(i, "密码", "zs")
        GlobalProperties.CurrentTable = users
        users.PressCellButton(i, "功能权限")
        Form("权限列表").Controls("TreeView1").Nodes("数据录入").Nodes("媒体资料").Nodes("区域").Checked = True
        Form("权限列表").Controls("Button1").PerformClick()
        Assert.Equal("数据录入;媒体资料;区域", users.Current("功能权限"))
        Form("用户管理").Close()
        LoginTests.LogIn("张三", "zs")
        Assert.True(Item("Sjlr/Mtzl/Qy").Enabled)
        Assert.False(Item("Sjlr/Mtzl/Mtmc").Enabled)
        Assert.False(Item("Sys/Guanli/User").Enabled)
        Form("用户管理").Open()
        users.Position = users.FindRow("用户名='张三'")
        Form("用户管理").Controls("Button_42fc68e8").PerformClick()
        Form("用户管理").Close()
        Assert.Equal(0L, TestProject.Scalar("select count(*) from user_管理 where 用户名='张三'"))
    End Sub

    <Fact>
    Public Sub AUserWithoutAPasswordIsRefusedAnother()
        OpenAsAdministrator()
        Item("Sys/Guanli/User").PerformClick()
        Form("用户管理").Controls("Button_7209b524").PerformClick()
        Dialogs.Reset("OK")
        Form("用户管理").Controls("Button_7209b524").PerformClick()
        Assert.Equal("信息提示|用户名和密码不得为空! ", Dialogs.Seen.Single())
    End Sub

    <Fact>
    Public Sub TheLogIsSearchedByUserAndDate()
        OpenAsAdministrator()
        TestProject.Sql("insert into user_日志 (用户名, 日期, 操作内容) values (@p0, @p1, @p2), (@p3, @p4, @p5), (@p6, @p7, @p8)",
                        "admin", #3/2/2010 9:00:00 AM#, "导出数据", "张三", #3/2/2010#, "导出数据", "admin", #5/1/2010#, "进入系统")
        Item("Sys/Guanli/User/Log").PerformClick()
        Dim f As WinForm.Form = Form("日志查询")
        Dialogs.Reset("OK")
        f.Controls("Button_6c0d735c").PerformClick()
        Assert.Equal("信息提示|请先输入查询条件! ", Dialogs.Seen.Single())
        f.Controls("CheckedComboBox1").Value = "admin"
        f.Controls("DateTimePicker1").Value = #3/1/2010#
        f.Controls("DateTimePicker2").Value = #3/31/2010#
        f.Controls("Button_6c0d735c").PerformClick()
        Dim r As Row = GlobalProperties.Tables("日志查询_Table1").Rows.Single()
        Assert.Equal("导出数据", r("操作内容"))
    End Sub

End Class
