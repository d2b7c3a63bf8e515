' Part 026: the maintenance forms of price systems, rate cards, paper types, brands, customers,
' departments and picture settings, opened from where the program opens them.
Imports System.IO

Public Class MaintenanceFormsTests

    Private Shared Function F(ByVal name As String) As Object
        Return GlobalProperties.Forms(name)
    End Function

    Private Shared Function Tb(ByVal name As String) As Table
        Return GlobalProperties.Tables(name)
    End Function

    Private Shared Sub Press(ByVal path As String)
        Dim i As RibbonMenu.RibbonItem = GlobalProperties.RibbonTabs(path.Split("/"c)(0))
        For Each name In path.Split("/"c).Skip(1)
            i = i(name)
        Next
        i.PerformClick()
    End Sub

    ''' <summary>A medium of 广州 with its 2010 price system, ad type 品牌 and one rate of 半版.</summary>
    Private Shared Sub SeedMedium()
        TestProject.Sql("insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1)", "广州", "羊城晚报")
        TestProject.Sql("insert into 采集_价格体系 (区域, 媒体名称, 价格体系, 起, 止) values (@p0, @p1, @p2, @p3, @p4)", "广州", "羊城晚报", "2010版", #1/1/2010#, #12/31/2010#)
        TestProject.Sql("insert into 采集_广告类型 (区域, 媒体名称, 广告类型) values (@p0, @p1, @p2)", "广州", "羊城晚报", "品牌")
        TestProject.Sql("insert into 采集_刊例价格 (区域, 媒体名称, 价格体系, 广告类型, 计价版位, 规格, 尺寸, 适应周期, 彩色) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                        "广州", "羊城晚报", "2010版", "品牌", "普通", "半版", "2×3", "星期二", 1000.0)
    End Sub

    <Fact>
    Public Sub PriceRowsOfAnAdTypeAreAddedClonedEditedAndDeleted()
        TestProject.Open()
        SeedMedium()
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Jgtx/Jgtxgl")
        Dim form = F("价格体系管理")
        form.Controls("TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        Assert.Equal("【广州 - 羊城晚报 - 2010版 - 品牌】", form.Controls("Label2").Text)
        Dim prices As Table = Tb("价格体系管理_Table2")
        form.Controls("Button_acf9f63d").PerformClick()
        Dim r As Row = prices.Current
        Assert.Equal({"广州", "羊城晚报", "2010版", "品牌", "普通", "半版", "星期二"}, {r("区域"), r("媒体名称"), r("价格体系"), r("广告类型"), r("计价版位"), r("规格"), r("适应周期")})
        Assert.True(prices.Edit(r.Index, "彩色", "1200"))
        prices.Rows(0).Checked = True
        Dialogs.Reset("OK")
        form.Controls("Button_40c9095b").PerformClick()
        Assert.Equal(1L, TestProject.Scalar("select count(*) from 采集_刊例价格"))
        Assert.Equal(1200.0, TestProject.Scalar("select 彩色 from 采集_刊例价格 where 价格体系='2010版' and 广告类型='品牌' and 计价版位='普通'"))
        form.Controls("Button_48d428c0").PerformClick()
        Dim positions As Table = Tb("价格体系管理_Table1")
        Assert.True(positions.Edit(positions.Current.Index, "计价版位", "头版"))
        Assert.Equal("品牌", TestProject.Scalar("select 广告类型 from 采集_计价版位 where 计价版位='头版' and 价格体系='2010版'"))
    End Sub

    <Fact>
    Public Sub RefreshingPricesWantsCheckedRows()
        TestProject.Open()
        SeedMedium()
        LoginTests.LogIn()
        Press("Sjlr/Lrsz/Jgtx/Jgtxgl")
        F("价格体系管理").Controls("TreeView1").ClickNode("广州\羊城晚报\2010版\品牌")
        Dialogs.Reset("OK")
        F("价格体系管理").Controls("Button_69ee4f35").PerformClick()
        Assert.Equal("信息提示|请先勾选要刷新的广告价格! ", Dialogs.Seen.Single())
        Assert.False(F("刷新价格").Opened)
    End Sub

    ''' <summary>Two brands of 房地产/住宅 listed in 2010, and an ad of the first.</summary>
    Private Shared Sub SeedBrands()
        TestProject.Sql("insert into 采集_行业列表 (一级行业, 二级行业, 三级行业) values (@p0, @p1, @p2), (@p3, @p4, @p5)", "房地产", "住宅", "楼盘", "汽车", "轿车", "国产")
        TestProject.Sql("insert into ys_客户资料 (客户类型, 品牌, 一级行业, 二级行业, 三级行业, 广告主, Date) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6), (@p0, @p7, @p2, @p3, @p4, @p8, @p9)",
                        "非代理", "甲品牌", "房地产", "住宅", "楼盘", "甲公司", #3/1/2010#, "乙品牌", "乙公司", #5/1/2010#)
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 一级行业, 二级行业, 三级行业, 广告主) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                        "广州", "羊城晚报", #3/2/2010#, "甲品牌", "房地产", "住宅", "楼盘", "甲公司")
    End Sub

    <Fact>
    Public Sub BrandsOfADateRangeAreAddedAndMergedAndFoundByTheirIndustry()
        TestProject.Open()
        SeedBrands()
        LoginTests.LogIn()
        Press("Sjlr/Khzl/Khzl")
        Dim list = F("候选值")
        list.Controls("Button7").PerformClick()
        F("品牌日期").Controls("DateTimePicker1").Value = #1/1/2010#
        F("品牌日期").Controls("DateTimePicker2").Value = #12/31/2010#
        F("品牌日期").Controls("Button_893698bc").PerformClick()
        Dim brands As Table = Tb("候选值_Table1")
        Assert.Equal(2, brands.Count)
        brands.Position = brands.FindRow("品牌='甲品牌'")
        list.Controls("CheckBox1").Checked = True
        Dialogs.Reset("=乙品牌", "OK")
        list.Controls("Button3").PerformClick()
        Assert.Equal("乙品牌", TestProject.Scalar("select 品牌 from ys_广告数据"))
        list.Controls("TextBox1").Value = "丙品牌"
        Dialogs.Reset("确定")
        list.Controls("Button_0c3a8e69").PerformClick()
        list.Close()
        Assert.Equal("乙品牌,乙品牌,丙品牌", TestProject.Scalar("select group_concat(品牌) from ys_客户资料"))
        Press("Sjlr/Ppgl/Hygl")
        Dim tree = F("品牌管理").Controls("TreeView1")
        tree.Nodes("房地产").Nodes("住宅").Checked = True
        Assert.True(tree.Nodes("房地产").Checked)
        F("品牌管理").Controls("Button_7932a6ab").PerformClick()
        Assert.Equal("乙品牌", Tb("品牌管理_Table1").DataTable.GetComboListString("品牌"))
    End Sub

    <Fact>
    Public Sub PictureSettingsAreSavedAndReadBackByTheQueryWindowsPictureColumn()
        Dim folder As String = TestProject.Open()
        Press("Print/Setup/Picture")
        Dim form = F("图片设置")
        form.Controls("CheckBox1").Checked = True
        form.Controls("TextBox1").Value = "ftp.example.com"
        form.Controls("TextBox2").Value = "图库"
        form.Controls("TextBox3").Value = "secret"
        form.Controls("Button_34d311fc").PerformClick()
        Assert.False(form.Opened)
        Assert.True(File.Exists(Path.Combine(folder, "Net", "DefaultJpg.Ini")))
        Dialogs.Reset("Yes", "=" & TestProject.ConnectionString)
        Host.OpenProject(folder)
        F("查询窗口").Open()
        Dim col As DataCol = GlobalProperties.DataTables("查询窗口_Table1").DataCols("原稿图片")
        Assert.Equal(ExtendTypeEnum.Img, col.ExtendType)
        Assert.True(col.Remote)
        Assert.Equal({"ftp.example.com", "图库", "secret"}, {col.FTPClient.Host, col.FTPClient.Account, col.FTPClient.Password})
        Press("Print/Setup/Picture")
        Assert.True(F("图片设置").Controls("CheckBox1").Checked)
        Assert.Equal("图库", F("图片设置").Controls("TextBox2").Value)
    End Sub

    <Fact>
    Public Sub WithNoPictureSettingsSavedThePictureColumnStaysPlain()
        TestProject.Open()
        F("查询窗口").Open()
        Assert.Equal(ExtendTypeEnum.无, GlobalProperties.DataTables("查询窗口_Table1").DataCols("原稿图片").ExtendType)
        Press("Print/Setup/Picture")
        Assert.False(F("图片设置").Controls("CheckBox1").Checked)
        Assert.False(F("图片设置").Controls("TextBox2").Visible)
    End Sub

End Class
