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

    ''' <summary>Adds an entry through the exchange manager's editor (and a second), edits its name, deletes it; the list file stays encrypted.</summary>
    Private Shared Sub AddEditDelete(ByVal folder As String, ByVal ribbon As String, ByVal editor As String, ByVal ok As String, ByVal file As String, ByVal ParamArray values() As String)
        Item(ribbon).PerformClick()
        Dim m As WinForm.Form = Form("交流管理窗口")
        Dim list As Object = m.Controls("ListBox1")
        For Each name In {values(0), "乙"}
            m.Controls("Button_0d2c3233").PerformClick()
            For i As Integer = 0 To values.Length - 1
                Form(editor).Controls("TextBox" & (i + 1)).Value = If(i = 0, name, values(i))
            Next
            Form(editor).Controls(ok).PerformClick()
        Next
        Assert.Equal(values(0) & "|乙", list.ComboList)
        Assert.DoesNotContain(values(1), System.IO.File.ReadAllText(Path.Combine(folder, "Net", file)))
        list.SelectedIndex = 0
        m.Controls("Button_08c5dc6c").PerformClick()
        Assert.Equal(values(1), Form(editor).Controls("TextBox2").Value)
        Form(editor).Controls("TextBox1").Value = values(0) & "2"
        Form(editor).Controls(ok).PerformClick()
        Assert.Equal(values(0) & "2|乙", list.ComboList)
        list.SelectedIndex = 0
        m.Controls("Button_e3f1de96").PerformClick()
        Assert.Equal("乙", list.ComboList)
        m.Close()
    End Sub

    <Fact>
    Public Sub MailAccountsRecipientsWebLinksAndFtpSitesAreAddedEditedAndDeleted()
        Dim folder As String = OpenAsAdministrator()
        AddEditDelete(folder, "Sys/Tool/Mail/mail", "编辑邮箱帐户", "Button_151bfa2c", "MailList.Txt", "工作邮箱", "127.0.0.1", "25", "jc", "pw", "jc@example.com")
        AddEditDelete(folder, "Sys/Tool/Mail/ToMail", "编辑收件人", "Button_47749f8a", "ToMailList.Txt", "张三", "zhang@example.com")
        AddEditDelete(folder, "Sys/Tool/Web", "编辑网址", "Button_670f074d", "WebList.Txt", "监测网", "http://127.0.0.1/")
        AddEditDelete(folder, "Sys/Tool/Ftp", "编辑Ftp站点", "Button_2ae11b71", "FtpList.Txt", "图库", "127.0.0.1", "jc", "pw", "30")
    End Sub

    <Fact>
    Public Sub AnIncompleteEntryIsRefusedByEachEditor()
        OpenAsAdministrator()
        For Each editor In {"Mail/mail|编辑邮箱帐户|Button_151bfa2c|邮件", "Mail/ToMail|编辑收件人|Button_47749f8a|邮件", "Web|编辑网址|Button_670f074d|网址", "Ftp|编辑Ftp站点|Button_2ae11b71|Ftp站点"}
            Dim p() As String = editor.Split("|"c)
            Item("Sys/Tool/" & p(0)).PerformClick()
            Form("交流管理窗口").Controls("Button_0d2c3233").PerformClick()
            Dialogs.Reset("OK")
            Form(p(1)).Controls(p(2)).PerformClick()
            Assert.Equal("信息提示|" & p(3) & "信息不完整, 请重新设置! ", Dialogs.Seen.Single())
            Form(p(1)).Close()
            Form("交流管理窗口").Close()
        Next
    End Sub

    ''' <summary>A user's double click on a control, or the focus leaving it.</summary>
    Private Shared Sub Raise(ByVal control As Object, ByVal method As String)
        GetType(System.Windows.Forms.Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control.BaseControl, {EventArgs.Empty})
    End Sub

    ''' <summary>A one-mail SMTP server on this machine: the port it listens on; the task gives what the client sent.</summary>
    Private Shared Function SmtpServer(ByRef port As Integer) As Threading.Tasks.Task(Of String)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Return Threading.Tasks.Task.Run(
            Function()
                Dim got As New Text.StringBuilder()
                Using c = listener.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 test")
                    Dim data As Boolean = False
                    Dim line As String = r.ReadLine()
                    While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                        got.AppendLine(line)
                        If data Then
                            If line = "." Then data = False : w.WriteLine("250 ok")
                        ElseIf line.StartsWith("DATA") Then
                            data = True : w.WriteLine("354 go on")
                        Else
                            w.WriteLine("250 ok")
                        End If
                        line = r.ReadLine()
                    End While
                    If line IsNot Nothing Then w.WriteLine("221 bye")
                End Using
                listener.Stop()
                Return got.ToString()
            End Function)
    End Function

    <Fact>
    Public Sub AReportIsMailedToARecipient()
        Dim folder As String = OpenAsAdministrator()
        Dim port As Integer
        Dim server = SmtpServer(port)
        Item("Sys/Tool/Mail/ToMail").PerformClick()
        GlobalProperties.Vars("YN2") = "新增"
        GlobalProperties.Functions.Execute("MailEdit", "ToMailList.Txt", "张三ㄉzhang@example.com")
        Form("交流管理窗口").Close()
        Item("Sys/Tool/Mail/mail").PerformClick()
        GlobalProperties.Vars("YN2") = "新增"
        GlobalProperties.Functions.Execute("MailEdit", "MailList.Txt", "工作邮箱ㄉ127.0.0.1ㄉ" & port & "ㄉjcㄉpwㄉjc@example.com")
        Form("交流管理窗口").Controls("ListBox1").SelectedIndex = 0
        Raise(Form("交流管理窗口").Controls("ListBox1"), "OnDoubleClick")
        Dim f As WinForm.Form = Form("邮件发送窗口")
        Dialogs.Reset("OK")
        f.Controls("Button_9ab115a4").PerformClick()
        Assert.Equal("信息提示|收件人信息不完整, 请重新设置! ", Dialogs.Seen.Single())
        f.Controls("CheckedComboBox1").Value = f.Controls("CheckedComboBox1").Items(1)
        Raise(f.Controls("CheckedComboBox1"), "OnLeave")
        Assert.Equal("zhang@example.com", f.Controls("CheckedComboBox1").Value)
        Dim report As String = Path.Combine(folder, "report.txt")
        File.WriteAllText(report, "weekly")
        Dialogs.Reset("=" & report, "OK")
        f.Controls("Button_66c55141").PerformClick()
        f.Controls("TextBox1").Value = "周报"
        f.Controls("Button_9ab115a4").PerformClick()
        Assert.Equal("信息提示|邮件发送完毕! ", Dialogs.Seen.Last())
        Assert.True(server.Wait(10000))
        Assert.Contains("RCPT TO:<zhang@example.com>", server.Result)
        Assert.Contains("report.txt", server.Result)
    End Sub

    <Fact>
    Public Sub AdDataOfAPeriodIsExportedToAWorkbookAndImportedIntoAnotherDatabase()
        Dim folder As String = OpenAsAdministrator()
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1), (@p2, @p3)", "广州", "羊城晚报", "深圳", "深圳特区报")
        For Each t In {"ys_叠版数据", "ys_版面数据", "ys_广告数据"}
            TestProject.Sql("insert into " & t & " (区域, 媒体名称, 日期, 面积) values (@p0, @p1, @p2, 1), (@p3, @p4, @p5, 2), (@p6, @p7, @p8, 3)",
                            "广州", "羊城晚报", #3/2/2010#, "深圳", "深圳特区报", #3/3/2010#, "广州", "羊城晚报", #4/1/2010#)
        Next
        TestProject.Sql("update ys_广告数据 set 刊例费用 = 100")
        Item("Sys/Tool/Export").PerformClick()
        Dim f As WinForm.Form = Form("交流数据导出")
        Dialogs.Reset("OK")
        f.Controls("Button_12d2eb00").PerformClick()
        Assert.Equal("信息提示|数据导出设置不完整! ", Dialogs.Seen.Single())
        f.Controls("Button_cfa26741").PerformClick()
        Form("权限列表").Controls("TreeView1").Nodes("广州").Nodes("羊城晚报").Checked = True
        Form("权限列表").Controls("Button1").PerformClick()
        f.Controls("DateTimePicker1").Value = #3/1/2010#
        f.Controls("DateTimePicker2").Value = #3/31/2010#
        Raise(f.Controls("TextBox2"), "OnEnter")
        f.Controls("Button_12d2eb00").PerformClick()
        Dim book As String = Path.Combine(folder, "Out", "20100301-20100331.xls")
        Assert.True(File.Exists(book))

        TestProject.Open()
        LoginTests.LogIn()
        Item("Sys/Tool/Import").PerformClick()
        f = Form("交流数据导入")
        Dialogs.Reset("=" & Path.Combine(folder, "行业对照.xls"), "OK")
        f.Controls("Button_32fb50af").PerformClick()
        Assert.Equal("信息提示|该Excel文件不符合数据导入格式! ", Dialogs.Seen.Last())
        Dialogs.Reset("=" & book)
        f.Controls("Button_32fb50af").PerformClick()
        Assert.Equal(#3/2/2010#, f.Controls("DateTimePicker1").Value)
        Assert.True(f.Controls("Button1").Enabled)
        f.Controls("Button1").PerformClick()
        For Each t In {"ys_叠版数据", "ys_版面数据", "ys_广告数据"}
            Assert.Equal(1L, TestProject.Scalar("select count(*) from " & t & " where 媒体名称='羊城晚报' and 日期='2010-03-02' and 面积=1"))
            Assert.Equal(1L, TestProject.Scalar("select count(*) from " & t))
        Next
    End Sub

    <Fact>
    Public Sub ChosenAdsAreMergedIntoTheEntryTableAndExported()
        Dim folder As String = TestProject.Open()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 广告主) values (@p0, @p1, @p2, @p3, @p4), (@p5, @p6, @p7, @p8, @p9)",
                        "广州", "羊城晚报", #3/2/2010#, "甲牌", "甲公司", "广州", "羊城晚报", #3/3/2010#, "乙牌", "乙公司")
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1)", "广州", "羊城晚报")
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4)", "广州", "羊城晚报", "2010版", #1/1/2010#, #12/31/2010#)
        LoginTests.LogIn()
        Dim main As WinForm.Form = Form("主窗口")
        main.Controls("DateTimePicker1").Value = #3/4/2010#
        main.Controls("ComboBox1").Value = "广州"
        main.Controls("ComboBox2").Value = "羊城晚报"
        main.Controls("Button_c1555b9f").PerformClick()
        main.Controls("Button_cbe5a44f").PerformClick()
        Dim f As WinForm.Form = Form("数据合并")
        Dialogs.Reset("OK")
        f.Controls("Button_86a7803a").PerformClick()
        Assert.Equal("警告|请先设置合并条件! ", Dialogs.Seen.Single())
        f.Controls("Button_b8bb9dce").PerformClick()
        Form("查询条件").Controls("TextBox4").Value = "甲牌"
        Form("查询条件").Controls("Button_ff698bba").PerformClick()
        Assert.Equal("(品牌 like '%甲牌%')", f.Controls("TextBox1").Value)
        ' Button_86a7803a checks the condition through the global function SQL, whose OleDb connection
        ' Mono does not implement; the rows it would list are listed here by date.
        Dim found As Table = GlobalProperties.Tables("数据合并_Table1")
        found.Fill("select 品牌, 广告主 from ys_广告数据 order by 日期", "监测数据库", True)
        found.Rows(0).Checked = True
        Dialogs.Reset("OK", "OK")
        f.Controls("Button_1a1b7425").PerformClick()
        Dim entry As Table = GlobalProperties.Tables("_录入")
        Dim merged As Row = entry.Rows.Single(Function(r) r("品牌") = "甲牌")
        Assert.Equal("甲公司", merged("广告主"))
        Assert.EndsWith("【admin】合并生成了本条记录", merged("备注"))

        GlobalProperties.CurrentTable = entry
        GlobalProperties.ContextMenus("Cell")("Dcsj").PerformClick()
        Dim x As WinForm.Form = Form("导出数据")
        Dialogs.Reset("OK")
        x.Controls("Button_520b8ae8").PerformClick()
        Assert.Equal("信息提示|数据导出设置不完整! ", Dialogs.Seen.Single())
        x.Controls("TextBox1").Value = "合并"
        x.Controls("Button_2910f3c4").PerformClick()
        Dim list As Object = x.Controls("CheckedListBox1")
        list.Value = CStr(CType(list.Items, IEnumerable).Cast(Of Object)().Single(Function(i) CStr(i).EndsWith(")品牌")))
        Dim book As String = Path.Combine(folder, "合并.xls")
        Dialogs.Reset("=" & book)
        x.Controls("Button_520b8ae8").PerformClick()
        Dim sheet As System.Data.DataTable = Workbook.ReadSheets(book).Single()
        Assert.Equal("合并$", sheet.TableName)
        Assert.Equal("品牌", sheet.Columns.Cast(Of System.Data.DataColumn)().Single().ColumnName)
        Assert.Equal({"", "甲牌"}, sheet.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) r(0).ToString()))
    End Sub

End Class
