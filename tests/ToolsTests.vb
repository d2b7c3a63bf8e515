' Part 014, the tools program: its own project folder Tools/, its tools window and forms.
Imports System.IO
Imports Foxtable.GlobalProperties

''' <summary>
''' Tests of the tools program. Each test opens its own copy of Tools/ and seeds the databases the
''' program reaches through the connections gz, zsj, cx and cnb. It then drives the tools window
''' 媒体图片 and the forms it opens, and checks the files written under Out or the tables filled.
''' </summary>
Public Class ToolsTests

    ''' <summary>Opens a fresh copy of Tools/ (no project events: nothing to answer).</summary>
    Private Shared Function OpenTools() As String
        ' Copy gives each test a fresh folder, so files one test writes under Out never reach
        ' another.
        Dim folder As String = TestProject.Copy("Tools")
        ' Reset with no arguments queues no answers.
        Dialogs.Reset()
        Assert.True(Host.OpenProject(folder))
        Return folder
    End Function

    ''' <summary>A form opened from the tools window's button.</summary>
    Private Shared Function Open(ByVal button As String, ByVal form As String) As WinForm.Form
        ' The form is looked up by name after the click, so the button must open the form of that
        ' name.
        Forms("媒体图片").Controls(button).PerformClick()
        Return Forms(form)
    End Function

    Private Shared Sub Period(ByVal f As WinForm.Form, ByVal d1 As Date, ByVal d2 As Date)
        f.Controls("DateTimePicker1").Value = d1
        f.Controls("DateTimePicker2").Value = d2
    End Sub

    ''' <summary>
    ''' ReadSheets names each sheet with a trailing "$". Single fails unless exactly one sheet has
    ''' that name.
    ''' </summary>
    Private Shared Function Sheet(ByVal file As String, ByVal name As String) As System.Data.DataTable
        Return Workbook.ReadSheets(file).Single(Function(s) s.TableName = name & "$")
    End Function

    <Fact>
    Public Sub GuangzhouDataOfThePickedMediaIsExportedForAPeriod()
        Dim folder As String = OpenTools()
        ' Both media are listed under 广州, so the media tree has a 广州 node with two children.
        SqlLayer.Execute("gz", "insert into 采集_媒体列表 (区域, 媒体名称) values (@p0, @p1), (@p0, @p2)", "广州", "广州日报", "羊城晚报")
        SqlLayer.Execute("gz", "insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 三级行业) values (@p0, @p1, @p2, @p3, @p4), (@p0, @p5, @p2, @p6, @p4), (@p0, @p1, @p7, @p6, @p4)",
                         "广州", "羊城晚报", #3/2/2010#, "碧桂园", "楼盘", "广州日报", "吉利", #2/1/2011#)
        Dim f As WinForm.Form = Open("Button_31fd6f21", "导出广州数据")
        f.Controls("Button_e55adc8f").PerformClick()
        Dim tree As WinForm.TreeView = Forms("媒体列表").Controls("TreeView1")
        tree.Nodes("广州").Checked = True
        ' Checking 广州 and then unchecking 广州日报 leaves one medium, which gives TextBox1 the value
        ' "广州;羊城晚报".
        tree.Nodes("广州").Nodes("广州日报").Checked = False
        Forms("媒体列表").Controls("Button_d8053d28").PerformClick()
        Assert.Equal("广州;羊城晚报", f.Controls("TextBox1").Value)
        ' Of the three ads, only 羊城晚报's of 2010-03-02 is both in March 2010 and of a picked
        ' medium. The 广州日报 ad is unpicked, and the other 羊城晚报 ad falls in 2011.
        Period(f, #3/1/2010#, #3/31/2010#)
        f.Controls("TextBox2").Value = "广州三月"
        f.Controls("Button_062e39b7").PerformClick()
        Dim ads As System.Data.DataTable = Sheet(Path.Combine(folder, "Out", "广州三月.xls"), "YS_广告数据")
        Assert.Equal("碧桂园", ads.Rows.Cast(Of System.Data.DataRow).Single()("品牌"))
        ' The export writes 三级行业 into the column 商品名称.
        Assert.Equal("楼盘", ads.Rows(0)("商品名称"))
    End Sub

    <Fact>
    Public Sub PearlRiverDeltaDataIsExportedWithItsIndustriesMapped()
        Dim folder As String = OpenTools()
        SqlLayer.Execute("zsj", "insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 二级行业, 来源地, 推算费用) values (@p0, @p1, @p2, @p3, @p4, @p5, 100)",
                         "佛山", "佛山日报", #5/4/2010#, "房地产", "住宅", "广州")
        Dim f As WinForm.Form = Open("Button_e1456792", "导出珠三角数据")
        f.Controls("TextBox1").Value = "佛山"
        Period(f, #5/1/2010#, #5/31/2010#)
        f.Controls("TextBox2").Value = "珠三角五月"
        f.Controls("Button_2b181e78").PerformClick()
        Dim ad As System.Data.DataRow = Sheet(Path.Combine(folder, "Out", "珠三角五月.xls"), "YS_广告数据").Rows(0)
        ' 二级行业 住宅 comes out as 住宅楼盘, and 推算费用 100 comes out as 0.
        Assert.Equal("住宅楼盘", ad("二级行业"))
        Assert.Equal(0.0, ad("推算费用"))
    End Sub

    <Fact>
    Public Sub ThePictureLibraryTakesTheAdsWithAnOriginal()
        Dim folder As String = OpenTools()
        ' The second ad's 原稿图片 is empty, so only the first ad, with a.jpg, reaches the picture
        ' library.
        SqlLayer.Execute("zsj", "insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 面积, 原稿图片) values (@p0, @p1, @p2, @p3, 12, @p4), (@p0, @p1, @p2, @p5, 6, '')",
                         "广州", "广州日报", #3/2/2010#, "碧桂园", "a.jpg", "吉利")
        Dim f As WinForm.Form = Open("Button_b54abca7", "导出图库")
        f.Controls("TextBox1").Value = "广州;广州日报"
        Period(f, #3/1/2010#, #3/31/2010#)
        f.Controls("Button_42529913").PerformClick()
        ' The library is read back through a connection added by name for data.mdb.
        Connections.Add("mdb", "Data Source=data.mdb")
        ' The query joins 品牌, 原稿图片 and 面积 into one string, so a single value checks all three:
        ' 碧桂园, a.jpg and 12.0.
        Assert.Equal("碧桂园a.jpg12.0", SqlLayer.Query("mdb", "select 品牌 || 原稿图片 || 面积 from 广告数据").Rows.Cast(Of System.Data.DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub TheSpecialIssueGoesIntoThePictureLibraryAndOutWithItsPictures()
        Dim folder As String = OpenTools()
        ' The same five values key the page, stack and ad rows, so all three refer to stack 特 of
        ' 广州日报 on 2010-03-02.
        Dim keys() As Object = {"广州", "广州日报", #3/2/2010#, "特", "楼市"}
        SqlLayer.Execute("cx", "insert into ys_版面数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 版数) values (@p0, @p1, @p2, @p3, @p4, 4)", keys)
        SqlLayer.Execute("cx", "insert into ys_叠版数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 版面名称) values (@p0, @p1, @p2, @p3, @p4, '楼市特刊')", keys)
        SqlLayer.Execute("cx", "insert into ys_广告数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 推算费用) values (@p0, @p1, @p2, @p3, @p4, 25000)", keys)
        SqlLayer.Execute("cnb", "insert into 活动 (刊发日期, 报社名称, 区域, 图片文件) values (@p0, @p1, @p2, @p3)", #3/8/2010#, "羊城晚报", "广州", "hd1")
        Dim w As WinForm.Form = Forms("媒体图片")
        Period(w, #3/1/2010#, #3/31/2010#)
        ' This folder is put before each picture name in the exported sheets, joined with a
        ' backslash.
        w.Controls("TextBox1").Value = "/pics"
        Dialogs.Reset("OK")
        w.Controls("Button_97a3f37b").PerformClick()
        Dim r As Row = Tables("图库").Rows.Single()
        Assert.Equal("楼市特刊", r("主题词"))
        ' 主题词 comes from the stack's 版面名称. 推算费用 25000 shows as 推算收入 2.5, that is 25000 / 10000.
        Assert.Equal(2.5, r("推算收入"))
        Tables("图库").Edit(0, "图片", "p1.jpg")
        w.Controls("Button_a088c6cb").PerformClick()
        ' The picture named in the library row is written together with the folder:
        ' "/pics\p1.jpg".
        Assert.Equal("/pics\p1.jpg", Sheet(Path.Combine(folder, "Out", "特刊.xls"), "特刊").Rows(0)("图片"))
        w.Controls("Button_002fd540").PerformClick()
        ' The 活动 row from cnb has ".JPG" added to its 图片文件 hd1.
        Assert.Equal("/pics\hd1.JPG", Sheet(Path.Combine(folder, "Out", "活动.xls"), "活动").Rows(0)("图片"))
    End Sub

    <Fact>
    Public Sub GuangriDataIsWrittenADayAMedium()
        Dim folder As String = OpenTools()
        Dim keys() As Object = {"广州", "广州日报", #3/2/2010#, "A", "要闻", "大报"}
        ' The page row has 8 pages, from 叠头版 1 to 叠尾版 8. The stack rows are A1 with one ad and A2
        ' with none.
        SqlLayer.Execute("zsj", "insert into ys_版面数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型, 版数, 叠头版, 叠尾版) values (@p0, @p1, @p2, @p3, @p4, @p5, 8, 1, 8)", keys)
        SqlLayer.Execute("zsj", "insert into ys_叠版数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型, 版别, 广告条数) values (@p0, @p1, @p2, @p3, @p4, @p5, 'A1', 1), (@p0, @p1, @p2, @p3, @p4, @p5, 'A2', 0)", keys)
        SqlLayer.Execute("zsj", "insert into ys_广告数据 (区域, 媒体名称, 日期, 版面叠次, 叠次名称, 报型, 版别, 一级行业, 二级行业, 品牌, 广告条数) values (@p0, @p1, @p2, @p3, @p4, @p5, 'A1', '房地产', '住宅', '碧桂园', 1)", keys)
        Dim f As WinForm.Form = Open("Button_caacca5d", "广日数据")
        f.Controls("TextBox1").Value = "广州;广州日报"
        Period(f, #3/2/2010#, #3/2/2010#)
        f.Controls("Button_8160a75a").PerformClick()
        ' One workbook is written per medium and day under Out\Gz, named from the medium and the
        ' date as yyyyMMdd.
        Dim file As String = Path.Combine(folder, "Out", "Gz", "[广州日报][20100302].XLS")
        Assert.Equal(8.0, Sheet(file, "媒体信息").Rows(0)("版数"))
        Dim stacks As System.Data.DataTable = Sheet(file, "叠版信息")
        ' The first stack row's 报型 joins the medium name and 报型, and the second row leaves it
        ' empty. A third row closes the list with 叠号 "End".
        Assert.Equal("广州日报大报", stacks.Rows(0)("报型"))
        Assert.True(stacks.Rows(1).IsNull("报型"))
        Assert.Equal("End", stacks.Rows(2)("叠号"))
        ' The industry column joins 一级行业 and 二级行业 with "-".
        Assert.Equal("房地产-住宅", Sheet(file, "广告信息").Rows(0)("行业-产品类别"))
    End Sub

    <Fact>
    Public Sub ABrandCheckWorkbookListsTheBrandsMissingFromTheCustomers()
        Dim folder As String = OpenTools()
        SqlLayer.Execute("zsj", "insert into ys_客户资料 (客户类型, 品牌, 一级行业, 二级行业, 广告主) values ('非代理', @p0, @p1, @p2, @p3)", "碧桂园", "房地产", "住宅", "碧桂园集团")
        Dim book As New XLS.Book()
        ' Twelve cells are laid out four to a row by i \ 4 and i Mod 4: a header row, then 碧桂园 and
        ' 吉利. For example, cell 5, 房地产, goes to row 1, column 1.
        Dim cells() As String = "品牌,一级行业,二级行业,广告主,碧桂园,房地产,住宅,碧桂园集团,吉利,汽车,轿车,吉利控股".Split(","c)
        For i As Integer = 0 To cells.Length - 1
            book.Sheets(0)(i \ 4, i Mod 4).Value = cells(i)
        Next
        book.Save(Path.Combine(folder, "品牌.xls"))
        Dim f As WinForm.Form = Open("Button_c823c194", "品牌检查导入")
        ' Answers the file dialog with the workbook just saved.
        Dialogs.Reset("=" & Path.Combine(folder, "品牌.xls"))
        f.Controls("Button_fad5bee9").PerformClick()
        Dim t As Table = Tables("品牌检查导入_Table1")
        ' 碧桂园 is already in ys_客户资料, so only 吉利 is listed as missing.
        Assert.Equal("吉利", t.Rows.Single()("品牌"))
        Dialogs.Reset("OK")
        f.Controls("Button3").PerformClick()
        ' Button3 empties the list and adds 吉利, leaving two customers in ys_客户资料.
        Assert.Equal(0, t.Rows.Count)
        Assert.Equal(2, SqlLayer.Query("zsj", "select * from ys_客户资料").Rows.Count)
    End Sub

    <Fact>
    Public Sub PricesGetRowsAndTheirSizesAndSpecs()
        OpenTools()
        Dim w As WinForm.Form = Forms("媒体图片")
        Assert.True(w.Opened)
        ' Each of the next two clicks asks for a value and is answered 1. After them, both 刊例价格
        ' and 规格对照 have a row 0 to edit.
        Dialogs.Reset("=1", "=1")
        w.Controls("Button_5f80208f").PerformClick()
        w.Controls("Button_6551d0f2").PerformClick()
        ' The tools window's 刊例价格 opens a form whose grid shows the table.
        Dim prices As Table = Open("Button_3126c57f", "刊例价格").Controls("Table1").Grid
        Assert.Same(Tables("刊例价格"), prices)
        prices.Edit(0, "高", "35")
        prices.Edit(0, "宽", "24.5")
        Assert.Equal("35×24.5", prices(0, "尺寸"))
        Tables("规格对照").Edit(0, "高", "35")
        Tables("规格对照").Edit(0, "宽", "24.5")
        Tables("规格对照").Edit(0, "规格", "整版")
        ' This button fills each price row's 规格 from the 规格对照 row with the same 高 and 宽, so 35 ×
        ' 24.5 gives 整版.
        w.Controls("Button_e19b1955").PerformClick()
        Assert.Equal("整版", prices(0, "规格"))
    End Sub

    <Fact>
    Public Sub ARegistrationCodeIsMadeAndCopied()
        OpenTools()
        Dim f As WinForm.Form = Open("Button_ff419619", "注册管理")
        f.Controls("TextBox1").Value = "睿思通"
        Period(f, #1/1/2010#, #2/28/2011#)
        Dialogs.Reset("OK")
        f.Controls("Button_f414dc26").PerformClick()
        Dim code As String = f.Controls("TextBox2").Value
        ' The code does not hold the name as plain text, and the same text is put on the
        ' clipboard.
        Assert.DoesNotContain("睿思通", code)
        Assert.Equal(code, System.Windows.Forms.Clipboard.GetText())
        Assert.Equal("信息提示|注册码已经生成, 且已复制到粘贴板! ", Dialogs.Seen.Single())
    End Sub

    <Fact>
    Public Sub AnExportWithoutMediaIsRefused()
        OpenTools()
        ' Four OK answers are queued, one for each refusal below.
        Dialogs.Reset("OK", "OK", "OK", "OK")
        Open("Button_31fd6f21", "导出广州数据").Controls("Button_14c9c261").PerformClick()
        Open("Button_e1456792", "导出珠三角数据").Controls("Button_ce8b5cfe").PerformClick()
        Open("Button_caacca5d", "广日数据").Controls("Button_8160a75a").PerformClick()
        Open("Button_b54abca7", "导出图库").Controls("Button_42529913").PerformClick()
        ' Each form refuses its export with the same message when no medium is chosen.
        Assert.Equal(Enumerable.Repeat("信息提示|数据导出设置不完整! ", 4), Dialogs.Seen)
    End Sub

    <Fact>
    Public Sub TheElectronicReportIsBuiltForAMonth()
        Dim folder As String = OpenTools()
        ' @p0 is the one date every row shares. The list then grows by each region's name and
        ' paper and each ad's brand and industry. Each placeholder number is therefore the list's
        ' count just before its values are added.
        Dim values As New List(Of Object) From {#3/5/2010#}
        Dim ads As New List(Of String), pages As New List(Of String)
        For Each region In {"广州", "深圳", "东莞", "佛山", "中山", "惠州", "珠海", "江门", "顺德"}
            ' For 广州, the first region, values holds one item, so media is "@p1, @p2, @p0" and its
            ' first ad takes @p3 and @p4. Each region adds 2 + 20 × 2 = 42 values, so 深圳 starts at
            ' @p43.
            Dim media As String = String.Format("@p{0}, @p{1}, @p0", values.Count, values.Count + 1)
            pages.Add("(" & media & ", 8, 6720)")
            values.AddRange({region, region & "日报"})
            For b As Integer = 1 To 20
                ' Ad b has 推算费用 b × 1000, with the same 面积 840, 刊例费用 1000 and one ad each. Even b
                ' are 汽车 and odd b are 房地产.
                ads.Add(String.Format("({0}, @p{1}, @p{2}, {3}, 840, 1000, 1)", media, values.Count, values.Count + 1, b * 1000))
                values.AddRange({"品牌" & b, If(b Mod 2 = 0, "汽车", "房地产")})
            Next
        Next
        SqlLayer.Execute("cx", "insert into ys_版面数据 (区域, 媒体名称, 日期, 版数, 面积) values " & String.Join(", ", pages), values.ToArray())
        ' Both statements are given the whole values list. The page insert refers only to the
        ' region, paper and date placeholders.
        SqlLayer.Execute("cx", "insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 一级行业, 推算费用, 面积, 刊例费用, 广告条数) values " & String.Join(", ", ads), values.ToArray())
        Dim f As WinForm.Form = Open("Button_f2d41377", "电子报告")
        Period(f, #3/1/2010#, #3/31/2010#)
        f.Controls("TextBox1").Value = "三月报告"
        Dialogs.Reset("OK")
        f.Controls("Button1").PerformClick()
        Assert.Equal("信息提示|数据报告电子版已经生成完毕! ", Dialogs.Seen.Single())
        Using fs As New FileStream(Path.Combine(folder, "Out", "三月报告.xls"), FileMode.Open)
            Dim report = New NPOI.HSSF.UserModel.HSSFWorkbook(fs).GetSheet("自动报表")
            Assert.Equal("本期数据提要", report.GetRow(0).GetCell(0).StringCellValue)
            ' The report has a part per region, and the ninth, 顺德, must appear in column A of some
            ' row. The ?. operators let rows and cells the sheet does not hold yield Nothing
            ' instead of failing.
            Assert.Contains("第九部分  顺德篇", Enumerable.Range(0, report.LastRowNum + 1).Select(Function(i) report.GetRow(i)?.GetCell(0)?.ToString()))
        End Using
    End Sub

    ''' <summary>One ad a day given (区域 广州, 媒体 广州日报, 品牌 康师傅, 一级行业 食品); the report for a period.</summary>
    Private Shared Sub Report(ByVal d1 As Date, ByVal d2 As Date, ByVal ParamArray days() As Date)
        ' Each given day adds one ad with the same values.
        For Each d In days
            SqlLayer.Execute("cx", "insert into ys_广告数据 (区域, 媒体名称, 日期, 品牌, 一级行业, 推算费用, 面积, 刊例费用, 广告条数) values (@p0, @p1, @p2, @p3, @p4, 1000, 840, 1000, 1)",
                             "广州", "广州日报", d, "康师傅", "食品")
        Next
        Dim f As WinForm.Form = Open("Button_f2d41377", "电子报告")
        Period(f, d1, d2)
        f.Controls("TextBox1").Value = "报告"
        Dialogs.Reset("OK")
        f.Controls("Button1").PerformClick()
    End Sub

    <Fact>
    Public Sub TheElectronicReportIsBuiltWithFewBrandsAndNoEstateOrCarAds()
        Dim folder As String = OpenTools()
        ' A single 食品 ad of one brand must still produce a report and its file.
        Report(#3/1/2010#, #3/31/2010#, #3/5/2010#)
        Assert.Equal("信息提示|数据报告电子版已经生成完毕! ", Dialogs.Seen.Single())
        Assert.True(File.Exists(Path.Combine(folder, "Out", "报告.xls")))
    End Sub

    <Fact>
    Public Sub TheElectronicReportForTwoMonthsComparesTheTwoBefore()
        OpenTools()
        Report(#3/1/2010#, #4/30/2010#, #2/5/2010#, #3/5/2010#)
        ' The period is March and April, and the 2/5 ad falls in the two months before it. 康师傅
        ' appears in both spans, so the 小计 row's 稳定客户_客户数_值 is 1.
        Assert.Equal(1, Tables("电子报告_Table8").DataTable.Find("行业类别='小计'")("稳定客户_客户数_值"))
    End Sub

End Class
