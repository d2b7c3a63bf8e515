' Part 026: the forms that enter and edit ad records and page layouts, driven as their user does.
Imports System.Windows.Forms

''' <summary>
''' Each test seeds the database, through Seed or TestProject.Open with its own inserts, then works
''' the forms through their controls. It checks the resulting table rows, database rows, log counts
''' or dialog texts.
''' </summary>
Public Class EntryFormsTests

    ''' <summary>
    ''' F looks a form up by name. C composes it with the form's Controls lookup and returns Object,
    ''' so the tests call .Value or .PerformClick through late binding without casts.
    ''' </summary>
    Private Shared Function F(name As String) As WinForm.Form
        Return GlobalProperties.Forms(name)
    End Function

    Private Shared Function C(form As String, name As String) As Object
        Return F(form).Controls(name)
    End Function

    ''' <summary>
    ''' Indexes the ribbon one segment at a time: "Sjlr/Khzl/Khzl" takes RibbonTabs("Sjlr"), then
    ''' that item's "Khzl", then its "Khzl", and clicks the last. With late binding, a wrong segment
    ''' fails only at run time.
    ''' </summary>
    Private Shared Sub Rb(path As String)
        Dim i As Object = GlobalProperties.RibbonTabs
        For Each n In path.Split("/"c)
            i = i(n)
        Next
        i.PerformClick()
    End Sub

    Private Shared Function Tb(name As String) As Table
        Return GlobalProperties.Tables(name)
    End Function

    ' A row into a table of the database; Gz: a row of 广州 羊城晚报.
    Private Shared Sub Ins(table As String, cols As String, ParamArray v() As Object)
        ' The placeholders come from each value's position, so three values give "values
        ' (@p0,@p1,@p2)" and v is passed on to bind them. The column list must name as many
        ' columns as there are values.
        TestProject.Sql("insert into " & table & " (" & cols & ") values (" & String.Join(",", v.Select(Function(x, i) "@p" & i)) & ")", v)
    End Sub

    Private Shared Function Row1(query As String) As String
        ' Joins the first row's fields with "|", so "select 品牌, 推算费用 …" compares as "美的|500". A
        ' query that returns no row throws at DataRows(0).
        Return String.Join("|", New SQLCommand With {.ConnectionName = "监测数据库", .CommandText = query}.ExecuteReader().DataRows(0).Base.ItemArray)
    End Function

    Private Shared Sub Gz(table As String, cols As String, ParamArray v() As Object)
        ' Puts 区域 and 媒体名称 first, so Gz("采集_媒体列表", "媒体代码", "YC") inserts the three values 广州,
        ' 羊城晚报, YC.
        Ins(table, "区域,媒体名称," & cols, New Object() {"广州", "羊城晚报"}.Concat(v).ToArray())
    End Sub

    ' A medium's lists and prices, a brand; logged in, the main window on 2010-3-2.
    Private Shared Sub Seed()
        ' The rows go in before LogIn, and the date and region are set on the main window only
        ' after it, once the window exists.
        TestProject.Open()
        Gz("采集_价格体系", "价格体系,起,止", "2010版", #1/1/2010#, #12/31/2010#)
        Gz("采集_媒体列表", "媒体代码", "YC")
        Gz("采集_叠类", "版面叠次,叠次名称,报型", "A叠", "要闻", "对开")
        Gz("采集_叠类", "版面叠次,叠次名称,报型", "B叠", "经济", "对开")
        Gz("采集_广告类型", "广告类型", "品牌")
        Gz("采集_计价版位", "价格体系,广告类型,计价版位", "2010版", "品牌", "普通")
        Ins("采集_广告颜色", "广告颜色", "彩色")
        Gz("采集_规格列表", "规格,高,宽,尺寸,面积", "半版", 2, 3, "2×3", 6)
        ' The one price: 1000 for the 半版 size (2×3, area 6) under 2010版, 品牌, 普通 on 星期二. The first
        ' test reads these values back in the entry row.
        Gz("采集_刊例价格", "价格体系,广告类型,计价版位,规格,尺寸,适应周期,彩色", "2010版", "品牌", "普通", "半版", "2×3", "星期二", 1000)
        ' The first test expects 刊例费用 1000 and 推算费用 500. That is this row's 0.5 rate applied to
        ' the 1000 price.
        Gz("采集_行业设置", "价格体系,一级行业,二级行业,扣率,图片", "2010版", "家电", "空调", 0.5, True)
        ' The code 7 appears in the expected picture name YC_7_20100302_1, between the medium code
        ' YC and the date 2010-03-02.
        Ins("采集_行业列表", "一级行业,二级行业,代码", "家电", "空调", 7)
        Ins("ys_客户资料", "客户类型,品牌,一级行业,二级行业,广告主", "非代理", "美的", "家电", "空调", "美的集团")
        Ins("ys_商品名称", "品牌,一级行业,商品名称", "美的", "家电", "变频空调")
        ' A second product for the brand leaves the goods list with two rows, so
        ' PickListKeysAndDoubleClick must choose 冰箱 instead of taking a single row.
        Ins("ys_商品名称", "品牌,一级行业,商品名称", "美的", "家电", "冰箱")
        LoginTests.LogIn()
        ' 2010-03-02 is a Tuesday, the 星期二 that the price row's 适应周期 names.
        C("主窗口", "DateTimePicker1").Value = #3/2/2010#
        C("主窗口", "ComboBox1").Value = "广州"
    End Sub

    ''' <summary>
    ''' The medium is chosen before either button is clicked. The first test shows that clicking
    ''' Button_c1555b9f without it brings up a 设置不完整 message.
    ''' </summary>
    Private Shared Function OpenEntry() As WinForm.Form
        C("主窗口", "ComboBox2").Value = "羊城晚报"
        C("主窗口", "Button_c1555b9f").PerformClick()
        C("主窗口", "Button1").PerformClick()
        Return Active(F("录入窗口"))
    End Function

    ' A form brought to the front (shown anew: with no window manager nothing else gives it the focus).
    Private Shared Function Active(form As WinForm.Form) As WinForm.Form
        ' Hiding and showing again, then DoEvents, lets the activation take effect before the
        ' caller selects a control.
        form.BaseForm.Hide()
        form.BaseForm.Show()
        form.BaseForm.Activate()
        Application.DoEvents()
        Return form
    End Function

    ' Enters a field, types, presses a key (Enter takes the one row left in the pick list).
    Private Shared Sub Pick(form As WinForm.Form, box As String, Optional typed As String = "", Optional key As Keys = Keys.Enter)
        ' Selecting first lets the field's own entry handling run before any typing. An empty
        ' typed keeps the value, and Keys.None presses nothing, which only focuses the control.
        form.Controls(box).Select()
        If typed <> "" Then form.Controls(box).Value = typed
        If key <> Keys.None Then form.Controls(box).PressKey(key)
    End Sub

    Private Shared Sub EnterAd(e As WinForm.Form)
        ' Typing "A" narrows the 叠 list to A叠, since Seed also has B叠. The later boxes each then
        ' offer a single row for Enter to take.
        Pick(e, "TextBox1", "A")
        For Each box In {"TextBox7", "TextBox8", "TextBox10", "TextBox11"}
            Pick(e, box)
        Next
        Pick(e, "TextBox16", "美的")
    End Sub

    <Fact>
    Public Sub AnAdIsPickedPricedSavedAndLogged()
        Seed()
        ' The queued "OK" answers the message box that the next click brings up. Seen.Single
        ' asserts it was the only dialog.
        Dialogs.Reset("OK")
        C("主窗口", "Button_c1555b9f").PerformClick()
        Assert.Contains("设置不完整", Dialogs.Seen.Single())
        Dim e As WinForm.Form = OpenEntry()
        Dim r As Row = Tb("_录入").Current
        EnterAd(e)
        ' r was taken before EnterAd, and the columns are read from it in the listed order.
        Assert.Equal("星期二|A叠|要闻|普通|2×3|6|家电|美的集团|1000|500|YC_7_20100302_1", String.Join("|", "计价周期,版面叠次,叠次名称,计价版位,尺寸,面积,一级行业,广告主,刊例费用,推算费用,原稿图片".Split(","c).Select(Function(c) r(c))))
        e.Controls("Button_2ca661f9").PerformClick()
        Assert.Equal("美的|500", Row1("select 品牌, 推算费用 from ys_广告数据 where 日期='2010-03-02'"))
        Assert.Equal(2L, LoginTests.LogCount("新增了一条广告监测数据"))
    End Sub

    <Fact>
    Public Sub PickListKeysAndDoubleClick()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        Dim k As WinForm.Form = F("候选值")
        Dim t As Table = Tb("候选值_Table1")
        Dim focused As New List(Of Boolean)
        ' The pick lists are modal: the keys are pressed while they show.
        Dialogs.Act(Sub()
                        t.PressKey(Keys.Up)
                        focused.Add(k.BaseForm.ActiveControl Is k.Controls("TextBox1").BaseControl)
                        k.Controls("TextBox1").PressKey(Keys.Down)
                        ' Position 1 is the second row, B叠. After Space checks it and Enter
                        ' accepts it, 叠次名称 becomes 经济.
                        t.Position = 1
                        t.PressKey(Keys.Down)
                        focused.Add(k.BaseForm.ActiveControl Is k.Controls("Button1").BaseControl)
                        t.PressKey(Keys.Space)
                        focused.Add(t.Current.Checked)
                        t.PressKey(Keys.Enter)
                    End Sub)
        Pick(e, "TextBox1", , Keys.Control Or Keys.Tab)
        Assert.Equal({True, True, True}, focused)
        Assert.False(k.Opened)
        Assert.Equal("经济", Tb("_录入").Current("叠次名称"))
        ' Active brings the entry form back to the front after the modal list closes, before the
        ' next field is picked.
        Pick(Active(e), "TextBox16", "美的")
        Dim t2 As Table = Tb("候选值2_Table1")
        Dialogs.Act(Sub()
                        t2.Position = t2.FindRow("商品名称='冰箱'")
                        t2.PressKey(Keys.Enter)
                    End Sub)
        Pick(e, "TextBox22", , Keys.Control Or Keys.Tab)
        Assert.Equal("冰箱", Tb("_录入").Current("商品名称"))
        ' Two steps are queued, one for each modal form in turn: the goods list, then the 单值 form
        ' that takes the new name 双门冰箱. The count of 1 shows the name was saved once.
        Dialogs.Act(Sub()
                        t2.DoubleClickCell(t2.FindRow("商品名称='冰箱'"), "商品名称")
                        F("候选值2").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("单值", "TextBox1").Value = "双门冰箱"
                        C("单值", "Button_d15d6192").PerformClick()
                    End Sub)
        Pick(e, "TextBox22", , Keys.Control Or Keys.Tab)
        Assert.Equal(1L, TestProject.Scalar("select count(*) from ys_商品名称 where 商品名称='双门冰箱'"))
    End Sub

    ''' <summary>The sizes' list is searched by height: a height typed with its unit is left out of the search.</summary>
    <Fact>
    Public Sub AHeightTypedWithItsUnitLeavesTheSizesListed()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        ' Keys.None keeps the list open so that its rows can be read while the typed value stays
        ' in the box.
        Pick(e, "TextBox11", ",,2厘米", Keys.None)
        Assert.Equal({"半版"}, Tb("录入窗口_Table1").Rows.Select(Function(r) r("规格")))
    End Sub

    <Fact>
    Public Sub ABrandWithAdsIsKeptUnlessConfirmed()
        Seed()
        ' An existing ad under 美的 makes the brand's removal ask first.
        Ins("ys_广告数据", "品牌,广告主,一级行业,二级行业,三级行业", "美的", "美的集团", "家电", "空调", "")
        Dim t As Table = Tb("候选值_Table1")
        ' The answers run in order: the step works the 候选值 form, "OK" answers the first message
        ' and "Cancel" the confirmation. Project forms are not recorded in Seen, so Seen(1) is the
        ' cancelled confirmation. A count of 1 means the brand stayed.
        Dialogs.Reset("!", "OK", "Cancel")
        ' Reset has already queued the "!" answer, so the step is enqueued directly, not through
        ' Act.
        Dialogs.Steps.Enqueue(Sub()
                                  C("候选值", "TextBox1").Value = "美的"
                                  t.PressKey(Keys.Space)
                                  C("候选值", "Button_b42f3b9e").PerformClick()
                                  F("候选值").Close()
                              End Sub)
        Rb("Sjlr/Khzl/Khzl")
        Assert.Contains("【美的】在数据库中存在对应的广告记录", Dialogs.Seen(1))
        Assert.Equal(1, t.Count)
    End Sub

    <Fact>
    Public Sub CheckedBrandsMoveIndustryWithTheirAds()
        Seed()
        ' The 冰箱 entry gives the checked brand a target industry to move to.
        Ins("采集_行业列表", "一级行业,二级行业", "家电", "空调")
        Ins("采集_行业列表", "一级行业,二级行业", "家电", "冰箱")
        Ins("ys_广告数据", "日期,品牌,广告主,一级行业,二级行业", #3/2/2010#, "美的", "美的集团", "家电", "空调")
        Rb("Sjlr/Ppgl/Hygl")
        C("品牌管理", "TreeView1").ClickNode("家电\空调")
        Tb("品牌管理_Table1").Rows(0).Checked = True
        Dialogs.Reset("OK", "OK")
        C("品牌管理", "Button_942a926d").PerformClick()
        Dim t As Table = Tb("批量调整_Table1")
        t.Position = t.FindRow("二级行业='冰箱'")
        C("批量调整", "CheckBox1").Checked = True
        C("批量调整", "Button_b8a775d9").PerformClick()
        ' Both tables hold one row each, so the cross join returns one line, showing the client
        ' and its ad both moved to 冰箱.
        Assert.Equal("冰箱|冰箱", Row1("select A.二级行业, B.二级行业 from ys_客户资料 A, ys_广告数据 B"))
    End Sub

    <Fact>
    Public Sub TheBoxesFollowTheAdMovedTo()
        Seed()
        ' Two ads on the same day, 彩色 with 3 and 黑白 with 2. After the button the box shows 黑白, and
        ' setting 5 changes only that row, giving 3 and 5.
        Gz("ys_广告数据", "日期,套色,广告条数", #3/2/2010#, "彩色", 3)
        Gz("ys_广告数据", "日期,套色,广告条数", #3/2/2010#, "黑白", 2)
        Dim e As WinForm.Form = OpenEntry()
        e.Controls("Button_87dc754b").PerformClick()
        Assert.Equal("黑白", e.Controls("TextBox10").Text)
        e.Controls("NumericComboBox5").Value = 5
        Assert.Equal({3, 5}, Tb("_录入").Rows.Select(Function(r) CInt(r("广告条数"))))
    End Sub

    ''' <summary>In the ads' grid a focused cell gets its list (PrepareEdit), Ctrl+digit types a numeral (KeyDownEdit).</summary>
    <Fact>
    Public Sub TheAdGridPreparesTheFocusedCellAndTypesNumerals()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        Pick(e, "TextBox7")
        Dim t As Table = Tb("_录入")
        t.Select(t.Position, "计价版位")
        ' 普通 is the only 计价版位 that Seed gives for 2010版 and 品牌.
        Assert.Equal("普通", t.Cols("计价版位").ComboList)
        t.Select(t.Position, "版面名称")
        Dim k As KeyEditEventArgs = t.PressEditKey(Keys.Control Or Keys.D2)
        ' Ctrl+2 puts the numeral Ⅱ in and cancels the key itself, so no "2" is typed.
        Assert.Equal("Ⅱ", k.SelectedText)
        Assert.True(k.Cancel)
    End Sub

    <Fact>
    Public Sub SpaceAdjustTakesTheSizesArea()
        Seed()
        F("分组统计").Open()
        C("分组统计", "TextBox2").Value = "广州;羊城晚报"
        C("分组统计", "Button3").PerformClick()
        Dim t As Table = Tb("占版调整_Table1")
        Assert.Equal("", t(0, "规格"))
        Assert.True(t.Edit(0, "规格", "半版"))
        ' The area 6.0 is the 半版 size's 2 × 3 from Seed.
        Assert.Equal(6.0, t(0, "面积"))
    End Sub

    <Fact>
    Public Sub AnAdOfTwoAdvertisersIsSplit()
        Seed()
        Dim e As WinForm.Form = OpenEntry()
        EnterAd(e)
        Pick(e, "CheckedComboBox1", "美的集团,美的电器", Keys.None)
        ' The answer is queued before focusing the save button, since leaving the advertiser box
        ' may show a message.
        Dialogs.Reset("OK")
        Pick(e, "Button_2ca661f9", , Keys.None)
        e.Controls("Button_2ca661f9").PerformClick()
        Dim s As WinForm.Form = F("广告拆分")
        ' One ratio for two advertisers is refused. "0.6|0.4" splits the ad, giving 美的电器 0.4 of
        ' the width 3, which is 1.2, compared to five decimals.
        s.Controls("TextBox1").Value = "0.6"
        Dialogs.Reset("OK", "OK")
        s.Controls("Button_3f007c40").PerformClick()
        s.Controls("TextBox1").Value = "0.6|0.4"
        s.Controls("Button_3f007c40").PerformClick()
        Assert.Equal({"信息提示|分割比例的数量与广告主数量不相符! ", "信息提示|广告分拆成功! "}, Dialogs.Seen)
        Assert.Equal(1.2, CDbl(TestProject.Scalar("select 宽 from ys_广告数据 where 广告主='美的电器'")), 5)
    End Sub

    <Fact>
    Public Sub PricesAreRefreshedForTheCheckedPrice()
        Seed()
        Gz("ys_广告数据", "日期,广告类型,计价版位,规格,尺寸,计价周期,套色,广告条数,扣率,价格系数", #3/2/2010#, "品牌", "普通", "半版", "2×3", "星期二", "彩色", 2, 0.5, 1)
        Rb("Sjlr/Lrsz/Jgtx/Jgtxgl")
        C("价格体系管理", "TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        Tb("价格体系管理_Table2").Rows(0).Checked = True
        C("价格体系管理", "Button_69ee4f35").PerformClick()
        Dim r As WinForm.Form = F("刷新价格")
        ' The refresh starts on 3/1/2010, so the ad dated 3/2/2010 falls within it.
        r.Controls("DateTimePicker1").Value = #3/1/2010#
        Dialogs.Reset("OK")
        r.Controls("Button_ef34d37b").PerformClick()
        Assert.Equal("1000|1000", Row1("select 刊例费用, 推算费用 from ys_广告数据"))
    End Sub

    <Fact>
    Public Sub AdsAreReviewedByPageMarkedAndRemarked()
        TestProject.Open()
        ' 25 matching ads give pages of 10, 10 and 5. The last page's 5 rows show that the 深圳 ad
        ' stays out.
        For i As Integer = 1 To 25
            Ins("ys_广告数据", "区域,日期,品牌,备注", "广州", #3/2/2010#, "品牌" & i, "备注" & i)
        Next
        ' An ad after the user's date range, that an Or in the condition does not bring in.
        Ins("ys_广告数据", "区域,日期,品牌,备注", "深圳", #3/2/2012#, "品牌26", "备注26")
        LoginTests.LogIn()
        Rb("Edit/Bjsh/Bjsh")
        Dim w As WinForm.Form = F("编辑审核主窗口")
        w.Controls("TextBox1").Value = "区域='深圳' or 区域='广州'"
        w.Controls("Button_91c7540b").PerformClick()
        ' A page size of 5 is refused with the message asking for more than 10. Then 10 per page
        ' on page 2 begins with 品牌11.
        Pick(w, "NumericComboBox1", "5", Keys.None)
        Dialogs.Reset("OK")
        Pick(w, "NumericComboBox2", , Keys.None)
        Assert.Contains("每页加载记录设置在10个以上", Dialogs.Seen.Single())
        Pick(w, "NumericComboBox1", "10", Keys.None)
        Pick(w, "NumericComboBox2", "2", Keys.None)
        Pick(w, "NumericComboBox1", , Keys.None)
        Dim t As Table = Tb("编辑审核主窗口_Table1")
        Assert.Equal("品牌11", t(0, "品牌"))
        w.Controls("Button_4c98b881").PerformClick()
        Assert.Equal(5, t.Count)
        Dialogs.Reset("OK")
        ' On the last page the button only reports it, and the 5 rows stay.
        w.Controls("Button_4c98b881").PerformClick()
        Assert.Equal("信息提示|已经到了最后一页! ", Dialogs.Seen.Single())
        Assert.Equal(5, t.Count)
        t.Rows(0).Checked = True
        Dialogs.Reset("OK")
        w.Controls("Button_4256e7be").PerformClick()
        w.Controls("Button_557c8d22").PerformClick()
        Assert.Contains("【管理员】将 〖ID〗中的", C("备注信息", "TextBox1").Value)
        w.Controls("Button_7fcd5573").PerformClick()
        Assert.Equal(1L, TestProject.Scalar("select ID from ys_广告数据 where 品牌='品牌21'"))
    End Sub

    <Fact>
    Public Sub PagesAreImportedAndRebuilt()
        ' The workbook is written into the folder that TestProject.Open returns.
        Dim xls As String = IO.Path.Combine(TestProject.Open(), "叠版.xls")
        Gz("采集_价格体系", "价格体系,起,止", "2010版", #1/1/2010#, #12/31/2010#)
        Gz("采集_报型", "报型,面积", "对开", 100)
        Dim book As New XLS.Book()
        book.Sheets(0).Name = "叠版数据"
        ' A header line and three pages. The loop runs 0 To 3 to write all four lines into the
        ' 叠版数据 sheet.
        Dim lines() As String = {"版面叠次,叠次名称,报型,版别,版面通称,版面名称,纸质,是否地区版", "A叠,要闻,对开,A1,,要闻版", "A叠,要闻,对开,A2,,要闻版", "A叠,要闻,对开,中缝,,中缝"}
        For r As Integer = 0 To 3
            Dim cells() As String = lines(r).Split(","c)
            For c As Integer = 0 To cells.Length - 1
                book.Sheets(0)(r, c).Value = cells(c)
            Next
        Next
        book.Save(xls)
        LoginTests.LogIn()
        Dim main As WinForm.Form = F("主窗口")
        main.Controls("Button_5e627193").PerformClick()
        Dim i As WinForm.Form = F("导入叠版数据")
        i.Controls("DateTimePicker1").Value = #3/2/2010#
        Dialogs.Reset("OK")
        i.Controls("Button_95a308a6").PerformClick()
        Assert.Contains("请设置完整的导入信息", Dialogs.Seen.Single())
        i.Controls("ComboBox1").Value = "羊城晚报"
        i.Controls("CheckedComboBox1").Value = i.Controls("CheckedComboBox1").ComboList
        ' The "=" answer types the workbook path into the file dialog and presses its OK button.
        Dialogs.Reset("=" & xls)
        i.Controls("Button_95a308a6").PerformClick()
        ' Each of the three imported rows takes the 对开 area of 100, summing to 300, while the page
        ' record holds A1, A2 and a count of 2.
        Assert.Equal("300|A1|A2|2", Row1("select (select sum(面积) from ys_叠版数据 where 日期='2010-03-02'), 叠头版, 叠尾版, 版数 from ys_版面数据"))
        Gz("ys_广告数据", "日期,版面叠次,叠次名称,版面名称,版别,广告条数,刊例费用", #3/2/2010#, "A叠", "要闻", "要闻版", "A2", 2, 100)
        main.Controls("DateTimePicker2").Value = #3/2/2010#
        main.Controls("ComboBox3").Value = "广州"
        main.Controls("ComboBox4").Value = "羊城晚报"
        main.Controls("Button13").PerformClick()
        Dim d As WinForm.Form = Active(F("叠版数据窗口"))
        Pick(d, "Button1", , Keys.None)
        d.Controls("Button1").PerformClick()
        ' The A2 row shows the 2 ads inserted for 要闻版 A2 above.
        Assert.Equal(2, Tb("叠版数据窗口_Table1").Rows.Single(Function(x) x("版别") = "A2")("广告条数"))
    End Sub

End Class
