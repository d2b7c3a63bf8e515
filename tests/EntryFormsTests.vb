' Part 026: the forms that enter and edit ad records and page layouts, driven as their user does.
Imports System.Windows.Forms

Public Class EntryFormsTests

    Private Shared Function F(ByVal name As String) As WinForm.Form
        Return GlobalProperties.Forms(name)
    End Function

    Private Shared Function Tb(ByVal name As String) As Table
        Return GlobalProperties.Tables(name)
    End Function

    ''' <summary>One medium's maintenance lists and prices, and a brand; logged in, the main window set to 2010-3-2.</summary>
    Private Shared Sub Seed()
        TestProject.Open()
        Dim m As String = "@p0, @p1, "
        Dim gz() As Object = {"广州", "羊城晚报"}
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称, 媒体代码) values (" & m & "@p2)", gz.Concat({"YC"}).ToArray())
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (" & m & "@p2, @p3, @p4)", gz.Concat({"2010版", #1/1/2010#, #12/31/2010#}).ToArray())
        TestProject.Sql("insert into 采集_叠类 (区域, 媒体名称, 版面叠次, 叠次名称, 报型) values (" & m & "@p2, @p3, @p4), (" & m & "@p5, @p6, @p4)", gz.Concat({"A叠", "要闻", "对开", "B叠", "经济"}).ToArray())
        TestProject.Sql("insert into 采集_广告类型 (区域, 媒体名称, 广告类型) values (" & m & "@p2)", gz.Concat({"品牌"}).ToArray())
        TestProject.Sql("insert into 采集_计价版位 (区域, 媒体名称, 价格体系, 广告类型, 计价版位) values (" & m & "@p2, @p3, @p4)", gz.Concat({"2010版", "品牌", "普通"}).ToArray())
        TestProject.Sql("insert into 采集_广告颜色 (广告颜色) values (@p0)", "彩色")
        TestProject.Sql("insert into 采集_规格列表 (区域, 媒体名称, 规格, 高, 宽, 尺寸, 面积) values (" & m & "@p2, 2, 3, @p3, 6)", gz.Concat({"半版", "2×3"}).ToArray())
        TestProject.Sql("insert into 采集_刊例价格 (区域, 媒体名称, 价格体系, 广告类型, 计价版位, 规格, 尺寸, 适应周期, 彩色) values (" & m & "@p2, @p3, @p4, @p5, @p6, @p7, 1000)",
                        gz.Concat({"2010版", "品牌", "普通", "半版", "2×3", "星期二"}).ToArray())
        TestProject.Sql("insert into 采集_行业设置 (区域, 媒体名称, 价格体系, 一级行业, 二级行业, 扣率) values (" & m & "@p2, @p3, @p4, 0.5)", gz.Concat({"2010版", "家电", "空调"}).ToArray())
        TestProject.Sql("insert into ys_客户资料 (客户类型, 品牌, 一级行业, 二级行业, 广告主) values (@p0, @p1, @p2, @p3, @p4)", "非代理", "美的", "家电", "空调", "美的集团")
        TestProject.Sql("insert into ys_商品名称 (品牌, 一级行业, 商品名称) values (@p0, @p1, @p2), (@p0, @p1, @p3)", "美的", "家电", "变频空调", "冰箱")
        LoginTests.LogIn()
        Dim main As WinForm.Form = F("主窗口")
        main.Controls("DateTimePicker1").Value = #3/2/2010#
        main.Controls("ComboBox1").Value = "广州"
    End Sub

    ''' <summary>The main window's entry state for the medium (a new ad row), and the entry form opened from it.</summary>
    Private Shared Function OpenEntry() As WinForm.Form
        F("主窗口").Controls("ComboBox2").Value = "羊城晚报"
        F("主窗口").Controls("Button_c1555b9f").PerformClick()
        F("主窗口").Controls("Button1").PerformClick()
        Return Active(F("录入窗口"))
    End Function

    ''' <summary>A form brought to the front, as its user would click it (shown anew: with no window manager
    ''' a form left by a closed one takes the focus no other way).</summary>
    Private Shared Function Active(ByVal form As WinForm.Form) As WinForm.Form
        form.BaseForm.Hide()
        form.BaseForm.Show()
        form.BaseForm.Activate()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Enters an entry field, types into it and presses Enter to take the one row its pick list keeps.</summary>
    Private Shared Sub Pick(ByVal form As WinForm.Form, ByVal box As String, Optional ByVal typed As String = "")
        form.Controls(box).Select()
        If typed <> "" Then form.Controls(box).Value = typed
        form.Controls(box).PressKey(Keys.Enter)
    End Sub

    ''' <summary>An ad entered field by field: each field's pick list narrowed to one row and taken.</summary>
    Private Shared Sub EnterAd(ByVal e As WinForm.Form)
        Pick(e, "TextBox1", "A")
        For Each box In {"TextBox7", "TextBox8", "TextBox10", "TextBox11"}
            Pick(e, box)
        Next
        Pick(e, "TextBox16", "美的")
    End Sub

    <Fact>
    Public Sub ANewAdIsPickedFromTheListsPricedSavedAndLogged()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        Dim r As Row = Tb("_录入").Current
        Assert.Equal("星期二", r("计价周期"))
        EnterAd(e)
        Assert.Equal({"A叠", "要闻", "普通", "2×3", "家电", "美的集团"}, {r("版面叠次"), r("叠次名称"), r("计价版位"), r("尺寸"), r("一级行业"), r("广告主")})
        Assert.Equal(6.0, r("面积"))
        Assert.Equal(1000.0, r("刊例费用"))
        Assert.Equal(500.0, r("推算费用"))
        Assert.Equal("半版", e.Controls("TextBox11").Value)
        e.Controls("Button_2ca661f9").PerformClick()
        Assert.Equal(500.0, TestProject.Scalar("select 推算费用 from ys_广告数据 where 品牌='美的' and 日期='2010-03-02'"))
        Assert.Equal(2L, LoginTests.LogCount("新增了一条广告监测数据"))
    End Sub

    <Fact>
    Public Sub PickListsAnswerTheirKeysAndADoubleClickEditsTheRow()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        e.Controls("TextBox1").Select()
        e.Controls("TextBox1").PressKey(Keys.Control Or Keys.Tab)
        Dim c As WinForm.Form = Active(F("候选值"))
        Dim t As Table = Tb("候选值_Table1")
        Assert.Equal(2, t.Count)
        t.PressKey(Keys.Up)
        Assert.Same(c.Controls("TextBox1").BaseControl, c.BaseForm.ActiveControl)
        c.Controls("TextBox1").PressKey(Keys.Down)
        t.Position = 1
        t.PressKey(Keys.Down)
        Assert.Same(c.Controls("Button1").BaseControl, c.BaseForm.ActiveControl)
        t.PressKey(Keys.Space)
        Assert.True(t.Current.Checked)
        t.PressKey(Keys.Enter)
        Assert.False(c.Opened)
        Assert.Equal("经济", Tb("_录入").Current("叠次名称"))
        Assert.Equal("B叠", e.Controls("TextBox1").Value)
        Pick(Active(e), "TextBox16", "美的")
        e.Controls("TextBox22").Select()
        e.Controls("TextBox22").PressKey(Keys.Control Or Keys.Tab)
        Dim t2 As Table = Tb("候选值2_Table1")
        t2.Position = t2.FindRow("商品名称='冰箱'")
        t2.PressKey(Keys.Enter)
        Assert.Equal("冰箱", Tb("_录入").Current("商品名称"))
        e.Controls("TextBox22").PressKey(Keys.Control Or Keys.Tab)
        t2.DoubleClickCell(t2.FindRow("商品名称='冰箱'"), "商品名称")
        F("单值").Controls("TextBox1").Value = "双门冰箱"
        F("单值").Controls("Button_d15d6192").PerformClick()
        F("候选值2").Close()
        Assert.Equal(1L, TestProject.Scalar("select count(*) from ys_商品名称 where 商品名称='双门冰箱'"))
    End Sub

    <Fact>
    Public Sub ABrandWithAdsIsKeptWhenItsDeletionIsNotConfirmed()
        Seed()
        TestProject.Sql("insert into ys_广告数据 (品牌, 广告主, 一级行业, 二级行业, 三级行业) values (@p0, @p1, @p2, @p3, @p4)", "美的", "美的集团", "家电", "空调", "")
        GlobalProperties.RibbonTabs("Sjlr")("Khzl")("Khzl").PerformClick()
        F("候选值").Controls("TextBox1").Value = "美的"
        Dim t As Table = Tb("候选值_Table1")
        t.PressKey(Keys.Space)
        Dialogs.Reset("OK", "Cancel")
        F("候选值").Controls("Button_b42f3b9e").PerformClick()
        Assert.Equal("信息提示|【美的】在数据库中存在对应的广告记录, 还要继续删除吗? ", Dialogs.Seen(1))
        Assert.Equal(1, t.Count)
    End Sub

    <Fact>
    Public Sub CheckedBrandsAreMovedToAnotherIndustryWithTheirAds()
        Seed()
        TestProject.Sql("insert into 采集_行业列表 (一级行业, 二级行业) values (@p0, @p1), (@p0, @p2)", "家电", "空调", "冰箱")
        TestProject.Sql("insert into ys_广告数据 (日期, 品牌, 广告主, 一级行业, 二级行业) values (@p0, @p1, @p2, @p3, @p4)", #3/2/2010#, "美的", "美的集团", "家电", "空调")
        GlobalProperties.RibbonTabs("Sjlr")("Ppgl")("Hygl").PerformClick()
        Dim b As WinForm.Form = F("品牌管理")
        Dialogs.Reset("OK")
        b.Controls("Button_942a926d").PerformClick()
        Assert.Equal("信息提示|请先勾选需要调整的数据记录! ", Dialogs.Seen.Single())
        b.Controls("TreeView1").ClickNode(b.Controls("TreeView1").Nodes("家电").Nodes("空调"))
        Tb("品牌管理_Table1").Rows(0).Checked = True
        Dialogs.Reset("OK", "OK")
        b.Controls("Button_942a926d").PerformClick()
        Dim t As Table = Tb("批量调整_Table1")
        t.Position = t.FindRow("二级行业='冰箱'")
        F("批量调整").Controls("CheckBox1").Checked = True
        F("批量调整").Controls("Button_b8a775d9").PerformClick()
        Assert.Equal("信息提示|批量数据已经调整完毕! ", Dialogs.Seen.Last())
        Assert.Equal("冰箱", TestProject.Scalar("select 二级行业 from ys_客户资料 where 品牌='美的'"))
        Assert.Equal("冰箱", TestProject.Scalar("select 二级行业 from ys_广告数据 where 品牌='美的'"))
    End Sub

    <Fact>
    Public Sub SpaceAdjustingGivesEachMediumTheAreaOfItsSize()
        Seed()
        TestProject.Sql("update 采集_媒体列表 set 报型=@p0, 整版面积=100", "对开")
        F("分组统计").Open()
        F("分组统计").Controls("TextBox2").Value = "广州;羊城晚报"
        F("分组统计").Controls("Button3").PerformClick()
        Dim t As Table = Tb("占版调整_Table1")
        Assert.Equal("", t(0, "规格"))
        Assert.True(t.Edit(0, "规格", "半版"))
        Assert.Equal(6.0, t(0, "面积"))
    End Sub

    <Fact>
    Public Sub AnAdOfTwoAdvertisersIsSplitByRatios()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        EnterAd(e)
        e.Controls("CheckedComboBox1").Select()
        e.Controls("CheckedComboBox1").Value = "美的集团,美的电器"
        Dialogs.Reset("OK")
        e.Controls("Button_2ca661f9").Select()
        e.Controls("Button_2ca661f9").PerformClick()
        Dim s As WinForm.Form = F("广告拆分")
        s.Controls("TextBox1").Value = "0.6"
        Dialogs.Reset("OK", "OK")
        s.Controls("Button_3f007c40").PerformClick()
        s.Controls("TextBox1").Value = "0.6|0.4"
        s.Controls("Button_3f007c40").PerformClick()
        Assert.Equal({"信息提示|分割比例的数量与广告主数量不相符! ", "信息提示|广告分拆成功! "}, Dialogs.Seen)
        Dim t As Table = Tb("_录入")
        Assert.Equal({"美的集团", "美的电器"}, t.Rows.Select(Function(x) x("广告主")))
        Assert.Equal({1.8, 1.2}, t.Rows.Select(Function(x) Math.Round(CDbl(x("宽")), 5)))
        Assert.Equal(1.2, CDbl(TestProject.Scalar("select 宽 from ys_广告数据 where 广告主='美的电器'")), 5)
    End Sub

    <Fact>
    Public Sub RefreshingPricesRepricesTheAdsOfTheCheckedPriceInTheDates()
        Seed()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 广告类型, 计价版位, 规格, 尺寸, 计价周期, 套色, 广告条数, 扣率, 价格系数, 刊例费用) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 2, 0.5, 1, 1)",
                        "广州", "羊城晚报", #3/2/2010#, "品牌", "普通", "半版", "2×3", "星期二", "彩色")
        GlobalProperties.RibbonTabs("Sjlr")("Lrsz")("Jgtx")("Jgtxgl").PerformClick()
        Dim p As WinForm.Form = F("价格体系管理")
        p.Controls("TreeView1").ClickNode(p.Controls("TreeView1").Nodes("广州").Nodes("羊城晚报").Nodes("2010版").Nodes("品牌"))
        Dialogs.Reset("OK")
        p.Controls("Button_69ee4f35").PerformClick()
        Assert.Equal("信息提示|请先勾选要刷新的广告价格! ", Dialogs.Seen.Single())
        Tb("价格体系管理_Table2").Rows(0).Checked = True
        p.Controls("Button_69ee4f35").PerformClick()
        Dim r As WinForm.Form = F("刷新价格")
        Assert.Equal("广州 - 羊城晚报", r.Controls("TextBox1").Value)
        r.Controls("DateTimePicker1").Value = #3/1/2010#
        Dialogs.Reset("OK")
        r.Controls("Button_ef34d37b").PerformClick()
        Assert.Equal({1000.0, 1000.0}, New SQLCommand With {.ConnectionName = "监测数据库", .CommandText = "select 刊例费用, 推算费用 from ys_广告数据"}.ExecuteReader().DataRows(0).Base.ItemArray.Select(Function(v) CDbl(v)))
    End Sub

    <Fact>
    Public Sub AdsAreReviewedPageByPageMarkedAndTheirRemarksShown()
        TestProject.Open()
        For i As Integer = 1 To 25
            TestProject.Sql("insert into ys_广告数据 (区域, 日期, 品牌, 备注) values (@p0, @p1, @p2, @p3)", "广州", #3/2/2010#, "品牌" & i, "备注" & i)
        Next
        LoginTests.LogIn()
        GlobalProperties.RibbonTabs("Edit")("Bjsh")("Bjsh").PerformClick()
        Dim w As WinForm.Form = F("编辑审核主窗口")
        w.Open()
        ' The load button first checks the condition through OleDb, which Mono lacks: the condition is given as it gives it.
        GlobalProperties.DataTables("编辑审核主窗口_Table1").LoadFilter = "区域='广州'"
        Dim size As Object = w.Controls("NumericComboBox1"), page As Object = w.Controls("NumericComboBox2")
        size.Select()
        size.Value = 5
        Dialogs.Reset("OK")
        page.Select()
        Assert.Equal("信息提示|为使数据显示更有意义, 请将数据表的每页加载记录设置在10个以上! ", Dialogs.Seen.Single())
        size.Value = 10
        page.Select()
        page.Value = 2
        size.Select()
        Dim t As Table = Tb("编辑审核主窗口_Table1")
        Assert.Equal("品牌11", t(0, "品牌"))
        w.Controls("Button_4c98b881").PerformClick()
        Assert.Equal(5, t.Count)
        Assert.Equal(3.0, page.Value)
        t.Rows(0).Checked = True
        Dialogs.Reset("OK")
        w.Controls("Button_4256e7be").PerformClick()
        w.Controls("Button_557c8d22").PerformClick()
        Assert.StartsWith("备注21" & vbCrLf, F("备注信息").Controls("TextBox1").Value)
        Assert.Contains("【admin】将 〖ID〗中的", F("备注信息").Controls("TextBox1").Value)
        w.Controls("Button_7fcd5573").PerformClick()
        Assert.Equal(1L, TestProject.Scalar("select ID from ys_广告数据 where 品牌='品牌21'"))
    End Sub

    <Fact>
    Public Sub APageWorkbookIsImportedAndItsPageDataRebuilt()
        Dim folder As String = TestProject.Open()
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4)", "广州", "羊城晚报", "2010版", #1/1/2010#, #12/31/2010#)
        TestProject.Sql("insert into 采集_报型 (区域, 媒体名称, 报型, 面积) values (@p0, @p1, @p2, 100)", "广州", "羊城晚报", "对开")
        Dim book As New XLS.Book()
        Dim sheet As XLS.Sheet = book.Sheets(0)
        sheet.Name = "叠版数据"
        Dim lines() As String = {"版面叠次,叠次名称,报型,版别,版面通称,版面名称,纸质,是否地区版", "A叠,要闻,对开,A1,,要闻版", "A叠,要闻,对开,A2,,要闻版", "A叠,要闻,对开,中缝,,中缝"}
        For r As Integer = 0 To 3
            Dim cells() As String = lines(r).Split(","c)
            For c As Integer = 0 To cells.Length - 1
                sheet(r, c).Value = cells(c)
            Next
        Next
        book.Save(IO.Path.Combine(folder, "叠版.xls"))
        LoginTests.LogIn()
        Dim main As WinForm.Form = F("主窗口")
        main.Controls("Button_5e627193").PerformClick()
        Dim i As WinForm.Form = F("导入叠版数据")
        i.Controls("DateTimePicker1").Value = #3/2/2010#
        Dialogs.Reset("OK")
        i.Controls("Button_95a308a6").PerformClick()
        Assert.Equal("信息提示|请设置完整的导入信息! ", Dialogs.Seen.Single())
        i.Controls("ComboBox1").Value = "羊城晚报"
        i.Controls("CheckedComboBox1").Value = i.Controls("CheckedComboBox1").ComboList
        Dialogs.Reset("=" & IO.Path.Combine(folder, "叠版.xls"))
        i.Controls("Button_95a308a6").PerformClick()
        Assert.Equal(300.0, TestProject.Scalar("select sum(面积) from ys_叠版数据 where 区域='广州' and 日期='2010-03-02'"))
        Assert.Equal("A1|A2|2", String.Join("|", New SQLCommand With {.ConnectionName = "监测数据库", .CommandText = "select 叠头版, 叠尾版, 版数 from ys_版面数据"}.ExecuteReader().DataRows(0).Base.ItemArray))
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 版面名称, 版别, 广告条数, 刊例费用) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 2, 100)", "广州", "羊城晚报", #3/2/2010#, "A叠", "要闻", "要闻版", "A2")
        main.Controls("DateTimePicker2").Value = #3/2/2010#
        main.Controls("ComboBox3").Value = "广州"
        main.Controls("ComboBox4").Value = "羊城晚报"
        main.Controls("Button13").PerformClick()
        Dim d As WinForm.Form = Active(F("叠版数据窗口"))
        Assert.Equal(3, Tb("叠版数据窗口_Table1").Count)
        d.Controls("Button1").Select()
        d.Controls("Button1").PerformClick()
        Assert.Equal(2, Tb("叠版数据窗口_Table1").Rows.Single(Function(x) x("版别") = "A2")("广告条数"))
    End Sub

    <Fact>
    Public Sub EntryNeedsTheMediumSet()
        Seed()
        Dialogs.Reset("OK")
        F("主窗口").Controls("Button_c1555b9f").PerformClick()
        Assert.Equal("警告|设置不完整,系统无法进入数据录入维护状态! ", Dialogs.Seen.Single())
        Assert.Equal(0, Tb("_录入").Count)
    End Sub

End Class
