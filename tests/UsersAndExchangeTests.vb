' Part 026: the forms that manage users and rights, the log, mail and the exchange of data.
Imports System.IO

Public Class UsersAndExchangeTests
    ''' <summary>
    ''' The four form names that several tests share. AddEditDelete opens one exchange manager form
    ''' for mail accounts, recipients, FTP sites and web links alike, and pairs it with a different
    ''' editor form each time.
    ''' </summary>
    Private Const Manager As String = "交流管理窗口", Export As String = "交流数据导出", Import As String = "交流数据导入", Sender As String = "邮件发送窗口"

    Private Shared Function Item(ByVal path As String) As RibbonMenu.RibbonItem
        ' Walks a slash-separated ribbon path. Aggregate starts at RibbonTabs and indexes each
        ' step by name, so "Sys/Guanli/User" becomes RibbonTabs("Sys")("Guanli")("User"). CObj
        ' makes every index late-bound, and a wrong name fails at the level where it is reached.
        Return path.Split("/"c).Aggregate(CObj(RibbonTabs), Function(i, name) i(name))
    End Function

    Private Shared Function C(ByVal form As String, ByVal control As String) As Object
        ' The control comes back as Object, so tests call its members late-bound without casting
        ' to the control's own type.
        Return Forms(form).Controls(control)
    End Function

    ''' <summary>Clicks a button, answering its dialogs; the last one shown.</summary>
    Private Shared Function Click(ByVal form As String, ByVal button As String, ByVal ParamArray answers() As String) As String
        ' The answers go to Dialogs before the click, so that any dialog the click raises can be
        ' answered. LastOrDefault then returns Nothing when Dialogs.Seen is empty.
        Dialogs.Reset(answers)
        C(form, button).PerformClick()
        Return Dialogs.Seen.LastOrDefault()
    End Function

    ''' <summary>A double click on a control, the focus entering or leaving it.</summary>
    Private Shared Sub Raise(ByVal control As Object, ByVal method As String)
        ' Calls a protected instance method of System.Windows.Forms.Control, such as
        ' OnDoubleClick, OnEnter or OnLeave, on the BaseControl, passing EventArgs.Empty. The
        ' method must take a single EventArgs. A misspelled name makes GetMethod return Nothing,
        ' so Invoke then throws.
        GetType(System.Windows.Forms.Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control.BaseControl, {EventArgs.Empty})
    End Sub

    ''' <summary>Logs in as the administrator, for whom the system tab keeps its user item.</summary>
    Private Shared Function OpenAsAdministrator() As String
        ' The project folder is passed back so that tests can build paths to files written under
        ' it.
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        RibbonTabs("Sys").Select()
        Return folder
    End Function

    <Fact>
    Public Sub AUserGivenRightsLogsInWithOnlyThoseAndIsDeleted()
        OpenAsAdministrator()
        Item("Sys/Guanli/User").PerformClick()
        Assert.True(Forms("用户管理").Opened)
        Dim users As Table = Tables("用户管理_Table2")
        ' This first click is not checked. The second click, with the user name and password still
        ' empty, must bring up the refusal message.
        Click("用户管理", "Button_7209b524")
        Assert.Equal("信息提示|用户名和密码不得为空! ", Click("用户管理", "Button_7209b524"))
        Dim i As Integer = users.Position
        users.Edit(i, "用户名", "张三")
        users.Edit(i, "密码", "zs")
        ' The cell button opens 权限列表, whose tree and Button1 are used next.
        users.PressCellButton(i, "功能权限")
        C("权限列表", "TreeView1").Nodes("数据录入").Nodes("媒体资料").Nodes("区域").Checked = True
        Click("权限列表", "Button1")
        Forms("用户管理").Close()
        LoginTests.LogIn("张三", "zs")
        Assert.True(Item("Sjlr/Mtzl/Qy").Enabled)
        Assert.False(Item("Sjlr/Mtzl/Mtmc").Enabled)
        Assert.False(Item("Sys/Guanli/User").Enabled)
        ' The form is opened directly because its ribbon item is disabled for 张三.
        Forms("用户管理").Open()
        users.Position = users.FindRow("用户名='张三'")
        Click("用户管理", "Button_42fc68e8")
        Forms("用户管理").Close()
        ' The check runs against user_管理 itself, so the deletion must reach the database and not
        ' only the grid.
        Assert.Equal(0L, TestProject.Scalar("select count(*) from user_管理 where 用户名='张三'"))
    End Sub

    <Fact>
    Public Sub WebUsersAreKeptAcrossARestartAndIncompleteOnesDropped()
        Dim folder As String = OpenAsAdministrator()
        Item("Sys/Guanli/User/WebUser").PerformClick()
        Dim users As Table = Tables("Web用户管理_Table1")
        ' Adds three rows, 甲, 乙 and one with an empty user name, each with password pw. After the
        ' reopen only 甲 and 乙 may remain, in that order.
        For Each name In {"甲", "乙", ""}
            Click("Web用户管理", "Button_0eaf884f")
            users.Edit(users.Position, "username", name)
            users.Edit(users.Position, "password", "pw")
        Next
        Forms("Web用户管理").Close()
        ' Answers are queued before OpenProject, so the prompts raised while reopening the same
        ' folder find them.
        Dialogs.Reset("Yes", "=" & TestProject.ConnectionString)
        Host.OpenProject(folder)
        Assert.Equal({"甲", "乙"}, Tables("Web用户管理_Table1").Rows.Select(Function(r) r("username")))
    End Sub

    <Fact>
    Public Sub TheLogIsSearchedByUserAndDate()
        OpenAsAdministrator()
        ' @p1 and @p2 are reused, giving three rows: 管理员 on 3/2/2010 with 导出数据, 张三 on 3/2/2010
        ' with 导出数据, and 管理员 on 5/1/2010 with 进入系统. Filtering on 管理员 within March leaves only the
        ' first row.
        TestProject.Sql("insert into user_日志 (用户名, 日期, 操作内容) values (@p0, @p1, @p2), (@p3, @p1, @p2), (@p0, @p4, @p5)",
                        "管理员", #3/2/2010 9:00:00 AM#, "导出数据", "张三", #5/1/2010#, "进入系统")
        Item("Sys/Guanli/User/Log").PerformClick()
        ' The search is refused while no user or date condition has been set.
        Assert.Equal("信息提示|请先输入查询条件! ", Click("日志查询", "Button_6c0d735c"))
        C("日志查询", "CheckedComboBox1").Value = "管理员"
        C("日志查询", "DateTimePicker1").Value = #3/1/2010#
        C("日志查询", "DateTimePicker2").Value = #3/31/2010#
        Click("日志查询", "Button_6c0d735c")
        Assert.Equal("导出数据", Tables("日志查询_Table1").Rows.Single()("操作内容"))
    End Sub

    ''' <summary>In the exchange manager: an incomplete entry refused, two added, one edited and deleted.</summary>
    Private Shared Sub AddEditDelete(ByVal ribbon As String, ByVal editor As String, ByVal ok As String, ByVal file As String, ByVal ParamArray values() As String)
        Item("Sys/Tool/" & ribbon).PerformClick()
        Dim list As Object = C(Manager, "ListBox1")
        For Each name In {"", values(0), "乙"}
            Click(Manager, "Button_0d2c3233")
            For i As Integer = 0 To values.Length - 1
                ' Box i+1 takes values(i). Box 1 always gets the name, and the blank entry gets ""
                ' in every box.
                C(editor, "TextBox" & (i + 1)).Value = If(i = 0 OrElse name = "", name, values(i))
            Next
            Dim said As String = Click(editor, ok)
            If name = "" Then Assert.EndsWith("信息不完整, 请重新设置! ", said)
        Next
        Forms(editor).Close()
        ' ComboList joins the items with "|". The refused blank entry must not appear.
        Assert.Equal(values(0) & "|乙", list.ComboList)
        ' The list file under Net/ must not hold the second value verbatim.
        Assert.DoesNotContain(values(1), System.IO.File.ReadAllText(ProjectPath & "Net/" & file))
        ' Selecting the first item and pressing the manager's button reopens the editor with that
        ' entry's stored second value.
        list.SelectedIndex = 0
        Click(Manager, "Button_08c5dc6c")
        Assert.Equal(values(1), C(editor, "TextBox2").Value)
        ' Renaming to values(0) & "2" must replace the entry in place, not add a new one.
        C(editor, "TextBox1").Value = values(0) & "2"
        Click(editor, ok)
        Assert.Equal(values(0) & "2|乙", list.ComboList)
        list.SelectedIndex = 0
        ' After deleting the first entry, only 乙 is left.
        Click(Manager, "Button_e3f1de96")
        Assert.Equal("乙", list.ComboList)
        Forms(Manager).Close()
    End Sub

    <Fact>
    Public Sub MailAccountsRecipientsWebLinksAndFtpSitesAreKeptAndAWebLinkOpensOnTheStartPage()
        OpenAsAdministrator()
        AddEditDelete("Mail/mail", "编辑邮箱帐户", "Button_151bfa2c", "MailList.Txt", "工作邮箱", "127.0.0.1", "25", "jc", "pw", "jc@example.com")
        AddEditDelete("Mail/ToMail", "编辑收件人", "Button_47749f8a", "ToMailList.Txt", "张三", "zhang@example.com")
        AddEditDelete("Ftp", "编辑Ftp站点", "Button_2ae11b71", "FtpList.Txt", "图库", "127.0.0.1", "jc", "pw", "30")
        AddEditDelete("Web", "编辑网址", "Button_670f074d", "WebList.Txt", "监测网", "http://127.0.0.1/")
        Item("Sys/Tool/Web").PerformClick()
        C(Manager, "ListBox1").SelectedIndex = 0
        Raise(C(Manager, "ListBox1"), "OnDoubleClick")
        Assert.Equal("http://127.0.0.1/", C("Start", "WebBrowser1").Address)
        Item("Sys/Tool/Web").PerformClick()
        Click(Manager, "Button_0d2c3233")
        C("编辑网址", "TextBox1").Value = "文档"
        C("编辑网址", "TextBox2").Value = "127.0.0.1/Docs/Page?Id=AbC"
        Click("编辑网址", "Button_670f074d")
        ' Index 1 is the entry just added after 乙.
        C(Manager, "ListBox1").SelectedIndex = 1
        Raise(C(Manager, "ListBox1"), "OnDoubleClick")
        Assert.Equal("http://127.0.0.1/Docs/Page?Id=AbC", C("Start", "WebBrowser1").Address)
        Click("Start", "Button_c9a9b055")
        Assert.False(C("Start", "SplitContainer2").Visible)
        ' Reset with no answers, so that Seen holds only what the 帮助 link raises.
        Dialogs.Reset()
        C("Start", "TopicBar_0e274cf9").ClickLink(New TopicLink With {.Name = "Yhsc"})
        Assert.Equal("信息提示|系统没有发现帮助文件! ", Dialogs.Seen.Single())
    End Sub

    ''' <summary>A one-mail SMTP server on this machine: its port; the task gives what it was sent.</summary>
    Private Shared Function SmtpServer(ByRef port As Integer) As Threading.Tasks.Task(Of String)
        ' Port 0 lets the system choose a free port. It is written to the ByRef argument before
        ' the task starts, so the caller can put it into the mail account.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        port = CType(server.LocalEndpoint, Net.IPEndPoint).Port
        Return Threading.Tasks.Task.Run(
            Function()
                ' Accepts exactly one client. Writes flush at once, because the client waits on
                ' each reply.
                Dim c = server.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True}
                Dim got As String = "", line As String = "", data As Boolean
                w.Write("220 test" & vbCrLf)
                While Not line.StartsWith("QUIT")
                    line = r.ReadLine()
                    ' Every line read, commands and message body alike, is added to the transcript
                    ' that the task returns.
                    got &= line & vbLf
                    ' DATA gets 354 and other commands get 250. Body lines get no reply until ".".
                    ' Trace: DATA with data False gets 354 and sets data; body lines keep data
                    ' True; "." gets 250 and clears data.
                    If Not data OrElse line = "." Then w.Write(If(line.StartsWith("DATA"), "354 go on", "250 ok") & vbCrLf)
                    data = line.StartsWith("DATA") OrElse (data AndAlso line <> ".")
                End While
                c.Close()
                server.Stop()
                Return got
            End Function)
    End Function

    <Fact>
    Public Sub AReportIsMailedToARecipient()
        Dim folder As String = OpenAsAdministrator()
        Dim port As Integer
        Dim server = SmtpServer(port)
        ' Each entry is the ribbon item, the list file and the fields joined by ㄉ. The mail
        ' account carries the port of the local server, so the mail goes there.
        For Each entry In {"ToMail|ToMailList.Txt|张三ㄉzhang@example.com", "mail|MailList.Txt|工作邮箱ㄉ127.0.0.1ㄉ" & port & "ㄉjcㄉpwㄉjc@example.com"}
            Dim p() As String = entry.Split("|"c)
            ' Closed first so that each ribbon click reopens the manager for its own list.
            Forms(Manager).Close()
            Item("Sys/Tool/Mail/" & p(0)).PerformClick()
            ' 新增 is placed in Vars("YN2") before MailEdit receives the list file and the ㄉ-joined
            ' fields.
            Vars("YN2") = "新增"
            Functions.Execute("MailEdit", p(1), p(2))
        Next
        ' The manager now shows the mail accounts. Double-clicking the only one opens the send
        ' form.
        C(Manager, "ListBox1").SelectedIndex = 0
        Raise(C(Manager, "ListBox1"), "OnDoubleClick")
        ' Sending before any recipient is chosen is refused.
        Assert.Equal("信息提示|收件人信息不完整, 请重新设置! ", Click(Sender, "Button_9ab115a4"))
        Dim recipients As Object = C(Sender, "CheckedComboBox1")
        recipients.Value = recipients.Items(1)
        ' Leaving the box must reduce the chosen item to the bare address.
        Raise(recipients, "OnLeave")
        Assert.Equal("zhang@example.com", recipients.Value)
        ' Of two attachments, one whose name is part of the other's, the one removed goes alone.
        Dim sheets() As String = {Path.Combine(folder, "week.xls"), Path.Combine(folder, "week.xlsx")}
        Dim attached As Object = C(Sender, "ListBox1")
        For Each sheet In sheets
            File.WriteAllText(sheet, "")
            ' Each path is given as the "=" answer to the dialog the add button raises.
            Click(Sender, "Button_66c55141", "=" & sheet)
        Next
        ' Index 0 is week.xls. After the OK answer, only week.xlsx may remain.
        attached.SelectedIndex = 0
        Dialogs.Reset("OK")
        Raise(attached, "OnDoubleClick")
        Assert.Equal(sheets(1), attached.ComboList)
        Dim report As String = Path.Combine(folder, "report.txt")
        File.WriteAllText(report, "weekly")
        Click(Sender, "Button_66c55141", "=" & report)
        C(Sender, "TextBox1").Value = "周报"
        Assert.Equal("信息提示|邮件发送完毕! ", Click(Sender, "Button_9ab115a4"))
        ' Waits up to ten seconds for the server to read QUIT and return its transcript.
        Assert.True(server.Wait(10000))
        Assert.Contains("RCPT TO:<zhang@example.com>", server.Result)
        Assert.Contains("report.txt", server.Result)
    End Sub

    <Fact>
    Public Sub AdDataOfAPeriodIsExportedToAWorkbookAndImportedIntoAnotherDatabase()
        Dim folder As String = OpenAsAdministrator()
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1), (@p2, @p3)", "广州", "羊城晚报", "深圳", "深圳特区报")
        Dim ys() As String = {"ys_叠版数据", "ys_版面数据", "ys_广告数据"}
        For Each t In ys
            ' Each ys table gets three rows: 广州 on 3/2/2010 with area 1, 深圳 on 3/3/2010 with area
            ' 2, and 广州 on 4/1/2010 with area 3. Choosing 广州/羊城晚报 in March must carry only the
            ' first row.
            TestProject.Sql("insert into " & t & " (区域, 媒体名称, 日期, 面积) values (@p0, @p1, @p2, 1), (@p3, @p4, @p5, 2), (@p0, @p1, @p6, 3)",
                            "广州", "羊城晚报", #3/2/2010#, "深圳", "深圳特区报", #3/3/2010#, #4/1/2010#)
        Next
        TestProject.Sql("update ys_广告数据 set 刊例费用 = 100")
        Item("Sys/Tool/Export").PerformClick()
        ' Exporting before a media and period are chosen is refused.
        Assert.Equal("信息提示|数据导出设置不完整! ", Click(Export, "Button_12d2eb00"))
        Click(Export, "Button_cfa26741")
        C("权限列表", "TreeView1").Nodes("广州").Nodes("羊城晚报").Checked = True
        Click("权限列表", "Button1")
        C(Export, "DateTimePicker1").Value = #3/1/2010#
        C(Export, "DateTimePicker2").Value = #3/31/2010#
        ' TextBox2 is left blank and only entered. The workbook is later found as
        ' Out/20100301-20100331.xls, the two chosen dates as yyyyMMdd joined by a dash.
        Raise(C(Export, "TextBox2"), "OnEnter")
        Click(Export, "Button_12d2eb00")

        ' A second Open gives the import its own database. The paths below still use the first
        ' folder.
        TestProject.Open()
        LoginTests.LogIn()
        Item("Sys/Tool/Import").PerformClick()
        ' A workbook of another layout in the folder is refused before any import.
        Dim said As String = Click(Import, "Button_32fb50af", "=" & Path.Combine(folder, "行业对照.xls"))
        Assert.Equal("信息提示|该Excel文件不符合数据导入格式! ", said)
        Click(Import, "Button_32fb50af", "=" & Path.Combine(folder, "Out", "20100301-20100331.xls"))
        ' The import shows 3/2/2010, the date of the one exported row, not the 3/1 start chosen
        ' for the export.
        Assert.Equal(#3/2/2010#, C(Import, "DateTimePicker1").Value)
        Click(Import, "Button1")
        For Each t In ys
            ' group_concat must give exactly one row per table. The 深圳 row and the April row must
            ' not have travelled.
            Assert.Equal("羊城晚报2010-03-02", TestProject.Scalar("select group_concat(媒体名称 || 日期) from " & t))
        Next
    End Sub

    ''' <summary>The export form set to 广州 羊城晚报 in March 2010 and run, into Out\三月.xls.</summary>
    Private Shared Sub ExportMarch()
        ' The pair is inserted first so that the 权限列表 tree offers the 广州/羊城晚报 node.
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1)", "广州", "羊城晚报")
        Item("Sys/Tool/Export").PerformClick()
        Click(Export, "Button_cfa26741")
        C("权限列表", "TreeView1").Nodes("广州").Nodes("羊城晚报").Checked = True
        Click("权限列表", "Button1")
        C(Export, "DateTimePicker1").Value = #3/1/2010#
        C(Export, "DateTimePicker2").Value = #3/31/2010#
        ' Setting TextBox2 names the workbook Out/三月.xls.
        C(Export, "TextBox2").Value = "三月"
        Click(Export, "Button_12d2eb00")
    End Sub

    <Fact>
    Public Sub AMonthOfAdsWithoutPagesIsExported()
        Dim folder As String = OpenAsAdministrator()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 面积) values (@p0, @p1, @p2, 1)", "广州", "羊城晚报", #3/2/2010#)
        ExportMarch()
        Dim sheets = Workbook.ReadSheets(Path.Combine(folder, "Out", "三月.xls"))
        ' ReadSheets reports sheet names with a trailing $. The page sheet must exist even though
        ' it holds no rows.
        Assert.Equal(0, sheets.Single(Function(s) s.TableName = "YS_版面数据$").Rows.Count)
        Assert.Equal(1, sheets.Single(Function(s) s.TableName = "YS_广告数据$").Rows.Count)
    End Sub

    <Fact>
    Public Sub AnExportBesideARenamedSheetOfTheSameDataWritesItsOwnSheet()
        Dim folder As String = OpenAsAdministrator()
        For Each t In {"ys_叠版数据", "ys_版面数据", "ys_广告数据"}
            TestProject.Sql("insert into " & t & " (区域, 媒体名称, 日期, 面积) values (@p0, @p1, @p2, 1)", "广州", "羊城晚报", #3/2/2010#)
        Next
        Directory.CreateDirectory(Path.Combine(folder, "Out"))
        Dim book As New XLS.Book()
        ' The existing sheet's name begins with the export's sheet name. Both sheets must be
        ' present afterwards, each under its own name.
        book.Sheets(0).Name = "YS_广告数据旧"
        book.Save(Path.Combine(folder, "Out", "三月.xls"))
        ExportMarch()
        Dim sheets = Workbook.ReadSheets(Path.Combine(folder, "Out", "三月.xls"))
        Assert.Equal(1, sheets.Single(Function(s) s.TableName = "YS_广告数据$").Rows.Count)
        Assert.Contains(sheets, Function(s) s.TableName = "YS_广告数据旧$")
    End Sub

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Function readlink(ByVal path As String, ByVal buf() As Byte, ByVal size As IntPtr) As IntPtr
    End Function

    ''' <summary>How many times the program holds the database file open now.</summary>
    Private Shared Function DatabaseOpenings(ByVal folder As String) As Integer
        Dim db As String = Path.Combine(folder, "监测数据库.db")
        ' Each entry under /proc/self/fd links to a file this process has open. Only targets equal
        ' to the full database path are counted.
        Return Directory.GetFiles("/proc/self/fd").Count(Function(fd)
                                                              Dim buf(4095) As Byte
                                                              Dim n As Integer = CInt(readlink(fd, buf, New IntPtr(buf.Length)))
                                                              Return n > 0 AndAlso Text.Encoding.UTF8.GetString(buf, 0, n) = db
                                                          End Function)
    End Function

    <Fact>
    Public Sub ChosenAdsAreMergedIntoTheEntryTableAndExported()
        Dim folder As String = TestProject.Open()
        ' Three ads: 甲牌 on 3/2/2010, 乙牌 on 3/3/2010 and 丙牌 on 3/2/2012. The 采集_价格体系 range covers
        ' 2010 only.
        TestProject.Sql("insert into ys_广告数据 (日期, 品牌) values (@p0, @p1), (@p2, @p3), (@p4, @p5)", #3/2/2010#, "甲牌", #3/3/2010#, "乙牌", #3/2/2012#, "丙牌")
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1); insert into 采集_价格体系 (区域, 媒体名称, 起, 止) values (@p0, @p1, @p2, @p3)",
                        "广州", "羊城晚报", #1/1/2010#, #12/31/2010#)
        LoginTests.LogIn()
        C("主窗口", "DateTimePicker1").Value = #3/4/2010#
        C("主窗口", "ComboBox1").Value = "广州"
        C("主窗口", "ComboBox2").Value = "羊城晚报"
        ' These two buttons lead to the 数据合并 form used next.
        Click("主窗口", "Button_c1555b9f")
        Click("主窗口", "Button_cbe5a44f")
        ' Searching with TextBox1 empty is refused with a warning.
        Assert.Equal("警告|请先设置合并条件! ", Click("数据合并", "Button_86a7803a"))
        ' 丙牌's ad lies after the user's date range: an Or in the condition does not bring it in.
        ' The condition is checked without holding the database open.
        C("数据合并", "TextBox1").Value = "品牌='丙牌' or 品牌='甲牌'"
        Dim before As Integer = DatabaseOpenings(folder)
        Click("数据合并", "Button_86a7803a")
        ' 乙牌 matches neither brand in the condition, so only 甲牌 is listed.
        Assert.Equal({"甲牌"}, Tables("数据合并_Table1").Rows.Select(Function(r) r("品牌")))
        ' The count of open handles on the database must be the same after the search as before
        ' it.
        Assert.Equal(before, DatabaseOpenings(folder))
        Click("数据合并", "Button_b8bb9dce")
        C("查询条件", "TextBox4").Value = "甲牌"
        Click("查询条件", "Button_ff698bba")
        ' The condition form turns the brand typed in TextBox4 into a like pattern, wrapped in
        ' parentheses.
        Assert.Equal("(品牌 like '%甲牌%')", C("数据合并", "TextBox1").Value)
        Click("数据合并", "Button_86a7803a")
        Dim found As Table = Tables("数据合并_Table1")
        Assert.Equal({"甲牌"}, found.Rows.Select(Function(r) r("品牌")))
        found.Rows(0).Checked = True
        ' Merging the checked row answers two dialogs with OK.
        Click("数据合并", "Button_1a1b7425", "OK", "OK")
        CurrentTable = Tables("_录入")
        ' Only the merged row has a 品牌. Its 备注 must end with the merge note naming 管理员.
        Assert.EndsWith("【管理员】合并生成了本条记录", CurrentTable.Rows.Single(Function(r) r("品牌") <> "")("备注"))
        ContextMenus("Cell")("Dcsj").PerformClick()
        ' Exporting before a sheet name is given is refused.
        Assert.Equal("信息提示|数据导出设置不完整! ", Click("导出数据", "Button_520b8ae8"))
        C("导出数据", "TextBox1").Value = "合并"
        Click("导出数据", "Button_2910f3c4")
        Dim list As Object = C("导出数据", "CheckedListBox1")
        ' Picks the one field item ending in ")品牌", so the sheet has a single column.
        list.Value = CType(list.Items, IEnumerable).Cast(Of String)().Single(Function(i) i.EndsWith(")品牌"))
        Click("导出数据", "Button_520b8ae8", "=" & Path.Combine(folder, "合并.xls"))
        Dim sheet As System.Data.DataTable = Workbook.ReadSheets(Path.Combine(folder, "合并.xls")).Single()
        ' The sheet must be named 合并$ with the one column 品牌, and 甲牌 is read from row index 1 of
        ' the table that ReadSheets returns.
        Assert.Equal("合并$|品牌|甲牌", sheet.TableName & "|" & sheet.Columns.Cast(Of System.Data.DataColumn)().Single().ColumnName & "|" & sheet.Rows(1)(0))
    End Sub

    <Fact>
    Public Sub TheRunningEnvironmentIsShown()
        OpenAsAdministrator()
        Item("Sys/Guanli/Env").PerformClick()
        Assert.Equal(Environment.MachineName, C("运行环境", "Label7").Text)
        ' Label29 must show the manufacturer that HardWareInfo.CPU reports.
        Assert.Equal(HardWareInfo.CPU.Manufacturer, C("运行环境", "Label29").Text)
    End Sub

End Class
