' Part 026: the query, statistics, chart and print-setting forms, opened from where the program opens them
' (查询窗口 and 输出 are the host's forms of the main tables _查询 and _统计: the test shows them).
Imports System.IO
Imports System.Windows.Forms
Imports Foxtable.GlobalProperties

''' <summary>
''' These tests reach the query, statistics, chart and print-setting forms the way a user does: they
''' press ribbon items by path, set control values, press buttons and check the output tables and
''' the messages shown. Start opens the project, logs in and inserts the four ads whose fees and
''' areas the expected numbers are worked from. Refused queues an OK and expects exactly one
''' message. Invoke and Click raise the protected mouse and double-click handlers through
''' reflection. NewStatistic opens 输出, adds a statistic under a tree node and fills the item tables
''' of the form it returns.
''' </summary>
Public Class QueryReportFormsTests

    ''' <summary>Presses a ribbon item, "Tab/Group/Item".</summary>
    Private Shared Sub Press(ByVal path As String)
        ' The first segment is looked up among the ribbon tabs and each later one inside the item
        ' found so far, so "Cxtj/Cx/Dbcx" walks from tab Cxtj to Cx and clicks Dbcx.
        Dim i As RibbonMenu.RibbonItem = Nothing
        For Each name In path.Split("/"c)
            i = If(i Is Nothing, RibbonTabs(name), i(name))
        Next
        i.PerformClick()
    End Sub

    ''' <summary>Logs in over four ads: 羊城晚报 (A, 房地产) in 2010 and 2011, 广州日报 (B, 汽车), 深圳特区报 (C).</summary>
    Private Shared Function Start() As String
        Dim folder = TestProject.Open()
        LoginTests.LogIn()
        ' The parameters follow the trailing arguments in order: @p2 (3/2/2010) dates A's first ad
        ' and C's ad, @p4 (2/1/2011) dates A's second ad, and @p6 (3/3/2010) dates B's. A's fees
        ' are 100 and 150, with areas 2 and 3.
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 品牌, 广告主, 推算费用, 面积) values (@p0, @p1, @p2, @p3, 'A', 'a', 100, 2), " &
                        "(@p0, @p1, @p4, @p3, 'A', 'a', 150, 3), (@p0, @p5, @p6, @p7, 'B', 'b', 80, 1), (@p8, @p9, @p2, @p3, 'C', 'c', 50, 1)",
                        "广州", "羊城晚报", #3/2/2010#, "房地产", #2/1/2011#, "广州日报", #3/3/2010#, "汽车", "深圳", "深圳特区报")
        Return folder
    End Function

    ''' <summary>A form that the ribbon item pressed before shows, kept in its table's window.</summary>
    Private Shared Function Shown(ByVal form As String) As WinForm.Form
        ' Checking visibility first makes a test fail here when the ribbon press did not show the
        ' form.
        Assert.True(Forms(form).BaseForm.Visible)
        Return Forms(form)
    End Function

    ''' <summary>Clicks a button as a mouse does, giving it the focus.</summary>
    Private Shared Sub Press(ByVal f As WinForm.Form, ByVal button As String)
        ' Focusing first lets the control that had the focus lose it before the click handler
        ' runs, as it would with a mouse.
        f.Controls(button).Focus()
        f.Controls(button).PerformClick()
    End Sub

    ''' <summary>Sets controls' values: name, value, name, value ….</summary>
    Private Shared Sub Sets(ByVal f As WinForm.Form, ByVal ParamArray v() As Object)
        ' The values must come in pairs; an odd count makes v(i + 1) index past the end and throw.
        For i As Integer = 0 To v.Length - 1 Step 2
            f.Controls(v(i)).Value = v(i + 1)
        Next
    End Sub

    ''' <summary>Does what the code refuses with a message.</summary>
    Private Shared Sub Refused(ByVal message As String, ByVal action As Action)
        ' Only one OK is queued, and Single fails when the action shows no message or more than
        ' one.
        Dialogs.Reset("OK")
        action()
        Assert.Equal(message, Dialogs.Seen.Single())
    End Sub

    Private Shared Sub Invoke(ByVal c As Object, ByVal method As String, ByVal e As EventArgs)
        ' GetMethod returns Nothing for an unknown name, and the call then throws a
        ' NullReferenceException rather than skipping.
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Adds a statistic under 输出's tree node fz or jc, with its items "table;A;B;C".</summary>
    Private Shared Function NewStatistic(ByVal node As String, ByVal ParamArray items() As String) As WinForm.Form
        Press("Cxtj/Tj/Tjfx")
        Dim tv As WinForm.TreeView = Shown("输出").Controls("TreeView1")
        tv.SelectedNode = tv.Nodes(node)
        ' This button adds a new statistic under the selected node and shows its settings form.
        Press(Forms("输出"), "Button_5c454b4f")
        For Each i In items
            ' Each item is "table;A;B;C": p(0) picks the item table and the other three parts fill
            ' its columns A, B and C. "分组统计_Table2;推算费用;推算额;合计" adds a row with A=推算费用, B=推算额,
            ' C=合计. An item with fewer than four parts throws.
            Dim p() As String = i.Split(";"c)
            Dim r As Row = Tables(p(0)).AddNew()
            r("A") = p(1) : r("B") = p(2) : r("C") = p(3)
        Next
        ' Any node other than fz or jc maps to 序列统计, which is how xl is used below.
        Return Forms(If(node = "fz", "分组统计", If(node = "jc", "交叉统计", "序列统计")))
    End Function

    <Fact>
    Public Sub PagesAreQueriedByRegionMediumAndDateAndCustomersByIndustry()
        Start()
        ' Giving the ads the same 版面叠次, 叠次名称 and 报型 as the page rows lets each ad be matched to
        ' its page.
        TestProject.Sql("update ys_广告数据 set 版面叠次='A', 叠次名称='B', 报型='C'")
        TestProject.Sql("insert into ys_版面数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型, 面积) values " &
                        "(@p0, @p1, @p2, 'A', 'B', 'C', 40), (@p0, @p1, @p3, 'A', 'B', 'C', 40), (@p0, @p4, @p2, 'A', 'B', 'C', 20)",
                        "广州", "羊城晚报", #3/2/2010#, #2/1/2011#, "广州日报")
        TestProject.Sql("insert into ys_叠版数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型) values (@p0, @p1, @p2, 'A', 'B', 'C')", "广州", "羊城晚报", #3/2/2010#)
        Press("Cxtj/Cx/Dbcx")
        Dim q = Shown("查询窗口")
        ' Without the query settings, the query is refused.
        Refused("警告|请先设置查询条件! ", Sub() Press(q, "Button_afe9a846"))
        Sets(q, "DateTimePicker3", #1/1/2010#, "DateTimePicker4", #12/31/2010#, "CheckedComboBox5", "广州", "CheckedComboBox6", "羊城晚报")
        Press(q, "Button_afe9a846")
        ' Only the 羊城晚报 ad of 3/2/2010 falls within the 2010 range, and its area 2 over the page
        ' area 40 gives 0.05. That date was a Tuesday.
        Assert.Equal(0.05, CDbl(Tables("查询窗口_Table2").Rows.Single()("面积_广告占版率")))
        Assert.Equal("星期二", Tables("查询窗口_Table2").Rows.Single()("星期"))
        Assert.Equal(1, Tables("查询窗口_Table3").Rows.Count)
        ' The customer query: the brands of an industry, then the ads of the brand ticked.
        Press("Cxtj/Cx/Khcx")
        q.Controls("CheckedComboBox1").Value = "房地产"
        q.Controls("RadioButton1").Checked = True
        ' With 房地产 picked, the tree lists A and C, whose ads are in that industry; B's ad is in
        ' 汽车.
        Press(q, "Button_0f0ed91d")
        Dim tv As WinForm.TreeView = q.Controls("TreeView1")
        Assert.Equal({"A", "C"}, tv.Nodes.Select(Function(n) n.Text).OrderBy(Function(x) x))
        tv.Nodes("A").Checked = True
        Press(q, "Button_2f6ecb5f")
        ' Both of A's ads come back, the 2010 one and the 2011 one.
        Assert.Equal({"A", "A"}, Tables("查询窗口_Table4").Rows.Select(Function(r) r("品牌")))
    End Sub

    <Fact>
    Public Sub TheDetailQueryListsTheAdsOfItsConditionAndRefusesAnUnknownColumn()
        Start()
        Press("Cxtj/Cx/Ggcx")
        Dim q = Shown("查询窗口")
        ' A condition on a column the ads do not have is refused and leaves the result table
        ' empty.
        q.Controls("TextBox3").Value = "未知列='A'"
        Refused("信息提示|查询条件有误, 请重新设置! ", Sub() Press(q, "Button_e08b4b3a"))
        Assert.Equal(0, Tables("查询窗口_Table1").Rows.Count)
        ' The condition is built in 查询条件 instead of being typed, and this time the query finds A's
        ' two ads.
        Press(q, "Button_3af96021")
        Forms("查询条件").Controls("TextBox4").Value = "A"
        Press(Forms("查询条件"), "Button_ff698bba")
        Press(q, "Button_e08b4b3a")
        Assert.Equal({"A", "A"}, Tables("查询窗口_Table1").Rows.Select(Function(r) r("品牌")))
    End Sub

    ''' <summary>D's ad lies after the user's date range: an Or in a typed condition does not bring it in.</summary>
    <Fact>
    Public Sub AConditionWithOrKeepsToTheUsersDatesInQueriesAndStatistics()
        Start()
        ' D's only ad is dated 3/2/2012.
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 推算费用) values (@p0, @p1, @p2, 'D', 10)", "广州", "新快报", #3/2/2012#)
        Press("Cxtj/Cx/Ggcx")
        Dim q = Shown("查询窗口")
        q.Controls("TextBox3").Value = "品牌='D' or 品牌='A'"
        Press(q, "Button_e08b4b3a")
        ' Only A's two rows come back, so the date range still holds over both sides of the Or and
        ' D's 2012 ad stays out.
        Assert.Equal({"A", "A"}, Tables("查询窗口_Table1").Rows.Select(Function(r) r("品牌")))
        Dim f = NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计")
        f.Controls("TextBox1").Value = "品牌='A' or 品牌='D'"
        Press(f, "Button1")
        ' A's ads are all in 羊城晚报, and D's 新快报 row is kept out, so the grouping by medium yields
        ' that single medium.
        Assert.Equal({"羊城晚报"}, Tables("输出_Table1").Rows.Select(Function(r) r("媒体")))
        f = NewStatistic("jc", "交叉统计_Table1;媒体名称;媒体;", "交叉统计_Table2;品牌;品牌;", "交叉统计_Table3;推算费用;推算额;累计值")
        f.Controls("TextBox1").Value = "品牌='A' or 品牌='D'"
        Press(f, "Button1")
        Assert.Equal({"羊城晚报"}, Tables("输出_Table1").Rows.Select(Function(r) r("媒体")))
    End Sub

    <Fact>
    Public Sub TheDetailQueryStopsAtItsLastPage()
        Start()
        ' With the two from Start, A now has twelve ads.
        For i As Integer = 1 To 10
            TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌) values (@p0, @p1, @p2, 'A')", "广州", "羊城晚报", #3/4/2010#)
        Next
        Press("Cxtj/Cx/Ggcx")
        Dim q = Shown("查询窗口")
        q.Controls("TextBox3").Value = "品牌='A'"
        Press(q, "Button_e08b4b3a")
        ' Each combo is focused before it is set so that its handlers take the value as if it were
        ' typed.
        q.Controls("NumericComboBox1").Focus()
        q.Controls("NumericComboBox1").Value = 10
        q.Controls("NumericComboBox2").Focus()
        q.Controls("NumericComboBox2").Value = 2
        ' With these values the table holds the 2 rows checked below, and asking for a further
        ' page is refused.
        Refused("信息提示|已经到了最后一页! ", Sub() Press(q, "Button_624e0078"))
        Assert.Equal(2, Tables("查询窗口_Table1").Rows.Count)
    End Sub

    <Fact>
    Public Sub AColumnViewIsSavedByNameAndApplied()
        Dim folder = Start()
        Press("Cxtj/Cx/Ggcx")
        Shown("查询窗口").Controls("Button_2860c723").PerformClick()
        Dim m = Forms("交流管理窗口")
        Press(m, "Button_0d2c3233")
        Dim v = Forms("视图")
        v.Controls("TextBox1").Value = "品牌视图"
        Press(v, "Button_cb16d974")
        ' A view with no shown column is refused.
        Refused("信息提示|视图中的显示列必须有 1 个或以上! ", Sub() Press(v, "Button_8acac327"))
        For Each r In Tables("视图_Table1").Rows.Where(Function(x) x("字段名称") = "品牌" OrElse x("字段名称") = "媒体名称")
            r("显示") = True
        Next
        Press(v, "Button_8acac327")
        Assert.True(File.Exists(Path.Combine(folder, "Net", "GgcxList.Txt")))
        Dim list As WinForm.ListBox = m.Controls("ListBox1")
        Assert.Equal("品牌视图", list.ComboList)
        list.SelectedIndex = 0
        ' Double-clicking the list entry applies the view: only the two ticked columns stay
        ' visible, in the table's order.
        Invoke(list.BaseControl, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal({"媒体名称", "品牌"}, Tables("查询窗口_Table1").Cols.Where(Function(c) c.Visible).Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub GroupStatisticsWithTheYearOnYearGrowthAndCrossStatisticsWithTotals()
        Start()
        Dim f = NewStatistic("fz")
        ' A statistic with no items is refused.
        Refused("信息提示|请先设置正确的统计项目! ", Sub() Press(f, "Button1"))
        NewStatistic("fz", "分组统计_Table1;日期;年;年", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计")
        ' CheckBox2 adds the growth column 推算费用stp. 羊城晚报 goes from 100 in 2010 to 150 in 2011,
        ' giving (150 - 100) / 100 = 0.5, the largest value.
        f.Controls("CheckBox2").Checked = True
        Press(f, "Button1")
        Dim t = Tables("输出_Table1")
        Assert.Equal(0.5, CDbl(t.Compute("Max(推算费用stp)")), 6)
        f = NewStatistic("jc", "交叉统计_Table1;媒体名称;媒体;", "交叉统计_Table2;媒体名称;媒体;", "交叉统计_Table3;推算费用;推算额;累计值")
        ' The same field on both axes is refused.
        Refused("信息提示|水平分组和垂直分组中不允许有相同的项目字段! ", Sub() Press(f, "Button1"))
        Sets(f, "CheckBox1", True, "CheckBox2", True)
        Tables("交叉统计_Table2")(0, "A") = "日期"
        Tables("交叉统计_Table2")(0, "C") = "年"
        Press(f, "Button1")
        ' On the 合计 row, V1 is the 2010 fees 100 + 80 + 50 = 230, V2 the 2011 fee 150, and 合计
        ' their sum 380.
        Assert.Equal({230.0, 150.0, 380.0}, {"V1", "V2", "合计"}.Select(Function(c) CDbl(t.Rows.Single(Function(x) x("媒体") = "合计")(c))))
    End Sub

    <Fact>
    Public Sub AnEmptyDivisorTakesEachMediumsOwnAndTheGridsShowCaptionsAndFormats()
        Start()
        Dim f = NewStatistic("fz", "分组统计_Table1;一级行业;行业;", "分组统计_Table2;面积;面积;合计")
        ' The grid header shows the caption, not the column name A.
        Assert.Equal("字段名称", CType(f.Controls("Table1").BaseControl, DataGridView).Columns("A").HeaderText)
        ' TextBox2 gives each medium's divisor as "region;medium;整版;divisor", with entries split
        ' by "|".
        Sets(f, "CheckBox1", True, "CheckBox6", True, "TextBox2", "广州;羊城晚报;整版;4|深圳;深圳特区报;整版;2")
        Press(f, "Button1")
        Dim t = Tables("输出_Table1")
        Dim i = t.FindRow("行业='房地产'")
        ' The 房地产 areas divided by their medium's divisor give (2 + 3) / 4 for 羊城晚报 plus 1 / 2 for
        ' 深圳特区报, which is 1.75.
        Assert.Equal(1.75, CDbl(t.Rows(i)("面积")))
        ' The grid shows the share column as a percentage with two decimals.
        Assert.Equal("100.00%", CType(Forms("输出").Controls("Table1").BaseControl, DataGridView)("面积gdr", i).FormattedValue)
    End Sub

    <Fact>
    Public Sub ASeriesStatisticByMonthIsSavedUnderAFreeNameAndReopened()
        Start()
        Dim f = NewStatistic("xl")
        Sets(f, "DateTimePicker3", #6/30/2010#, "NumericComboBox1", 0)
        ' The field and the measure are picked from the form's own lists.
        Dim fields As WinForm.ComboBox = f.Controls("CheckedComboBox1"), measures As WinForm.ComboBox = f.Controls("ComboBox2")
        ' The items are picked by their index in the form's own lists, so both names must be in
        ' those lists.
        fields.SelectedIndex = fields.Items.IndexOf("媒体名称")
        measures.SelectedIndex = measures.Items.IndexOf("推算费用")
        f.Controls("RadioButton4").Checked = True
        Press(f, "Button1")
        Dim t = Tables("输出_Table1")
        Dim march = Function() t.Rows.Select(Function(r) r("媒体名称") & "=" & r("§3月")).OrderBy(Function(x) x)
        ' The strings are sorted before comparing. Each medium's March 2010 fee is its one ad:
        ' 广州日报 80 on 3/3, 深圳特区报 50 and 羊城晚报 100 on 3/2.
        Assert.Equal({"广州日报=80", "深圳特区报=50", "羊城晚报=100"}, march())
        ' Saving without a name is refused; once 月度 is saved, saving it again from the reopened
        ' form is refused as a duplicate.
        Refused("信息提示|为保证管理有序, 请给当前的统计项目设置一个不重复的名称! ", Sub() Press(f, "Button4"))
        f.Controls("TextBox8").Value = "月度"
        Refused("信息提示|当前设置保存成功! ", Sub() Press(f, "Button4"))
        NewStatistic("xl")
        Refused("信息提示|保存的项目名称不能与现有的重复, 请重新设置! ", Sub() Press(f, "Button4"))
        f.Close()
        Dim xl As WinForm.TreeNode = Forms("输出").Controls("TreeView1").Nodes("xl")
        ' Double-clicking the saved item under xl reopens the form with its settings, and running
        ' it gives the same March figures.
        Click(xl.Nodes(0), 2)
        Assert.Equal("月度", f.Controls("TextBox8").Value)
        Press(f, "Button1")
        Assert.Equal({"广州日报=80", "深圳特区报=50", "羊城晚报=100"}, march())
    End Sub

    <Fact>
    Public Sub AGroupStatisticReopenedFromItsItemGivesTheSameColumns()
        Start()
        Dim f = NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计")
        Press(f, "Button1")
        ' The column names are joined in order, so the reopened item must rebuild the same columns
        ' in the same order.
        Dim columns = Function() String.Join(",", Tables("输出_Table1").DataTable.DataCols.Select(Function(c) c.Name))
        Dim first As String = columns()
        f.Controls("TextBox3").Value = "媒体推算额"
        Refused("信息提示|当前设置保存成功! ", Sub() Press(f, "Button4"))
        f.Close()
        Click(Forms("输出").Controls("TreeView1").Nodes("fz").Nodes(0), 2)
        Press(f, "Button1")
        Assert.Equal(first, columns())
        ' A second item saved and the first deleted: the second reopens from the list file.
        f.Close()
        f = NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;面积;面积;合计")
        f.Controls("TextBox3").Value = "媒体面积"
        Refused("信息提示|当前设置保存成功! ", Sub() Press(f, "Button4"))
        f.Close()
        Dim tv As WinForm.TreeView = Forms("输出").Controls("TreeView1")
        tv.SelectedNode = tv.Nodes("fz").Nodes(0)
        Dialogs.Reset("OK")
        ' With OK queued, this button deletes the selected first item, which leaves 媒体面积 as the
        ' first child.
        Press(Forms("输出"), "Button_6e9501c9")
        Click(tv.Nodes("fz").Nodes(0), 2)
        Assert.Equal("媒体面积", f.Controls("TextBox3").Value)
    End Sub

    <Fact>
    Public Sub ACustomReportScriptFillsTheOutputTable()
        Start()
        Press("Cxtj/Tj/Dzbb")
        Dim f = Forms("定制报表")
        Sets(f, "DateTimePicker1", #12/1/2010#, "DateTimePicker2", #1/31/2011#)
        f.Controls("RadioButton1").Checked = True
        f.Controls("TextBox2").Value = "房地产"
        ' Start and end dates in different years are refused.
        Refused("信息提示|数据起止日期必须在同一年度! ", Sub() Press(f, "Button_7dab4558"))
        Sets(f, "DateTimePicker1", #1/1/2010#, "DateTimePicker2", #12/31/2010#)
        Press(f, "Button_7dab4558")
        Dim t = Tables("输出_Table1")
        ' In 2010 the 房地产 ads are in 羊城晚报 and 深圳特区报, and they are checked in this order.
        Assert.Equal({"羊城晚报", "深圳特区报"}, t.Rows.Select(Function(r) r("媒体名称")))
        Assert.Equal("【1-12月媒体广告统计】", Forms("输出").Controls("Label16").Text)
    End Sub

    ''' <summary>Clicks (1) or double-clicks (2) a node of a tree.</summary>
    Private Shared Sub Click(ByVal n As WinForm.TreeNode, ByVal clicks As Integer)
        ' A clicks value of 1 raises the click handler, and any other value raises the
        ' double-click handler, at point 0,0.
        Invoke(n.Base.TreeView, If(clicks = 1, "OnNodeMouseClick", "OnNodeMouseDoubleClick"), New TreeNodeMouseClickEventArgs(n.Base, MouseButtons.Left, clicks, 0, 0))
    End Sub

    <Fact>
    Public Sub CustomerFlowStatisticsAndTheCustomerDetailOfAMedium()
        Start()
        ' This second A ad, in 广州日报, puts A in both Guangzhou media.
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 品牌, 推算费用, 面积) values (@p0, @p1, @p2, @p3, 'A', 70, 1)", "广州", "广州日报", #5/1/2010#, "房地产")
        ' Every ad gets the type 普通 so that all of them match the type picked below.
        TestProject.Sql("update ys_广告数据 set 广告类型='普通'")
        Press("Cxtj/Tj/Tjfx")
        Dim o = Shown("输出")
        Dim kh As WinForm.TreeNode = o.Controls("TreeView1").Nodes("kh")
        Click(kh.Nodes("kh0"), 2)
        Dim f = Forms("统计设置")
        ' The settings are refused until the range and the period are set.
        Refused("信息提示|统计范围及分析区间为必须设置项目! ", Sub() Press(f, "Button_9fee89f0"))
        Sets(f, "ComboBox1", "广州", "CheckedComboBox1", "普通", "DateTimePicker1", #1/1/2010#, "DateTimePicker2", #12/31/2010#)
        f.Controls("RadioButton1").Checked = True
        Press(f, "Button_9fee89f0")
        Click(kh.Nodes("kh1"), 2)
        Dim t = Tables("输出_Table1")
        Dim i = t.FindRow("媒体名称='羊城晚报' and 行业类别='小计'")
        ' In Guangzhou in 2010, 羊城晚报 has one customer, A. A also advertises in 广州日报, so it is
        ' shared and 羊城晚报 has no exclusive customer. 广州日报's B is the one customer 羊城晚报 lacks.
        Assert.Equal({1, 1, 0, 1}, {"客户总量_客户数", "重叠客户_客户数_值", "独家客户_客户数_值", "缺少客户_客户数"}.Select(Function(c) CInt(t.Rows(i)(c))))
        t.Position = i
        ' The current row is set first, then the cell double-click opens 客户明细 for that row's
        ' region, medium and industry.
        Invoke(o.Controls("Table1").BaseControl, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, i))
        Assert.Equal("【广州 - 羊城晚报】     查询行业: 小计", Forms("客户明细").Text)
        Assert.Equal({"A", "B", "A"}, {1, 3, 5}.Select(Function(n) Tables("客户明细_Table" & n).Rows.Single()("客户")))
        Assert.Equal(0, Tables("客户明细_Table7").Rows.Count)
    End Sub

    <Fact>
    Public Sub CustomersOfASingleDayAreComparedOverTheWholeComparisonPeriod()
        Start()
        TestProject.Sql("update ys_广告数据 set 广告类型='普通'")
        Press("Cxtj/Tj/Tjfx")
        Dim kh As WinForm.TreeNode = Shown("输出").Controls("TreeView1").Nodes("kh")
        Click(kh.Nodes("kh0"), 2)
        Dim f = Forms("统计设置")
        ' The period is one day, 3/2/2010, and the comparison runs from 1/1/2011 to 2/28/2011.
        Sets(f, "ComboBox1", "广州", "CheckedComboBox1", "普通", "DateTimePicker1", #3/2/2010#, "DateTimePicker2", #3/2/2010#, "DateTimePicker3", #1/1/2011#, "DateTimePicker4", #2/28/2011#)
        f.Controls("RadioButton1").Checked = True
        Press(f, "Button_9fee89f0")
        Click(kh.Nodes("kh2"), 2)
        Dim t = Tables("输出_Table1")
        Dim r = t.Rows(t.FindRow("媒体名称='羊城晚报' and 行业类别='小计'"))
        ' A has ads on 3/2/2010 and again on 2/1/2011, so it counts as one stable customer and
        ' there are no new ones. The values are compared as strings.
        Assert.Equal({"1", "0"}, {"稳定客户_客户数_值", "新增客户_客户数_值"}.Select(Function(c) CStr(r(c))))
    End Sub

    ''' <summary>The key customers' settings list is numbered and grown from its menu; the shares are drawn as percentages.</summary>
    <Fact>
    Public Sub KeyCustomersAreSetThroughTheListsMenuAndShownAsShares()
        Start()
        Press("Cxtj/Tj/Tjfx")
        Dim o = Shown("输出")
        Dim gs As WinForm.TreeNode = o.Controls("TreeView1").Nodes("gs")
        Click(gs.Nodes("gs0"), 2)
        Dim f = Forms("统计区间设置")
        Sets(f, "DateTimePicker1", #1/1/2010#, "DateTimePicker2", #12/31/2010#, "ComboBox1", "广州", "TextBox1", "1=1", "NumericComboBox1", 10)
        Dim t = Tables("统计区间设置_Table1")
        ' The menu's AddNew adds a row and makes it current, so t.Position then points at the row
        ' to fill.
        t.ShowContextMenu()("AddNew").PerformClick()
        t.Edit(t.Position, "A", "广州")
        t.Edit(t.Position, "B", "羊城晚报,广州日报")
        Assert.Equal("Tj_1", t.ShowContextMenu().Name)
        Assert.Equal(1, t.Current("序号"))
        f.Controls("CheckBox1").Checked = True
        f.Controls("RadioButton5").Checked = True
        Press(f, "Button_3834e5b1")
        Click(gs.Nodes("gs10"), 2)
        Click(gs.Nodes("gs10").Nodes(0), 2)
        Dim out = Tables("输出_Table1")
        Dim g As DataGridView = o.Controls("Table1").BaseControl
        ' In Guangzhou in 2010, A is 羊城晚报's only customer, so its share shows as 100.00% and the
        ' count row shows 1 个.
        Assert.Equal({"100.00%", "1 个"}, {"客户='A'", "客户='最高份额客户数量'"}.Select(Function(w) g("羊城晚报febl1", out.FindRow(w)).FormattedValue))
    End Sub

    <Fact>
    Public Sub TheAdsOfABrandAreShownInDetail()
        Start()
        TestProject.Sql("insert into 采集_行业列表 (一级行业) values (@p0)", "房地产")
        ' The industry and brand A are added so that the 房地产 node and A's row exist for the detail
        ' button.
        TestProject.Sql("insert into ys_客户资料 (客户类型, 品牌, 一级行业, 广告主) values (@p0, 'A', @p1, 'a')", "非代理", "房地产")
        Press("Sjlr/Ppgl/Hygl")
        Dim b = Shown("品牌管理")
        Click(b.Controls("TreeView1").Nodes("房地产"), 1)
        Tables("品牌管理_Table1").Position = 0
        Press(b, "Button_d8d4e454")
        ' A's two ads come back in insert order, with fees 100 and 150.
        Assert.Equal({100.0, 150.0}, Tables("查看明细_Table1").Rows.Select(Function(r) CDbl(r("推算费用"))))
    End Sub

    <Fact>
    Public Sub AChartOfTheOutputChangesTypeLookAndSeriesAndIsSaved()
        Dim folder = Start()
        Press(NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计", "分组统计_Table2;面积;面积;合计"), "Button1")
        Press("Cxtj/Tj/Tbsz")
        ' Saving the chart settings is refused until a value axis series is chosen.
        Refused("信息提示|数据系列中的数值轴(Y)必须设置! ", Sub() Press(Forms("图表设置"), "Button8"))
        Dim o = Forms("输出")
        o.Controls("TabControl1").SelectedIndex = 1
        o.Controls("RadioButton1").Checked = True
        Sets(o, "ComboBox1", "(0)媒体", "CheckedComboBox1", "(1)推算额,(2)面积")
        Dim ch As WinForm.Chart = o.Controls("Chart1")
        Assert.Equal({"(1)推算额", "(2)面积"}, ch.SeriesList.Select(Function(x) x.Text))
        ' The second series' Y values follow the 面积 column row for row.
        Assert.Equal(Tables("输出_Table1").Rows.Select(Function(r) r("面积")), ch.SeriesList(1).Y.Values)
        o.Controls("RadioButton2").Checked = True
        Sets(o, "CheckedComboBox2", "(2)面积")
        o.Controls("RadioButton4").Checked = True
        ' RadioButton2 stays checked after RadioButton4 is set, so the two belong to different
        ' groups. The chart then draws lines, with columns as the second type.
        Assert.True(o.Controls("RadioButton2").Checked)
        Assert.Equal({ChartTypeEnum.Line, ChartTypeEnum.Column}, {ch.ChartType, ch.ChartType2})
        o.Controls("CheckBox5").Checked = True
        o.Controls("ComboBox2").Value = "下边"
        Assert.Equal(CompassEnum.South, ch.LegendCompass)
        Dim title As String = ""
        Dim typed As Exception = Nothing
        ' The handler passed to Dialogs.Act works inside 图系 while it is open. An exception from
        ' typing "-" is kept in typed instead of escaping, so the assertion below reports it.
        Dialogs.Act(Sub()
                        title = Forms("图系").Text
                        Forms("图系").Controls("TextBox_db3e6059").Value = "推算额(元)"
                        Try
                            Forms("图系").Controls("TextBox_79eca0cb").Value = "-"
                        Catch ex As Exception
                            typed = ex
                        End Try
                        Forms("图系").Close()
                    End Sub)
        ' A left press at 20,100 on the chart opens the settings for the first series.
        Invoke(ch.BaseControl, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, 100, 0))
        Assert.Equal("图系【(1)推算额】设置窗口", title)
        Assert.Null(typed)
        Dim file = Path.Combine(folder, "图表.wmf")
        ' The answer with a leading "=" gives the file name for the save, which is inside the
        ' project folder.
        Dialogs.Reset("=" & file)
        Press(o, "Button_6e0a2cfb")
        Assert.True(IO.File.Exists(file))
        ' Chart2 carries the series caption set in 图系.
        Assert.Equal("推算额(元)", o.Controls("Chart2").SeriesList(0).Text)
    End Sub

    <Fact>
    Public Sub TheChartTabTakesAnOutputViewWithoutNumbers()
        Start()
        Press(NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计"), "Button1")
        Dim o = Forms("输出")
        Press(o, "Button_3143c4fc")
        Dim m = Forms("交流管理窗口")
        Press(m, "Button_0d2c3233")
        Dim v = Forms("视图")
        v.Controls("TextBox1").Value = "媒体"
        Press(v, "Button_cb16d974")
        Tables("视图_Table1").Rows(0)("显示") = True
        Press(v, "Button_8acac327")
        Dim list As WinForm.ListBox = m.Controls("ListBox1")
        list.SelectedIndex = 0
        Invoke(list.BaseControl, "OnDoubleClick", EventArgs.Empty)
        o.Controls("TabControl1").SelectedIndex = 1
        ' With only a non-numeric column shown, no series is offered, not even after the X axis is
        ' picked.
        Assert.Equal("", o.Controls("CheckedComboBox1").ComboList)
        o.Controls("ComboBox1").Value = "(0)媒体"
        Assert.Equal("", o.Controls("CheckedComboBox1").ComboList)
    End Sub

    ''' <summary>The look of 推算额, on the secondary axis, is saved before the series itself is.</summary>
    <Fact>
    Public Sub ASeriesWhoseLookWasSavedFirstOpensAgainAndIsExported()
        Dim folder = Start()
        Press(NewStatistic("fz", "分组统计_Table1;媒体名称;媒体;", "分组统计_Table2;推算费用;推算额;合计", "分组统计_Table2;面积;面积;合计"), "Button1")
        Press("Cxtj/Tj/Tbsz")
        Dim s = Forms("图表设置")
        Sets(s, "ComboBox1", "柱形图", "CheckedComboBox1", "(1)推算额,(2)面积", "CheckedComboBox3", "(1)推算额", "CheckBox10", True)
        Press(s, "Button_0a3c20eb")
        Dim list As WinForm.ListBox = s.Controls("ListBox2")
        list.SelectedIndex = 0
        ' The listed series is opened and its look saved before the series itself is, then opened
        ' again to check that its settings come back.
        Invoke(list.BaseControl, "OnDoubleClick", EventArgs.Empty)
        Press(Forms("图表数据系列"), "Button_1d7d9bfa")
        Press(Forms("图表外观"), "Button_a3a54d97")
        Forms("图表数据系列").Close()
        Invoke(list.BaseControl, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal("推算额", Forms("图表数据系列").Controls("TextBox1").Value)
        Forms("图表数据系列").Close()
        ' Each chart type is rebuilt and exported to an .xls file named after it.
        For Each type In {"柱形图", "饼图"}
            s.Controls("ComboBox1").Value = type
            Press(s, "Button_0a3c20eb")
            Dialogs.Reset("=" & Path.Combine(folder, type & ".xls"))
            Press(s, "Button8")
            Assert.True(File.Exists(Path.Combine(folder, type & ".xls")))
        Next
    End Sub

    <Fact>
    Public Sub PageHeaderFooterAndTitleSettingsAreWrittenAndReadBack()
        Dim folder = TestProject.Open()
        LoginTests.LogIn()
        Press("Print/Setup/Page")
        Dim f = Forms("打印设置_页面")
        Assert.Equal("A4", f.Controls("ComboBox1").Value)
        f.Controls("ComboBox1").Value = "A3"
        f.Controls("RadioButton2").Checked = True
        Press(f, "Button_7fb18f8b")
        Press("Print/Setup/HeaderFooter")
        Dim h = Forms("打印设置_页眉页脚")
        h.Controls("TextBox2").Value = "广告监测"
        Press(h, "Button_0d696a4a")
        Press("Print/Setup/Title")
        Forms("打印设置_标题").Controls("TextBox1").Value = "媒体广告统计"
        Press(Forms("打印设置_标题"), "Button_c4e182f4")
        ' The text is split on CR alone, so every line after the first keeps its leading LF, which
        ' the expected values include.
        Dim lines() As String = File.ReadAllText(Path.Combine(folder, "Net", "PageSetup.Txt")).Split(vbCr(0))
        Assert.Equal({"纸张=8", vbLf & "高度=420", vbLf & "主标题=媒体广告统计", vbLf & "页眉标题中=广告监测"}, {lines(0), lines(2), lines(8), lines(20)})
        Press("Print/Setup/Page")
        Assert.Equal("A3", f.Controls("ComboBox1").Value)
        Assert.True(f.Controls("RadioButton2").Checked)
        ' RadioButton1 and RadioButton2 are exclusive, so checking one clears the other.
        f.Controls("RadioButton1").Checked = True
        Assert.False(f.Controls("RadioButton2").Checked)
        Press("Print/Setup/HeaderFooter")
        Assert.Equal("广告监测", h.Controls("TextBox2").Value)
    End Sub

End Class
