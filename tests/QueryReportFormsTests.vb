' Part 026: the query, statistics, chart and print-setting forms, opened from where the program opens them.
Imports System.IO

Public Class QueryReportFormsTests

    Private Shared Function Item(ByVal path As String) As RibbonMenu.RibbonItem
        Dim p() As String = path.Split("/"c)
        Dim i As RibbonMenu.RibbonItem = GlobalProperties.RibbonTabs(p(0))
        For Each name In p.Skip(1)
            i = i(name)
        Next
        Return i
    End Function

    ''' <summary>Four ads: two of 羊城晚报 (房地产, 2010 and 2011), one of 广州日报 (汽车), one of 深圳特区报.</summary>
    Private Shared Sub SeedAds()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 品牌, 广告主, 推算费用, 刊例费用, 面积, 广告条数) values " &
                        "(@p0, @p1, @p2, @p3, 'A', 'a', 100, 200, 2, 1), (@p0, @p1, @p4, @p3, 'A', 'a', 150, 300, 3, 1), " &
                        "(@p0, @p5, @p6, @p7, 'B', 'b', 80, 90, 1, 1), (@p8, @p9, @p2, @p3, 'C', 'c', 50, 60, 1, 1)",
                        "广州", "羊城晚报", #3/2/2010#, "房地产", #2/1/2011#, "广州日报", #3/3/2010#, "汽车", "深圳", "深圳特区报")
    End Sub

    Private Shared Function Open(ByVal form As String) As WinForm.Form
        Dim f As WinForm.Form = GlobalProperties.Forms(form)
        f.Open()
        Return f
    End Function

    ''' <summary>Clicks a button the way a mouse does: it takes the focus first.</summary>
    Private Shared Sub Press(ByVal f As WinForm.Form, ByVal button As String)
        Dim b As WinForm.Button = f.Controls(button)
        b.Focus()
        b.PerformClick()
    End Sub

    ''' <summary>Adds rows "A;B;C" to a grid of a statistics form.</summary>
    Private Shared Sub AddItems(ByVal table As String, ByVal ParamArray items() As String)
        For Each i In items
            Dim p() As String = i.Split(";"c)
            Dim r As Row = GlobalProperties.Tables(table).AddNew()
            r("A") = p(0) : r("B") = p(1) : r("C") = p(2)
        Next
    End Sub

    <Fact>
    Public Sub GroupStatisticsWithTheYearOnYearGrowthAndCrossStatisticsWithTotals()
        TestProject.Open()
        LoginTests.LogIn()
        SeedAds()
        Item("Cxtj/Tj/Tjfx").PerformClick()
        Dim o As WinForm.Form = Open("输出")
        Dim tv As WinForm.TreeView = o.Controls("TreeView1")
        tv.SelectedNode = tv.Nodes("fz")
        o.Controls("Button_5c454b4f").PerformClick()
        Dim f As WinForm.Form = GlobalProperties.Forms("分组统计")
        Dialogs.Reset("OK")
        Press(f, "Button1")
        Assert.Equal("信息提示|请先设置正确的统计项目! ", Dialogs.Seen.Single())
        AddItems("分组统计_Table1", "日期;年;年", "媒体名称;媒体;")
        AddItems("分组统计_Table2", "推算费用;推算额;合计")
        f.Controls("CheckBox2").Checked = True
        Press(f, "Button1")
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        Assert.Equal(4, t.Rows.Count)
        Dim r As Row = t.Rows.Single(Function(x) x("媒体") = "羊城晚报" AndAlso x("年") = 2011)
        Assert.Equal(0.5, CDbl(r("推算费用stp")), 6)
        Assert.Equal("【自定义分组统计结果】", o.Controls("Label16").Text)
        tv.SelectedNode = tv.Nodes("jc")
        o.Controls("Button_5c454b4f").PerformClick()
        f = GlobalProperties.Forms("交叉统计")
        AddItems("交叉统计_Table1", "媒体名称;媒体;")
        AddItems("交叉统计_Table2", "媒体名称;媒体;")
        AddItems("交叉统计_Table3", "推算费用;推算额;累计值")
        Dialogs.Reset("OK")
        Press(f, "Button1")
        Assert.Equal("信息提示|水平分组和垂直分组中不允许有相同的项目字段! ", Dialogs.Seen.Single())
        GlobalProperties.Tables("交叉统计_Table2")(0, "A") = "日期"
        GlobalProperties.Tables("交叉统计_Table2")(0, "C") = "年"
        f.Controls("CheckBox1").Checked = True
        f.Controls("CheckBox2").Checked = True
        Press(f, "Button1")
        Assert.Equal(250.0, CDbl(t.Rows.Single(Function(x) x("媒体") = "羊城晚报")("合计")))
        Assert.Equal({230.0, 150.0, 380.0}, {"V1", "V2", "合计"}.Select(Function(c) CDbl(t.Rows.Single(Function(x) x("媒体") = "合计")(c))))
    End Sub

    <Fact>
    Public Sub PagesAreQueriedByRegionMediumAndDateAndCustomersByIndustry()
        TestProject.Open()
        LoginTests.LogIn()
        SeedAds()
        TestProject.Sql("update ys_广告数据 set 版面叠次='A', 叠次名称='要闻', 报型='对开'")
        TestProject.Sql("insert into ys_版面数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型, 版数, 面积) values " &
                        "(@p0, @p1, @p2, 'A', '要闻', '对开', 8, 40), (@p0, @p1, @p3, 'A', '要闻', '对开', 8, 40), (@p0, @p4, @p2, 'A', '要闻', '对开', 4, 20)",
                        "广州", "羊城晚报", #3/2/2010#, #2/1/2011#, "广州日报")
        TestProject.Sql("insert into ys_叠版数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型) values (@p0, @p1, @p2, 'A', '要闻', '对开')", "广州", "羊城晚报", #3/2/2010#)
        Item("Cxtj/Cx/Dbcx").PerformClick()
        Dim q As WinForm.Form = Open("查询窗口")
        Dialogs.Reset("OK")
        q.Controls("Button_afe9a846").PerformClick()
        Assert.Equal("警告|请先设置查询条件! ", Dialogs.Seen.Single())
        q.Controls("DateTimePicker3").Value = #1/1/2010#
        q.Controls("DateTimePicker4").Value = #12/31/2010#
        q.Controls("CheckedComboBox5").Value = "广州"
        q.Controls("CheckedComboBox6").Value = "羊城晚报"
        q.Controls("Button_afe9a846").PerformClick()
        Dim t As Table = GlobalProperties.Tables("查询窗口_Table2")
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(0.05, CDbl(t.Rows(0)("面积_广告占版率")))
        Assert.Equal(1, GlobalProperties.Tables("查询窗口_Table3").Rows.Count)
        ' The customer query: the brands of an industry, then the ads of the brand picked.
        Item("Cxtj/Cx/Khcx").PerformClick()
        q.Controls("CheckedComboBox1").Value = "房地产"
        q.Controls("RadioButton1").Checked = True
        q.Controls("Button_0f0ed91d").PerformClick()
        Dim tv As WinForm.TreeView = q.Controls("TreeView1")
        Assert.Equal({"A", "C"}, tv.Nodes.Select(Function(n) n.Text).OrderBy(Function(x) x))
        tv.Nodes("A").Checked = True
        q.Controls("Button_2f6ecb5f").PerformClick()
        t = GlobalProperties.Tables("查询窗口_Table4")
        Assert.Equal(2, t.Rows.Count)
        Assert.All(t.Rows, Sub(r) Assert.Equal("A", r("品牌")))
    End Sub

    ''' <summary>Double-clicks a control the way a mouse does.</summary>
    Private Shared Sub DoubleClick(ByVal c As System.Windows.Forms.Control)
        GetType(System.Windows.Forms.Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub AColumnViewIsSavedByNameAndApplied()
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        Item("Cxtj/Cx/Ggcx").PerformClick()
        Open("查询窗口").Controls("Button_2860c723").PerformClick()
        Dim m As WinForm.Form = GlobalProperties.Forms("交流管理窗口")
        m.Controls("Button_0d2c3233").PerformClick()
        Dim v As WinForm.Form = GlobalProperties.Forms("视图")
        Dim t As Table = GlobalProperties.Tables("视图_Table1")
        Assert.Contains(t.Rows, Function(r) r("字段名称") = "品牌")
        v.Controls("TextBox1").Value = "品牌视图"
        v.Controls("Button_cb16d974").PerformClick()
        Dialogs.Reset("OK")
        v.Controls("Button_8acac327").PerformClick()
        Assert.Equal("信息提示|视图中的显示列必须有 1 个或以上! ", Dialogs.Seen.Single())
        For Each r In t.Rows.Where(Function(x) x("字段名称") = "品牌" OrElse x("字段名称") = "媒体名称")
            r("显示") = True
        Next
        v.Controls("Button_8acac327").PerformClick()
        Assert.False(v.Opened)
        Assert.True(File.Exists(Path.Combine(folder, "Net", "GgcxList.Txt")))
        Dim list As WinForm.ListBox = m.Controls("ListBox1")
        Assert.Equal("品牌视图", list.ComboList)
        list.SelectedIndex = 0
        DoubleClick(list.BaseControl)
        Assert.False(m.Opened)
        Dim q As Table = GlobalProperties.Tables("查询窗口_Table1")
        Assert.Equal({"媒体名称", "品牌"}, q.Cols.Where(Function(c) c.Visible).Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub ACustomReportScriptFillsTheOutputTable()
        TestProject.Open()
        LoginTests.LogIn()
        SeedAds()
        Item("Cxtj/Tj/Dzbb").PerformClick()
        Dim f As WinForm.Form = GlobalProperties.Forms("定制报表")
        f.Controls("DateTimePicker1").Value = #12/1/2010#
        f.Controls("DateTimePicker2").Value = #1/31/2011#
        f.Controls("RadioButton1").Checked = True
        f.Controls("TextBox2").Value = "房地产"
        Dialogs.Reset("OK")
        f.Controls("Button_7dab4558").PerformClick()
        Assert.Equal("信息提示|数据起止日期必须在同一年度! ", Dialogs.Seen.Single())
        f.Controls("DateTimePicker1").Value = #1/1/2010#
        f.Controls("DateTimePicker2").Value = #12/31/2010#
        Assert.Equal("1-12月", f.Controls("TextBox1").Value)
        f.Controls("Button_7dab4558").PerformClick()
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        Assert.Equal({"羊城晚报", "深圳特区报"}, t.Rows.Select(Function(r) CStr(r("媒体名称"))))
        Assert.Equal(100.0, CDbl(t.Rows(0)("推算费用")))
        Assert.Equal("【1-12月媒体广告统计】", GlobalProperties.Forms("输出").Controls("Label16").Text)
    End Sub

    Private Shared Sub Invoke(ByVal c As Object, ByVal method As String, ByVal e As EventArgs)
        c.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Double-clicks a node of a tree the way a mouse does.</summary>
    Private Shared Sub DoubleClick(ByVal n As WinForm.TreeNode)
        Invoke(n.Base.TreeView, "OnNodeMouseDoubleClick", New System.Windows.Forms.TreeNodeMouseClickEventArgs(n.Base, System.Windows.Forms.MouseButtons.Left, 2, 0, 0))
    End Sub

    <Fact>
    Public Sub CustomerFlowStatisticsAndTheCustomerDetailOfAMedium()
        TestProject.Open()
        LoginTests.LogIn()
        SeedAds()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 品牌, 广告主, 推算费用, 刊例费用, 面积, 广告条数) values (@p0, @p1, @p2, @p3, 'A', 'a', 70, 90, 1, 1)", "广州", "广州日报", #5/1/2010#, "房地产")
        TestProject.Sql("update ys_广告数据 set 广告类型='普通'")
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称, 整版面积) values (@p0, @p1, 40), (@p0, @p2, 40)", "广州", "羊城晚报", "广州日报")
        TestProject.Sql("insert into 采集_广告类型 (区域, 媒体名称, 广告类型) values (@p0, @p1, '普通')", "广州", "羊城晚报")
        Item("Cxtj/Tj/Tjfx").PerformClick()
        Dim o As WinForm.Form = Open("输出")
        Dim kh As WinForm.TreeNode = CType(o.Controls("TreeView1"), WinForm.TreeView).Nodes("kh")
        DoubleClick(kh.Nodes("kh0"))
        Dim f As WinForm.Form = GlobalProperties.Forms("统计设置")
        Dialogs.Reset("OK")
        f.Controls("Button_9fee89f0").PerformClick()
        Assert.Equal("信息提示|统计范围及分析区间为必须设置项目! ", Dialogs.Seen.Single())
        f.Controls("ComboBox1").Value = "广州"
        f.Controls("CheckedComboBox1").Value = "普通"
        f.Controls("DateTimePicker1").Value = #1/1/2010#
        f.Controls("DateTimePicker2").Value = #12/31/2010#
        f.Controls("RadioButton1").Checked = True
        f.Controls("Button_9fee89f0").PerformClick()
        DoubleClick(kh.Nodes("kh1"))
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        Dim i As Integer = t.FindRow("媒体名称='羊城晚报' and 行业类别='小计'")
        Assert.Equal({1, 1, 0, 1}, {"客户总量_客户数", "重叠客户_客户数_值", "独家客户_客户数_值", "缺少客户_客户数"}.Select(Function(c) CInt(t.Rows(i)(c))))
        t.Position = i
        Invoke(o.Controls("Table1").BaseControl, "OnCellDoubleClick", New System.Windows.Forms.DataGridViewCellEventArgs(0, i))
        Assert.Equal("【广州 - 羊城晚报】     查询行业: 小计", GlobalProperties.Forms("客户明细").Text)
        Assert.Equal("A", GlobalProperties.Tables("客户明细_Table1").Rows.Single()("客户"))
        Assert.Equal("B", GlobalProperties.Tables("客户明细_Table3").Rows.Single()("客户"))
        Assert.Equal("A", GlobalProperties.Tables("客户明细_Table5").Rows.Single()("客户"))
        Assert.Equal(0, GlobalProperties.Tables("客户明细_Table7").Rows.Count)
    End Sub

    <Fact>
    Public Sub AChartOfTheOutputChangesTypeAndSeriesAndIsSaved()
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        SeedAds()
        Item("Cxtj/Tj/Tjfx").PerformClick()
        Dim o As WinForm.Form = Open("输出")
        Dim tv As WinForm.TreeView = o.Controls("TreeView1")
        tv.SelectedNode = tv.Nodes("fz")
        o.Controls("Button_5c454b4f").PerformClick()
        AddItems("分组统计_Table1", "媒体名称;媒体;")
        AddItems("分组统计_Table2", "推算费用;推算额;合计", "面积;面积;合计")
        Press(GlobalProperties.Forms("分组统计"), "Button1")
        Item("Cxtj/Tj/Tbsz").PerformClick()
        Dialogs.Reset("OK")
        Press(GlobalProperties.Forms("图表设置"), "Button8")
        Assert.Equal("信息提示|数据系列中的数值轴(Y)必须设置! ", Dialogs.Seen.Single())
        o.Controls("TabControl1").SelectedIndex = 1
        o.Controls("RadioButton1").Checked = True
        o.Controls("ComboBox1").Value = "(0)媒体"
        o.Controls("CheckedComboBox1").Value = "(1)推算额,(2)面积"
        Dim ch As WinForm.Chart = o.Controls("Chart1")
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        Assert.Equal(ChartTypeEnum.Column, ch.ChartType)
        Assert.Equal({"(1)推算额", "(2)面积"}, ch.SeriesList.Select(Function(x) x.Text))
        Assert.Equal(t.Rows.Select(Function(r) CDbl(r("面积"))), ch.SeriesList(1).Y.Values.Select(Function(v) CDbl(v)))
        o.Controls("RadioButton2").Checked = True
        Assert.Equal(ChartTypeEnum.Line, ch.ChartType)
        o.Controls("CheckBox5").Checked = True
        o.Controls("ComboBox2").Value = "下边"
        Assert.Equal(CompassEnum.South, ch.LegendCompass)
        Invoke(ch.BaseControl, "OnMouseDown", New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 20, 100, 0))
        Dim g As WinForm.Form = GlobalProperties.Forms("图系")
        Assert.Equal("图系【(1)推算额】设置窗口", g.Text)
        g.Controls("TextBox_db3e6059").Value = "推算额(元)"
        Assert.Equal("推算额(元)", ch.SeriesList(0).Text)
        Dim file As String = Path.Combine(folder, "图表.wmf")
        Dialogs.Reset("=" & file)
        o.Controls("Button_6e0a2cfb").PerformClick()
        Assert.True(IO.File.Exists(file))
        Assert.Equal("推算额(元)", CType(o.Controls("Chart2"), WinForm.Chart).SeriesList(0).Text)
    End Sub

    <Fact>
    Public Sub PageHeaderFooterAndTitleSettingsAreWrittenAndReadBack()
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        Item("Print/Setup/Page").PerformClick()
        Dim f As WinForm.Form = GlobalProperties.Forms("打印设置_页面")
        Assert.Equal("A4", f.Controls("ComboBox1").Value)
        f.Controls("ComboBox1").Value = "A3"
        f.Controls("RadioButton2").Checked = True
        f.Controls("NumericComboBox3").Value = 20
        f.Controls("Button_7fb18f8b").PerformClick()
        Item("Print/Setup/HeaderFooter").PerformClick()
        f = GlobalProperties.Forms("打印设置_页眉页脚")
        f.Controls("TextBox2").Value = "广告监测"
        f.Controls("CheckBox1").Checked = False
        f.Controls("Button_0d696a4a").PerformClick()
        Item("Print/Setup/Title").PerformClick()
        f = GlobalProperties.Forms("打印设置_标题")
        f.Controls("TextBox1").Value = "媒体广告统计"
        f.Controls("NumericComboBox1").Value = 5
        f.Controls("Button_c4e182f4").PerformClick()
        Dim lines() As String = File.ReadAllText(Path.Combine(folder, "Net", "PageSetup.Txt")).Split(vbCr(0))
        Assert.Equal("纸张=8", lines(0))
        Assert.Equal(vbLf & "高度=420", lines(2))
        Assert.Equal(vbLf & "主标题=媒体广告统计", lines(8))
        Assert.Equal(vbLf & "页眉标题中=广告监测", lines(20))
        Item("Print/Setup/Page").PerformClick()
        f = GlobalProperties.Forms("打印设置_页面")
        Assert.Equal("A3", f.Controls("ComboBox1").Value)
        Assert.True(f.Controls("RadioButton2").Checked)
        Assert.Equal(20.0, f.Controls("NumericComboBox3").Value)
        Item("Print/Setup/HeaderFooter").PerformClick()
        Assert.Equal("广告监测", GlobalProperties.Forms("打印设置_页眉页脚").Controls("TextBox2").Value)
        Assert.False(GlobalProperties.Forms("打印设置_页眉页脚").Controls("CheckBox1").Checked)
        Item("Print/Setup/Title").PerformClick()
        Assert.Equal(5.0, GlobalProperties.Forms("打印设置_标题").Controls("NumericComboBox1").Value)
    End Sub

End Class
