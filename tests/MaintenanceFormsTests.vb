' Part 026: the maintenance forms (price systems, rate cards, paper types, brands, customers,
' departments, picture settings), opened from where the program opens them.
Public Class MaintenanceFormsTests

    ''' <summary>
    ''' Returns the control as Object, so members such as PerformClick, ClickNode and Value are
    ''' resolved when the test runs.
    ''' </summary>
    Private Shared Function C(ByVal form As String, ByVal name As String) As Object
        Return GlobalProperties.Forms(form).Controls(name)
    End Function

    Private Shared Sub Click(ByVal form As String, ByVal name As String)
        C(form, name).PerformClick()
    End Sub

    Private Shared Function Tb(ByVal name As String) As Table
        Return GlobalProperties.Tables(name)
    End Function

    ''' <summary>
    ''' The path is "tab/group/item", with further levels allowed. The first segment indexes
    ''' RibbonTabs, each following segment indexes the item found so far, and the last item is
    ''' clicked.
    ''' </summary>
    Private Shared Sub Press(ByVal path As String)
        Dim i As RibbonMenu.RibbonItem = GlobalProperties.RibbonTabs(path.Split("/"c)(0))
        For Each name In path.Split("/"c).Skip(1)
            i = i(name)
        Next
        i.PerformClick()
    End Sub

    ''' <summary>
    ''' Queues the answers to the prompts that opening the project shows, in the order they appear,
    ''' and then opens the folder again so its load-time code runs over the seeded data.
    ''' </summary>
    Private Shared Sub Reopen(ByVal folder As String)
        Dialogs.Reset("Yes", "=" & TestProject.ConnectionString)
        Assert.True(Host.OpenProject(folder))
    End Sub

    ''' <summary>羊城晚报 of 广州, its price system 2010版 and ad type 品牌, a rate of 半版.</summary>
    Private Shared Sub SeedMedium()
        ' Seeds one medium with a price system, an ad type and one rate of area 2×3. Its four
        ' colour prices are 500, 700, 1000 and 1200, and the rate-card test scales these.
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称, 媒体代码, 报型) values ('广州', '羊城晚报', 'YC', '四开')")
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values ('广州', '羊城晚报', '2010版', @p0, @p1)", #1/1/2010#, #12/31/2010#)
        TestProject.Sql("insert into 采集_广告类型 (区域, 媒体名称, 广告类型) values ('广州', '羊城晚报', '品牌')")
        TestProject.Sql("insert into 采集_刊例价格 (区域, 媒体名称, 价格体系, 广告类型, 计价版位, 规格, 尺寸, 适应周期, 黑白, 套红, 彩色, 豪华) " &
                        "values ('广州', '羊城晚报', '2010版', '品牌', '普通', '半版', '2×3', '星期二', 500, 700, 1000, 1200)")
    End Sub

    ''' <summary>Brands 甲 and 乙 of 房地产/住宅/楼盘 listed in 2010, and an ad of 甲.</summary>
    Private Shared Sub SeedBrands()
        ' Both brands fall inside one year's range, and only one of them has an ad, so a merge can
        ' be seen in the ad data.
        TestProject.Sql("insert into 采集_行业列表 (一级行业, 二级行业, 三级行业) values ('房地产', '住宅', '楼盘')")
        TestProject.Sql("insert into ys_客户资料 (客户类型, 品牌, 一级行业, 二级行业, 三级行业, 广告主, Date) values " &
                        "('非代理', '甲品牌', '房地产', '住宅', '楼盘', '甲公司', @p0), ('非代理', '乙品牌', '房地产', '住宅', '楼盘', '乙公司', @p1)", #3/1/2010#, #5/1/2010#)
        TestProject.Sql("insert into ys_广告数据 (日期, 品牌, 一级行业, 二级行业, 三级行业, 广告主) values (@p0, '甲品牌', '房地产', '住宅', '楼盘', '甲公司')", #3/2/2010#)
    End Sub

    <Fact>
    Public Sub PriceRowsOfAnAdTypeAreAddedClonedEditedAndDeleted()
        TestProject.Open()
        SeedMedium()
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Jgtx/Jgtxgl")
        ' Clicking the node at the path region\medium\price system\ad type loads that system's
        ' positions into Table1 and its prices into Table2.
        C("价格体系管理", "TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        ' The two OK answers are for the boxes the buttons below show. Seen(0) is checked after
        ' the refresh click.
        Dialogs.Reset("OK", "OK")
        Click("价格体系管理", "Button_69ee4f35")
        Dim prices As Table = Tb("价格体系管理_Table2")
        Click("价格体系管理", "Button_acf9f63d")
        Dim r As Row = prices.Current
        ' The current price row carries every key of the seeded rate: region, medium, system, ad
        ' type, position, size and period.
        Assert.Equal({"广州", "羊城晚报", "2010版", "品牌", "普通", "半版", "星期二"}, {r("区域"), r("媒体名称"), r("价格体系"), r("广告类型"), r("计价版位"), r("规格"), r("适应周期")})
        Assert.True(prices.Edit(r.Index, "彩色", "1500"))
        prices.Rows(0).Checked = True
        Click("价格体系管理", "Button_40c9095b")
        Assert.Equal("信息提示|请先勾选要刷新的广告价格! ", Dialogs.Seen(0))
        ' Summing 彩色 over the system and ad type shows what the saved rows hold after the edits,
        ' which is 1500 in total.
        Assert.Equal(1500.0, TestProject.Scalar("select sum(彩色) from 采集_刊例价格 where 价格体系='2010版' and 广告类型='品牌'"))
        Click("价格体系管理", "Button_48d428c0")
        Dim positions As Table = Tb("价格体系管理_Table1")
        ' The new position row, renamed to 头版, is saved under the ad type of the clicked node.
        Assert.True(positions.Edit(positions.Current.Index, "计价版位", "头版"))
        Assert.Equal("品牌", TestProject.Scalar("select 广告类型 from 采集_计价版位 where 计价版位='头版' and 价格体系='2010版'"))
    End Sub

    <Fact>
    Public Sub TheRateCardOfAnAdIsAddedAndPricedAndAMediumGetsAPaperType()
        TestProject.Open()
        SeedMedium()
        TestProject.Sql("insert into 采集_规格列表 (区域, 媒体名称, 规格, 尺寸, 面积) values ('广州', '羊城晚报', '半版', '2×3', 6)")
        LoginTests.LogIn()
        ' Answers are queued in the order the boxes appear during the clicks below.
        Dialogs.Reset("OK", "Yes", "OK")
        Click("主窗口", "Button8")
        C("主窗口", "DateTimePicker1").Value = #3/2/2010#
        C("主窗口", "ComboBox1").Value = "广州"
        C("主窗口", "ComboBox2").Value = "羊城晚报"
        Click("主窗口", "Button_c1555b9f")
        Dim ad As Row = Tb("_录入").Current
        ' A 4×6 ad is a whole page of area 24, which is four times the 2×3 rate's area of 6.
        ad("高") = 4.0 : ad("宽") = 6.0 : ad("广告类型") = "品牌" : ad("计价版位") = "普通" : ad("规格") = "整版" : ad("套色") = "彩色" : ad("计价周期") = "星期二"
        Click("主窗口", "Button8")
        Click("刊例价格", "Button_5e3fa6a4")
        ' The colour price is the seeded 1000 scaled by the area ratio 24/6, giving 4000.
        Assert.Equal(4000.0, C("刊例价格", "NumericComboBox3").Value)
        C("刊例价格", "NumericComboBox4").Value = 5000
        Click("刊例价格", "Button_4ac68629")
        Assert.Equal("信息提示|请先进入数据录入状态! ", Dialogs.Seen(0))
        ' The new rate scales black and white (500 to 2000), spot colour (700 to 2800) and full
        ' colour (1000 to 4000). 豪华 holds the 5000 typed in by hand, and 尺寸 is built from the
        ' height and width.
        Assert.Equal("2000.0,2800.0,4000.0,5000.0", TestProject.Scalar("select 黑白 || ',' || 套红 || ',' || 彩色 || ',' || 豪华 from 采集_刊例价格 where 规格='整版' and 尺寸='4×6'"))
        ' The list, the medium's editor, its paper types and a paper type's editor, each modal in the one before.
        Dialogs.Reset()
        Dialogs.Act(Sub()
                        Click("候选值", "Button3")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        Click("媒体名称", "Button_ac57bf7a")
                        C("媒体名称", "ComboBox2").Value = "对开"
                        Click("媒体名称", "Button_e9f75a1d")
                    End Sub)
        Dialogs.Act(Sub()
                        Click("候选值2", "Button_55d6761a")
                        GlobalProperties.Forms("候选值2").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("媒体报型", "ComboBox1").Value = "对开"
                        C("媒体报型", "NumericComboBox1").Value = 52
                        C("媒体报型", "NumericComboBox2").Value = 36
                        Click("媒体报型", "Button_ab0308a8")
                    End Sub)
        Press("Sjlr/Mtzl/Mtmc")
        Assert.Equal("52×36", TestProject.Scalar("select 尺寸 from 采集_报型 where 区域='广州' and 媒体名称='羊城晚报' and 报型='对开'"))
        ' The whole-page area of the paper type is its height times its width: 52 × 36 = 1872.
        Assert.Equal(1872.0, TestProject.Scalar("select 整版面积 from 采集_媒体列表 where 报型='对开'"))
    End Sub

    <Fact>
    Public Sub APriceSystemClickedAgainLoadsItsRowsWithoutAddingThem()
        TestProject.Open()
        SeedMedium()
        TestProject.Sql("insert into 采集_计价版位 (区域, 媒体名称, 价格体系, 广告类型, 计价版位) values ('广州', '羊城晚报', '2010版', '品牌', '普通')")
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Jgtx/Jgtxgl")
        C("价格体系管理", "TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        ' A second click on the same node reloads the rows rather than adding copies, so each
        ' table and each database table still holds one row.
        C("价格体系管理", "TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        Assert.Equal({1, 1}, {Tb("价格体系管理_Table1").Count, Tb("价格体系管理_Table2").Count})
        Assert.Equal("1,1", TestProject.Scalar("select (select count(*) from 采集_计价版位) || ',' || (select count(*) from 采集_刊例价格)"))
    End Sub

    ''' <summary>The list shows its columns in the order given, _Identify hidden; the clone is current and marked in the first.</summary>
    <Fact>
    Public Sub ACloneOfAMediumIsTheCurrentRowMarkedInItsFirstColumn()
        TestProject.Open()
        SeedMedium()
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称, 媒体代码) values ('广州', '广州日报', 'GR')")
        LoginTests.LogIn()
        Dim media As Table = Tb("候选值_Table1")
        Dim shown, clone, code As String
        Dialogs.Act(Sub()
                        ' BaseControl is the underlying DataGridView. Its visible columns, ordered
                        ' by Index, give the order in which the list shows them.
                        Dim grid As System.Windows.Forms.DataGridView = C("候选值", "Table1").BaseControl
                        shown = String.Join(",", grid.Columns.Cast(Of System.Windows.Forms.DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.Index).Select(Function(c) c.DataPropertyName))
                        media.Position = media.FindRow("媒体名称='羊城晚报'")
                        Click("候选值", "Button_580be6d3")
                        ' The clone becomes the current row, with "(克隆)" appended to its first
                        ' column, 区域.
                        clone = media.Current("区域") & "|" & media.Current("媒体名称")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        ' After the list closes, the medium's editor opens on the medium and shows
                        ' its code.
                        code = C("媒体名称", "TextBox2").Value
                        GlobalProperties.Forms("媒体名称").Close()
                    End Sub)
        Press("Sjlr/Mtzl/Mtmc")
        Assert.Equal("区域,媒体名称,媒体代码,异型加收,整版面积,报型", shown)
        Assert.Equal("广州(克隆)|羊城晚报", clone)
        Assert.Equal("YC", code)
    End Sub

    <Fact>
    Public Sub AMediumOpensAgainAfterItsPaperTypesWereListed()
        TestProject.Open()
        SeedMedium()
        LoginTests.LogIn()
        Dim code As String = ""
        Dialogs.Act(Sub()
                        ' The paper-type button is clicked twice, and the editor must still open
                        ' with the medium's code afterwards.
                        Click("候选值", "Button3")
                        Click("候选值", "Button3")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        Click("媒体名称", "Button_ac57bf7a")
                        GlobalProperties.Forms("媒体名称").Close()
                    End Sub)
        Dialogs.Act(Sub() GlobalProperties.Forms("候选值2").Close())
        Dialogs.Act(Sub()
                        code = C("媒体名称", "TextBox2").Value
                        GlobalProperties.Forms("媒体名称").Close()
                    End Sub)
        Press("Sjlr/Mtzl/Mtmc")
        Assert.Equal("YC", code)
    End Sub

    ''' <summary>A stack added from the search text, which hides the new row, is the row the editor opens on.</summary>
    <Fact>
    Public Sub AStackAddedFromTheSearchTextIsTheRowEdited()
        TestProject.Open()
        SeedMedium()
        TestProject.Sql("insert into 采集_叠类 (区域, 媒体名称, 版面叠次, 叠次名称) values ('广州', '羊城晚报', 'A叠', '要闻')")
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Dcsz")
        C("选择维护窗口", "TreeView1").ClickNode("广州\羊城晚报")
        ' The search text "stack,name" supplies the new stack's two values. The filter it applies
        ' hides the new row, yet the editor must open on that row.
        C("选择维护窗口", "TextBox1").Value = "B叠,经济"
        Dim edited As Object() = Nothing
        Dialogs.Act(Sub()
                        edited = {C("版面叠次", "TextBox1").Value, C("版面叠次", "ComboBox1").Value}
                        GlobalProperties.Forms("版面叠次").Close()
                    End Sub)
        Click("选择维护窗口", "Button_e26e4a9f")
        Assert.Equal({"B叠", "经济"}, edited)
    End Sub

    <Fact>
    Public Sub ARenamedStackIsSyncedIntoThePagesAndAdsWhenTicked()
        TestProject.Open()
        SeedMedium()
        TestProject.Sql("insert into 采集_叠类 (区域, 媒体名称, 版面叠次, 叠次名称, 报型) values ('广州', '羊城晚报', 'A叠', '要闻', '四开')")
        For Each t In {"ys_广告数据", "ys_叠版数据"}
            TestProject.Sql("insert into " & t & " (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型) values ('广州', '羊城晚报', @p0, 'A叠', '要闻', '四开')", #3/2/2010#)
        Next
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Dcsz")
        C("选择维护窗口", "TreeView1").ClickNode("广州\羊城晚报")
        ' With CheckBox1 ticked, a renamed stack is also written into the ads and stacking data
        ' that use the old name.
        C("选择维护窗口", "CheckBox1").Checked = True
        ' The stack's editor is modal: its opener syncs the ads once it is closed.
        Dialogs.Act(Sub()
                        C("版面叠次", "TextBox1").Value = "A叠改"
                        Click("版面叠次", "Button_f2f4e705")
                    End Sub)
        Click("选择维护窗口", "Button3")
        ' Both the ad and the stacking row must carry the new name.
        Assert.Equal("A叠改,A叠改", TestProject.Scalar("select (select 版面叠次 from ys_广告数据) || ',' || (select 版面叠次 from ys_叠版数据)"))
    End Sub

    ''' <summary>Sizes synced into their ads when ticked: one renamed with no height or width, one whose height is cleared.</summary>
    <Fact>
    Public Sub SizesWithoutAHeightAreSyncedIntoTheirAds()
        TestProject.Open()
        SeedMedium()
        ' The first size has a null height and width and the second has both, so the sync must
        ' match ads in both cases.
        TestProject.Sql("insert into 采集_规格列表 (区域, 媒体名称, 规格, 高, 宽, 尺寸, 面积) values ('广州', '羊城晚报', '半版', null, null, '2×3', 6), ('广州', '羊城晚报', '整版', 4, 6, '4×6', 24)")
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 规格, 高, 宽, 尺寸, 广告条数) values ('广州', '羊城晚报', @p0, '半版', null, null, '2×3', 1), ('广州', '羊城晚报', @p0, '整版', 4, 6, '4×6', 1)", #3/2/2010#)
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Gggg")
        C("选择维护窗口", "TreeView1").ClickNode("广州\羊城晚报")
        C("选择维护窗口", "CheckBox1").Checked = True
        Dim sizes As Table = Tb("选择维护窗口_Table1")
        sizes.Position = sizes.FindRow("规格='半版'")
        Dialogs.Act(Sub()
                        C("规格", "TextBox1").Value = "半版改"
                        Click("规格", "Button_f4803b2c")
                    End Sub)
        Click("选择维护窗口", "Button3")
        ' The ad whose height and width are null was still matched and renamed.
        Assert.Equal(1L, TestProject.Scalar("select count(*) from ys_广告数据 where 规格='半版改'"))
        sizes.Position = sizes.FindRow("规格='整版'")
        Dialogs.Act(Sub()
                        C("规格", "NumericComboBox1").Value = Nothing
                        Click("规格", "Button_f4803b2c")
                    End Sub)
        Click("选择维护窗口", "Button3")
        ' A cleared height is written to the ad as null, not as zero.
        Assert.Null(TestProject.Scalar("select 高 from ys_广告数据 where 规格='整版'"))
    End Sub

    <Fact>
    Public Sub BrandsOfADateRangeAreAddedAndMergedAndFoundByTheirIndustry()
        TestProject.Open()
        SeedBrands()
        LoginTests.LogIn()
        Dim synced As Object = Nothing
        ' Answers are queued in order: the box about missing dates, the merge target 乙品牌, and the
        ' confirmations that follow.
        Dialogs.Reset("!", "OK", "=乙品牌", "OK", "确定", "OK")
        Dialogs.Steps.Enqueue(
            Sub()
                ' With both dates empty, the range is refused. The range then set lists the brands
                ' dated inside it.
                Click("候选值", "Button7")
                C("品牌日期", "DateTimePicker1").Value = Nothing
                C("品牌日期", "DateTimePicker2").Value = Nothing
                Click("品牌日期", "Button_893698bc")
                C("品牌日期", "DateTimePicker1").Value = #1/1/2010#
                C("品牌日期", "DateTimePicker2").Value = #12/31/2010#
                Click("品牌日期", "Button_893698bc")
                Dim brands As Table = Tb("候选值_Table1")
                brands.Position = brands.FindRow("品牌='甲品牌'")
                C("候选值", "CheckBox1").Checked = True
                ' With CheckBox1 ticked, the current brand 甲品牌 is merged into 乙品牌, and the ad that
                ' used 甲品牌 is updated with it.
                Click("候选值", "Button3")
                synced = TestProject.Scalar("select 品牌 from ys_广告数据")
                C("候选值", "TextBox1").Value = "丙品牌"
                Click("候选值", "Button_0c3a8e69")
                GlobalProperties.Forms("候选值").Close()
            End Sub)
        Press("Sjlr/Khzl/Khzl")
        Assert.Equal("乙品牌", synced)
        ' After the merge the customer table holds 乙品牌 twice, together with the newly added 丙品牌.
        Assert.Equal("乙品牌,乙品牌,丙品牌", TestProject.Scalar("select group_concat(品牌) from ys_客户资料"))
        Press("Sjlr/Ppgl/Hygl")
        Click("品牌管理", "Button_942a926d")
        Dim tree = C("品牌管理", "TreeView1")
        ' Ticking a child node also ticks its parent 房地产.
        tree.Nodes("房地产").Nodes("住宅").Checked = True
        Assert.True(tree.Nodes("房地产").Checked)
        Click("品牌管理", "Button_7932a6ab")
        ' The listed brands of the ticked industry give the single value 乙品牌.
        Assert.Equal("乙品牌", Tb("品牌管理_Table1").DataTable.GetComboListString("品牌"))
        ' The first box refuses the empty date range. The last comes from the adjust button
        ' clicked with no rows ticked.
        Assert.Equal({"信息提示|起止日期至少要输入一项! ", "信息提示|请先勾选需要调整的数据记录! "}, {Dialogs.Seen.First(), Dialogs.Seen.Last()})
    End Sub

    ''' <summary>Two rows of one brand and department, of two third-level industries, moved to another department.</summary>
    <Fact>
    Public Sub BrandsMovedTogetherToADepartmentKeepOneLink()
        TestProject.Open()
        TestProject.Sql("insert into 采集_行业列表 (一级行业, 二级行业, 三级行业) values ('房地产', '住宅', '楼盘'), ('房地产', '住宅', '别墅')")
        TestProject.Sql("insert into ys_客户资料 (客户类型, 品牌, 一级行业, 二级行业, 三级行业, 广告主) values " &
                        "('非代理', '甲品牌', '房地产', '住宅', '楼盘', '甲公司'), ('非代理', '甲品牌', '房地产', '住宅', '别墅', '甲公司')")
        TestProject.Sql("insert into ys_品牌部门 (品牌, 一级行业, 二级行业, 来源地, 一级部门) values ('甲品牌', '房地产', '住宅', '广州', '地产部')")
        TestProject.Sql("insert into 采集_部门 (来源地, 一级部门) values ('广州', '地产部'), ('广州', '汽车部')")
        LoginTests.LogIn()
        Press("Sjlr/Ppgl/Hygl")
        C("品牌管理", "TreeView1").Nodes("房地产").Checked = True
        Click("品牌管理", "Button_7932a6ab")
        For Each r As Row In Tb("品牌管理_Table1").Rows
            r.Checked = True
        Next
        Dialogs.Reset("OK", "OK")
        Click("品牌管理", "Button_c3fda4cf")
        Tb("批量调整_Table1").Position = Tb("批量调整_Table1").FindRow("一级部门='汽车部'")
        Click("批量调整", "Button_b8a775d9")
        ' Moving both rows together leaves one link, now to 汽车部, rather than one per row.
        Assert.Equal("广州汽车部", TestProject.Scalar("select group_concat(来源地 || 一级部门) from ys_品牌部门"))
    End Sub

    <Fact>
    Public Sub ACustomerIsAddedWithItsDepartmentAndEditedAndADepartmentGetsItsStaff()
        Dim folder As String = TestProject.Open()
        SeedBrands()
        TestProject.Sql("insert into 采集_部门 (来源地, 一级部门, 二级部门) values ('广州', '地产部', '一组')")
        TestProject.Sql("insert into ys_广告数据 (日期, 品牌) values (@p0, '丁品牌'), (@p0, '戊品牌')", #3/3/2010#)
        ' The project is reopened so that its load-time code sees the seeded departments and ads.
        Reopen(folder)
        LoginTests.LogIn()
        Dialogs.Reset()
        Dialogs.Act(Sub()
                        C("候选值", "TextBox1").Value = "丁品牌"
                        Click("候选值", "Button_0c3a8e69")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("品牌", "ComboBox1").Value = "房地产"
                        C("品牌", "ComboBox2").Value = "住宅"
                        C("品牌", "TextBox3").Value = "丁有限公司"
                        Click("品牌", "Button_070ff2e2")
                        Click("品牌", "Button_5d103fcc")
                    End Sub)
        Dialogs.Act(Sub()
                        Click("候选值2", "Button_55d6761a")
                        GlobalProperties.Forms("候选值2").Close()
                    End Sub)
        Dialogs.Act(Sub() Click("部门关联", "Button_7ad5ac77"))
        Dialogs.Answers.Enqueue("OK")
        Press("Sjlr/Khzl/Khzl")
        ' The new brand is linked to the department of its region under the industries typed in
        ' the brand's form.
        Assert.Equal("地产部", TestProject.Scalar("select 一级部门 from ys_品牌部门 where 品牌='丁品牌' and 一级行业='房地产' and 二级行业='住宅'"))
        Press("Sjlr/Ppgl/Hygl")
        C("品牌管理", "TreeView1").ClickNode("房地产")
        Tb("品牌管理_Table1").Position = Tb("品牌管理_Table1").FindRow("品牌='丁品牌'")
        Click("品牌管理", "Button_a6e8f44c")
        C("修改资料", "TextBox4").Value = "王经理"
        Click("修改资料", "Button_dff648ef")
        C("查询窗口", "TextBox1").Value = "丁,戊"
        C("查询窗口", "RadioButton1").Checked = True
        Click("查询窗口", "Button_0f0ed91d")
        ' 戊品牌 has an ad but no customer record, so opening it shows a box.
        C("查询窗口", "TreeView1").DoubleClickNode("戊品牌")
        Assert.Equal("信息提示|没有找到该客户资料! ", Dialogs.Seen.Last())
        C("查询窗口", "TreeView1").DoubleClickNode("丁品牌")
        ' The customer form shows the advertiser typed when the brand was added and the contact
        ' typed in the edit form.
        Assert.Equal({"丁有限公司", "王经理"}, {C("客户资料", "TextBox7").Value, C("客户资料", "TextBox10").Value})
        Dialogs.Reset()
        Dialogs.Act(Sub()
                        Click("候选值", "Button_0c3a8e69")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("部门人员", "ComboBox1").Value = "广州"
                        C("部门人员", "TextBox1").Value = "汽车部"
                        Click("部门人员", "Button_d5bae97a")
                        Click("部门人员", "Button_34e1956e")
                    End Sub)
        Dialogs.Act(Sub()
                        Click("候选值2", "Button_55d6761a")
                        GlobalProperties.Forms("候选值2").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("单值", "TextBox1").Value = "张三"
                        Click("单值", "Button_d15d6192")
                    End Sub)
        Press("Sjlr/Khzl/Khzl/Bmry")
        Assert.Equal("广州", TestProject.Scalar("select 来源地 from 采集_部门 where 一级部门='汽车部'"))
        ' A new department is saved with the region chosen, and the staff name typed in the
        ' single-value form is saved under that department.
        Assert.Equal("张三", TestProject.Scalar("select 人员 from 采集_部门人员 where 来源地='广州' and 一级部门='汽车部'"))
    End Sub

    <Fact>
    Public Sub TheHistoryOfAnOrConditionIsUpdatedButForTheFirstRowWhenItIsSpared()
        TestProject.Open()
        TestProject.Sql("insert into ys_广告数据 (ID, 日期, 品牌) values (1, @p0, '甲品牌'), (2, @p0, '乙品牌')", #3/2/2010#)
        LoginTests.LogIn()
        Dialogs.Reset()
        Dialogs.Act(Sub()
                        Click("候选值", "Button_0c3a8e69")
                        GlobalProperties.Forms("候选值").Close()
                    End Sub)
        Dialogs.Act(Sub()
                        C("部门人员", "TextBox1").Value = "汽车部"
                        ' The condition joins two brands with "or", and the update must treat it
                        ' as one condition.
                        C("部门人员", "TextBox4").Value = "品牌='甲品牌' or 品牌='乙品牌'"
                        C("部门人员", "CheckBox1").Checked = True
                        Click("部门人员", "Button_d9b58320")
                        GlobalProperties.Forms("部门人员").Close()
                    End Sub)
        Dialogs.Answers.Enqueue("OK")
        Dialogs.Answers.Enqueue("OK")
        Press("Sjlr/Khzl/Khzl/Bmry")
        ' With CheckBox1 ticked, the row with ID 1 keeps a null 一级部门 and only ID 2 gets 汽车部.
        ' ifnull prints that null as an empty string.
        Assert.Equal("1:,2:汽车部", TestProject.Scalar("select group_concat(ID || ':' || ifnull(一级部门, ''), ',') from (select * from ys_广告数据 order by ID)"))
    End Sub

    <Fact>
    Public Sub PictureSettingsAreSavedAndReadBackByTheQueryWindowsPictureColumn()
        Dim folder As String = TestProject.Open()
        Dim col As DataCol = GlobalProperties.DataTables("查询窗口_Table1").DataCols("原稿图片")
        ' Before any picture settings exist, the picture column has no extend type.
        Assert.Equal(ExtendTypeEnum.无, col.ExtendType)
        Press("Print/Setup/Picture")
        C("图片设置", "CheckBox1").Checked = True
        C("图片设置", "TextBox1").Value = "ftp.example.com"
        C("图片设置", "TextBox2").Value = "图库"
        C("图片设置", "TextBox3").Value = "secret"
        Click("图片设置", "Button_34d311fc")
        ' The settings take effect only when the project is reopened, which makes the column an
        ' image column read remotely through an FTP client that carries the host, account and
        ' password typed in the form.
        Reopen(folder)
        col = GlobalProperties.DataTables("查询窗口_Table1").DataCols("原稿图片")
        Assert.Equal(ExtendTypeEnum.Img, col.ExtendType)
        Assert.True(col.Remote)
        Assert.Equal({"ftp.example.com", "图库", "secret"}, {col.FTPClient.Host, col.FTPClient.Account, col.FTPClient.Password})
        Press("Print/Setup/Picture")
        ' The settings form reads back the saved values when it opens again.
        Assert.True(C("图片设置", "CheckBox1").Checked)
        Assert.Equal("图库", C("图片设置", "TextBox2").Value)
    End Sub

End Class
