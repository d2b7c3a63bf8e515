' Part 005 (first files): the global functions, called as the other parts call them.
Imports System.IO

Public Class GlobalFunctionsTests

    ''' <summary>
    ''' Runs a project global function by its name, with the arguments passed as one array, as the
    ''' other parts call them.
    ''' </summary>
    Private Shared Function Execute(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GlobalProperties.Functions.Execute(name, args)
    End Function

    <Fact>
    Public Sub DataQueryAndCommandRunOnTheDatabase()
        TestProject.Open()
        ' The Nothing value inserts a row with a null 发布形式, so that Query and Command meet a null
        ' value.
        TestProject.Sql("insert into 采集_发布形式 (发布形式) values (@p0), (@p1), (@p2)", "夹页", "插页", Nothing)
        ' Data returns the query's result as a Foxtable.DataTable, which includes the null row, so
        ' there are three rows.
        Dim dt As Foxtable.DataTable = Execute("Data", "select * from 采集_发布形式 where 1=1")
        Assert.Equal(3, dt.DataRows.Count)
        Execute("Query", "Select distinct 发布形式 from 采集_发布形式 where 1=1", "发布形式")
        ' Query stores the named column's values from the select in Vars("List") joined by "|". Of
        ' the three rows, only the two non-null values appear.
        Assert.Equal("夹页|插页", GlobalProperties.Vars("List"))
        Execute("Command", "delete from 采集_发布形式 where 发布形式 is null")
        ' SQLite returns count(*) as a 64-bit integer, so the expected value is written as a Long.
        ' Only the null row was deleted.
        Assert.Equal(2L, TestProject.Scalar("select count(*) from 采集_发布形式"))
    End Sub

    <Fact>
    Public Sub PermissionFiltersAndTheRibbonFollowTheRights()
        TestProject.Open()
        ' Within each "|" group, the ";"-separated values are matched to the given columns in
        ' order. An empty value, as in "深圳;", becomes a test for an empty or null medium.
        Assert.Equal("((区域='广州' and 媒体名称='羊城晚报') or (区域='深圳' and (媒体名称='' or 媒体名称 is null)))", Execute("Menu_MH", "广州;羊城晚报|深圳;", "区域,媒体名称"))
        Assert.Equal("1=1", Execute("Menu_MH", "", "区域,媒体名称"))
        Dim tabs = GlobalProperties.RibbonTabs
        ' Gnqx is a ";"-separated path of captions for a tab, a group and a button. It maps to
        ' tabs("Sjlr")("Sjlr")("Gglr"), which is the only one of the checked items left enabled.
        GlobalProperties.Vars("Gnqx") = "数据录入;数据录入;广告录入"
        Execute("Menu_QX")
        Assert.True(tabs("Sjlr")("Sjlr")("Gglr").Enabled)
        Assert.False(tabs("Sjlr")("Sjlr")("Dbsj").Enabled)
        Assert.False(tabs("Cxtj").Enabled)
        ' Menu_QX also applies the rights to the main window's buttons: Button1 is enabled and
        ' Button13 is disabled under these rights.
        Assert.True(GlobalProperties.Forms("主窗口").Controls("Button1").Enabled)
        Assert.False(GlobalProperties.Forms("主窗口").Controls("Button13").Enabled)
        ' Yjqx lists "menu;item" pairs separated by "|". Copy and Filter on the cell menu stay
        ' enabled, Filter's sub-item Equal with it, while Cut and the row menu's Copy are
        ' disabled.
        GlobalProperties.Vars("Yjqx") = "单元格;复制|单元格;筛选"
        Execute("Menu_YJ")
        Dim cell = GlobalProperties.ContextMenus("Cell")
        Assert.True(cell("Copy").Enabled)
        Assert.False(cell("Cut").Enabled)
        Assert.True(cell("Filter")("Equal").Enabled)
        Assert.False(GlobalProperties.ContextMenus("Row")("Copy").Enabled)
    End Sub

    <Fact>
    Public Sub AnAddressListIsKeptEncryptedAndReadBack()
        Dim folder As String = TestProject.Open()
        GlobalProperties.Forms("交流管理窗口").Open()
        GlobalProperties.Vars("YN2") = "新增"
        ' "ㄉ" separates a contact's name from the rest of an entry. With YN2 set to "新增", each
        ' call appends an entry to the file.
        Execute("MailEdit", "ToMailList.Txt", "张三ㄉzhang@example.com")
        Execute("MailEdit", "ToMailList.Txt", "李四ㄉli@example.com")
        Dim stored As String = File.ReadAllText(Path.Combine(folder, "Net", "ToMailList.Txt"))
        ' The file written under Net does not contain a name in plain text, yet MailList reads the
        ' names back.
        Assert.DoesNotContain("张三", stored)
        ' MailList returns each name preceded by vbCr, in the order the entries were added.
        Assert.Equal(vbCr & "张三" & vbCr & "李四", Execute("MailList", "ToMailList.Txt"))
        ' MailStr counts from zero, so index 1 is the second entry, complete with the part after
        ' "ㄉ".
        Assert.Equal("李四ㄉli@example.com", Execute("MailStr", 1, "ToMailList.Txt"))
        ' Setting YN2 to an existing entry makes the next MailEdit replace that entry in place
        ' rather than append a new one.
        GlobalProperties.Vars("YN2") = "李四ㄉli@example.com"
        Execute("MailEdit", "ToMailList.Txt", "李四ㄉli4@example.com")
        Assert.Equal("李四ㄉli4@example.com", Execute("MailStr", 1, "ToMailList.Txt"))
    End Sub

    <Fact>
    Public Sub AUserActionIsLogged()
        TestProject.Open()
        ' The user name contains an apostrophe, which checks that UserRZ writes it without
        ' breaking its insert. The query below doubles the apostrophe to match it.
        GlobalProperties.Vars("User") = "O'Brien"
        Execute("UserRZ", "导出数据")
        ' 日期 must be stored as text shaped like yyyy-MM-dd HH:mm:ss, which the LIKE pattern checks
        ' one character at a time.
        Assert.Equal(1L, TestProject.Scalar("select count(*) from user_日志 where 用户名='O''Brien' and 操作内容='导出数据' and 日期 like '____-__-__ __:__:__'"))
    End Sub

    <Fact>
    Public Sub PageSetupIsWrittenOnceAndAppliedToTheTable()
        Dim folder As String = TestProject.Open()
        Dim setup As String = Path.Combine(folder, "Net", "PageSetup.Txt")
        ' With no file present, Print_Setup writes the default settings, which are 42
        ' vbCr-separated lines.
        File.Delete(setup)
        Execute("Print_Setup")
        Dim lines() As String = File.ReadAllText(setup).Split(vbCr(0))
        Assert.Equal(42, lines.Length)
        ' The file is split on vbCr, so every line after the first starts with vbLf. The
        ' replacement keeps that vbLf so the joined file keeps its line breaks.
        lines(33) = vbLf & "仅选定行=True"
        File.WriteAllText(setup, String.Join(vbCr, lines))
        ' With the file present, the second call reads it and sets the ribbon's check boxes from
        ' it.
        Execute("Print_Setup")
        Assert.True(GlobalProperties.RibbonTabs("Print")("Table")("OnlySelected").Checked)
        Assert.False(GlobalProperties.RibbonTabs("Print")("Table")("Renumber").Checked)
        GlobalProperties.CurrentTable = GlobalProperties.Tables("_录入")
        ' Print_Table applies the saved settings to the current table's PrintInfo, which is why
        ' _录入 is made current first.
        Execute("Print_Table")
        Dim info As PrintInfo = GlobalProperties.Tables("_录入").PrintInfo
        Assert.Equal(9, info.PaperKind)
        Assert.Equal(25.4, info.LeftMargin)
        Assert.True(info.OnlySelectedRows)
        ' 仅首页打印列标题=True: the column headers are not repeated on each page.
        Assert.False(info.RepeatFixedRows)
    End Sub

    <Fact>
    Public Sub TheTrialCheckRefusesDatesAfterFebruary2011()
        TestProject.Open()
        Dialogs.Reset("OK")
        ' Date answers "Yes" or "No". The last day accepted shows no box, and the next day is
        ' refused with a single box.
        Assert.Equal("Yes", Execute("Date", #2/28/2011#))
        Assert.Empty(Dialogs.Seen)
        Assert.Equal("No", Execute("Date", #3/1/2011#))
        Assert.Single(Dialogs.Seen)
    End Sub

    ''' <summary>
    ''' Builds and registers a three-row table in memory. The middle row has 面积 0, which the filter
    ''' and Format tests rely on, and the table's Table view is returned.
    ''' </summary>
    Private Shared Function AdTable() As Table
        Dim dt As New Foxtable.DataTable("广告样表")
        dt.DataCols.Add("区域", GetType(String))
        dt.DataCols.Add("媒体名称", GetType(String))
        dt.DataCols.Add("面积", GetType(Double))
        GlobalProperties.DataTables.Add(dt)
        For Each v In {New Object() {"广州", "羊城晚报", 3.0}, New Object() {"深圳", "深圳特区报", 0.0}, New Object() {"广州", "广州日报", 3.0}}
            Dim r As Foxtable.DataRow = dt.AddNew()
            r("区域") = v(0) : r("媒体名称") = v(1) : r("面积") = v(2)
        Next
        Return dt.Table
    End Function

    <Fact>
    Public Sub FilterSortAndFormatATable()
        TestProject.Open()
        Dim t As Table = AdTable()
        ' The argument holds "column|width" pairs. Sort returns the visible columns in that order,
        ' and Filter below also uses it to set the table's sort.
        t.SetColVisibleWidth("区域|80|面积|60")
        Assert.Equal("区域,面积", Execute("Sort", t))
        ' Values are matched to the visible columns in order. Text becomes like '*x*' and a number
        ' becomes "= x", so two of the three rows remain.
        Execute("Filter", t, "广,3")
        Assert.Equal("区域 like '*广*' and 面积 = 3", t.Filter)
        Assert.Equal("区域,面积", t.Sort)
        Assert.Equal(2, t.Rows.Count)
        ' RowFilter builds exact tests from the current row's values in the visible columns.
        Assert.Equal("区域='广州' and 面积=3", Execute("RowFilter", t))
        ' A list of empty values clears the filter completely.
        Execute("Filter", t, ",")
        Assert.Equal("", t.Filter)
        Execute("Format", t)
        ' Format turns the zero 面积 of the middle row into null and gives the column two decimals.
        Assert.True(t.DataTable.DataRows(1).IsNull("面积"))
        Assert.Equal("0.00", t.DataTable.DataCols("面积").Format)
    End Sub

    <Fact>
    Public Sub ASheetIsImportedAndAWrongOneRefused()
        Dim folder As String = TestProject.Open()
        Dim file As String = Path.Combine(folder, "导入.xls")
        ' The sheet holds a header row followed by two data rows, and its header names must match
        ' the column list passed to FromExcel.
        Dim book As New XLS.Book()
        Dim sheet As XLS.Sheet = book.Sheets(0)
        sheet.Name = "数据"
        sheet(0, 0).Value = "区域" : sheet(0, 1).Value = "面积"
        sheet(1, 0).Value = "佛山" : sheet(1, 1).Value = 1.5
        sheet(2, 0).Value = "东莞" : sheet(2, 1).Value = 2
        book.Save(file)
        Dim t As Table = AdTable()
        Execute("FromExcel", file, "数据", t.DataTable, "区域,面积")
        ' The two sheet rows are appended to the three existing ones, giving 5 rows.
        Assert.Equal(5, t.DataTable.DataRows.Count)
        Assert.Equal(1.5, t.DataTable.Find("区域='佛山'")("面积"))
        Assert.False(GlobalProperties.Connections.Contains("lssj"))
        Dialogs.Reset("OK")
        ' A column list that differs from the sheet's header is refused with a box, and no rows
        ' are added.
        Execute("FromExcel", file, "数据", t.DataTable, "区域,媒体名称")
        Assert.StartsWith("信息提示|Excel中的表结构和目标表不匹配", Dialogs.Seen.Single())
        Assert.Equal(5, t.DataTable.DataRows.Count)
    End Sub

End Class
