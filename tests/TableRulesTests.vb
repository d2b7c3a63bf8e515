' The table-event parts: each table's own rules, raised by the host on a table the test fills.
Imports System.Windows.Forms

''' <summary>
''' Tests of the rules each table runs on its own events: adding, editing, key presses and deleting
''' rows. Each test drives the table directly, with dialog answers queued through Dialogs.
''' </summary>
Public Class TableRulesTests

    Private Shared Function Tb(ByVal name As String) As Table
        Return GlobalProperties.Tables(name)
    End Function

    <Fact>
    Public Sub PageFormatRowsGetDefaultsSizesAndAreSavedWhenDeleted()
        TestProject.Open()
        Dim t As Table = Tb("候选值2_Table1")
        ' The condition 1=2 matches no row, so the table takes 采集_报型's columns and starts empty.
        t.Fill("select * from 采集_报型 where 1=2", "监测数据库", False)
        ' The new row's 媒体名称 takes everything after the first comma of the 媒体名称 part, giving
        ' "羊城晚报,新版".
        GlobalProperties.Vars("YN2") = "区域,广州|媒体名称,羊城晚报,新版"
        Dim r As Row = t.AddNew()
        Assert.Equal("羊城晚报,新版", r("媒体名称"))
        Assert.True(t.Edit(0, "高", "1.5"))
        Assert.True(t.Edit(0, "宽", "2"))
        ' 尺寸 joins 高 and 宽 with "×", and 面积 is their product: 1.5 × 2 = 3.
        Assert.Equal("1.5×2", r("尺寸"))
        Assert.Equal(3.0, r("面积"))
        t.DataTable.Save()
        r.Delete()
        ' The row had already been saved, so no pending change after the delete means the delete
        ' was saved at once as well.
        Assert.False(t.DataTable.HasChanges)
    End Sub

    <Fact>
    Public Sub APickListKeyWithNoRowDoesNothing()
        TestProject.Open()
        Dim t As Table = Tb("候选值2_Table1")
        ' With no row in the table, Enter is still handled and reports True.
        Assert.True(t.PressKey(Keys.Enter))
    End Sub

    <Fact>
    Public Sub ADisplayNameWithACommaOrAWidthOfZeroIsRefused()
        TestProject.Open()
        Dim t As Table = Tb("视图_Table1")
        t.AddNew()
        ' Surrounding spaces are trimmed before the name is stored.
        Assert.True(t.Edit(0, "显示名称", " 品牌 "))
        Assert.Equal("品牌", t(0, "显示名称"))
        ' One queued OK answers each of the two refusal messages below.
        Dialogs.Reset("OK", "OK")
        Assert.False(t.Edit(0, "显示名称", "品牌,行业"))
        Assert.False(t.Edit(0, "显示宽度", "0"))
        ' Dialogs.Seen records each message as "title|text", in the order shown.
        Assert.Equal({"信息提示|显示名称中不能包含逗号! ", "信息提示|显示宽度设置不正确! "}, Dialogs.Seen)
        ' The refused edit leaves the earlier name in place.
        Assert.Equal("品牌", t(0, "显示名称"))
    End Sub

    <Fact>
    Public Sub AWidthClearedOrNotANumberIsRefused()
        TestProject.Open()
        Dim t As Table = Tb("视图_Table1")
        t.AddNew()
        Dialogs.Reset("OK", "OK")
        ' An empty width and a non-number both give the same message as a width of 0.
        Assert.False(t.Edit(0, "显示宽度", ""))
        Assert.False(t.Edit(0, "显示宽度", "宽"))
        Assert.Equal(Enumerable.Repeat("信息提示|显示宽度设置不正确! ", 2), Dialogs.Seen)
    End Sub

    <Fact>
    Public Sub ChoosingARegionFillsTheMediaList()
        TestProject.Open()
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1), (@p2, @p3)", "广州", "羊城晚报", "深圳", "深圳特区报")
        GlobalProperties.Vars("Mtqx") = "1=1"
        Dim t As Table = Tb("统计区间设置_Table1")
        t.AddNew()
        ' Before a region is chosen, column B has no list, so the medium is refused.
        Assert.False(t.Edit(0, "B", "羊城晚报"))
        Assert.True(t.Edit(0, "A", "广州"))
        Assert.True(t.Edit(0, "B", "羊城晚报"))
        ' Only the chosen region's media enter B's list, so 深圳特区报 is left out.
        Assert.Equal("羊城晚报", t.Cols("B").ComboList)
    End Sub

    <Fact>
    Public Sub SpaceTogglesARowsCheck()
        TestProject.Open()
        Dim t As Table = Tb("价格体系管理_Table3")
        ' Space with no row is handled and reports True. On a row, each press flips its check.
        Assert.True(t.PressKey(Keys.Space))
        t.AddNew()
        t.PressKey(Keys.Space)
        Assert.True(t.Current.Checked)
        t.PressKey(Keys.Space)
        Assert.False(t.Current.Checked)
    End Sub

    <Fact>
    Public Sub ASizeFindsItsSpecOrClearsIt()
        TestProject.Open()
        Dim spec As Row = Tb("规格对照").AddNew()
        spec("高") = 17.5 : spec("宽") = 24.0 : spec("规格") = "半版"
        Dim t As Table = Tb("刊例价格")
        Dim r As Row = t.AddNew()
        t.Edit(0, "高", "17.5")
        t.Edit(0, "宽", "24")
        ' 17.5 × 24 matches the 规格对照 row, so 规格 becomes 半版. At width 25 no row matches, and 规格 is
        ' cleared.
        Assert.Equal("17.5×24", r("尺寸"))
        Assert.Equal("半版", r("规格"))
        t.Edit(0, "宽", "25")
        Assert.True(r.IsNull("规格"))
    End Sub

    <Fact>
    Public Sub ANewPageRowIsStampedWithTheMainWindowsDayAndSaved()
        TestProject.Open()
        LoginTests.LogIn()
        ' The date picked on the main window, together with the Dq and Media vars, is what a new
        ' row is stamped with.
        GlobalProperties.Forms("主窗口").Controls("DateTimePicker1").Value = #3/2/2010#
        GlobalProperties.Vars("Dq") = "广州"
        GlobalProperties.Vars("Media") = "羊城晚报"
        Dim r As Row = Tb("主窗口_Table2").AddNew()
        Assert.Equal(#3/2/2010#, r("日期"))
        ' The row reaches ys_叠版数据 at once, with no explicit save.
        Assert.Equal(1L, TestProject.Scalar("select count(*) from ys_叠版数据 where 区域='广州' and 媒体名称='羊城晚报' and 日期='2010-03-02'"))
    End Sub

    <Fact>
    Public Sub ANewAdIsStampedAndLoggedAndAZeroPriceStopsTheNext()
        TestProject.Open()
        LoginTests.LogIn()
        GlobalProperties.Forms("主窗口").Controls("DateTimePicker1").Value = #3/2/2010#
        GlobalProperties.Vars("Dq") = "广州"
        GlobalProperties.Vars("Media") = "羊城晚报"
        Dim t As Table = Tb("_录入")
        Dim r As Row = t.AddNew()
        Assert.Equal("广州", r("区域"))
        Assert.Equal(1, r("广告条数"))
        Assert.Equal(1L, LoginTests.LogCount("新增了一条广告监测数据"))
        Dialogs.Reset("OK")
        ' The ad added just before was never given a 刊例费用, so the next AddNew is refused: it
        ' returns Nothing and shows the zero-price message.
        Assert.Null(t.AddNew())
        Assert.StartsWith("信息提示|所有录入的广告信息, 其刊例费用都不能为 0", Dialogs.Seen.Single())
    End Sub

    <Fact>
    Public Sub AnEditedAdNotesTheChangeAndRepricesItself()
        TestProject.Open()
        LoginTests.LogIn()
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4)", "广州", "羊城晚报", "2010版", #1/1/2010#, #12/31/2010#)
        TestProject.Sql("insert into 采集_刊例价格 (区域, 媒体名称, 价格体系, 广告类型, 计价版位, 规格, 尺寸, 适应周期, 彩色) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                        "广州", "羊城晚报", "2010版", "品牌", "普通", "半版", "2×3", "周一,周二", 1000.0)
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 广告类型, 计价版位, 规格, 计价周期, 套色, 广告条数, 扣率, 价格系数) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 2, 0.5, 1)",
                        "广州", "羊城晚报", #3/2/2010#, "品牌", "普通", "半版", "周二", "彩色")
        Dim t As Table = Tb("编辑审核主窗口_Table1")
        ' An empty LoadFilter loads every row, which here is the single inserted ad.
        t.DataTable.LoadFilter = ""
        t.DataTable.Load()
        Assert.True(t.Edit(0, "高", "2"))
        Assert.True(t.Edit(0, "宽", "3"))
        ' The ad's date, 2010-03-02, lies in the 2010版 period. Its type, position, spec, new size
        ' 2×3 and 周二 all match the price row, whose 彩色 price of 1000 applies because 套色 is 彩色.
        Assert.Equal("2×3", t(0, "尺寸"))
        Assert.Equal(12.0, t(0, "面积"))
        ' 刊例费用 is 1000 × 广告条数 2 = 2000, and 推算费用 is 2000 × 扣率 0.5 × 价格系数 1 = 1000. 面积 12 matches 2
        ' × 3 × 2.
        Assert.Equal(2000.0, t(0, "刊例费用"))
        Assert.Equal(1000.0, t(0, "推算费用"))
        ' 备注 records both the old and the new value. 宽 had no value and is noted as <0>.
        Assert.Contains("将 〖宽〗中的 <0> 修改成了 <3>", CStr(t(0, "备注")))
    End Sub

End Class
