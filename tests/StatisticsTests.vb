' Part 005 (statistics, charts and Excel reports): the global functions over data in the database.
Imports System.IO

''' <summary>
''' Tests of the statistics functions. Each test seeds ads into the outer database and runs Tj_fz
''' with an option string whose fields are separated by "ㄉ". It then checks the table 输出_Table1 that
''' Tj_fz fills, or the chart or workbook built from that table.
''' </summary>
Public Class StatisticsTests

    ''' <summary>
    ''' Passes the arguments through unchanged to the global function of that name and returns its
    ''' result.
    ''' </summary>
    Private Shared Function Execute(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GlobalProperties.Functions.Execute(name, args)
    End Function

    ''' <summary>Three ads of two media over 2010 and 2011, and the permission vars of a full user.</summary>
    Private Shared Sub SeedAds()
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 一级行业, 推算费用, 面积) values " &
                        "(@p0, @p1, @p2, @p3, 100, 2), (@p4, @p5, @p6, @p7, 150, 3), (@p8, @p9, @p10, @p11, 50, 1)",
                        "广州", "羊城晚报", #3/2/2010#, "房地产", "广州", "羊城晚报", #2/1/2011#, "房地产", "深圳", "深圳特区报", #5/4/2010#, "汽车")
        ' "1=1" is a condition every row meets, so these permission vars restrict nothing.
        For Each v In {"Rqqx", "Mtqx", "Hyqx", "Bmqx"}
            GlobalProperties.Vars(v) = "1=1"
        Next
    End Sub

    Private Const Options As String = "ㄉㄉTrueㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ"

    <Fact>
    Public Sub GroupStatisticsByYearAndMediumWithTheYearOnYearGrowth()
        TestProject.Open()
        SeedAds()
        Execute("Tj_fz", "统计ㄉ日期;年;年|媒体名称;媒体;ㄉ推算费用;推算额;合计ㄉㄉFalseㄉTrueㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ")
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        ' Grouping by year and medium splits the three ads into three groups: 羊城晚报 2010, 羊城晚报 2011
        ' and 深圳特区报 2010.
        Assert.Equal(3, t.Rows.Count)
        Dim r As Row = t.Rows.Single(Function(x) x("媒体") = "羊城晚报" AndAlso x("年") = 2011)
        Assert.Equal(150.0, CDbl(r("推算费用")))
        ' 羊城晚报 went from 100 in 2010 to 150 in 2011, so the growth is (150 − 100) / 100 = 0.5,
        ' checked to six places.
        Assert.Equal(0.5, CDbl(r("推算费用stp")), 6)
    End Sub

    <Fact>
    Public Sub GroupStatisticsByIndustryWithShares()
        TestProject.Open()
        SeedAds()
        Execute("Tj_fz", "统计ㄉ一级行业;行业;ㄉ面积;面积;合计ㄉㄉTrueㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ")
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        Dim r As Row = t.Rows.Single(Function(x) x("行业") = "房地产")
        Assert.Equal(5.0, CDbl(r("面积")))
        ' 房地产 holds areas 2 and 3 out of a total of 2 + 3 + 1 = 6, so its share is 5/6.
        Assert.Equal(5 / 6, CDbl(r("面积gdr")), 6)
    End Sub

    <Fact>
    Public Sub AChartHoldsOneSeriesPerChosenColumnWithTheTablesValues()
        TestProject.Open()
        SeedAds()
        Execute("Tj_fz", "统计ㄉ媒体名称;媒体;ㄉ推算费用;推算额;合计|面积;面积;合计ㄉㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ")
        Dim f As WinForm.Form = GlobalProperties.Forms("输出")
        f.Open()
        f.Controls("RadioButton1").Checked = True
        f.Controls("CheckedComboBox1").ComboList = "媒体|推算额|面积"
        f.Controls("ComboBox1").Value = "媒体"
        f.Controls("CheckedComboBox1").Value = "推算额,面积"
        Execute("ToChart")
        Dim ch As WinForm.Chart = f.Controls("Chart1")
        Assert.Equal(ChartTypeEnum.Column, ch.ChartType)
        Assert.Equal({"推算额", "面积"}, ch.SeriesList.Select(Function(s) s.Text))
        Dim t As Table = GlobalProperties.Tables("输出_Table1")
        ' Point i of the first series must equal 推算费用 of row i, in table order.
        Assert.Equal(t.Rows.Select(Function(r) CDbl(r("推算费用"))), Enumerable.Range(0, t.Rows.Count).Select(Function(i) CDbl(ch.SeriesList(0).Y(i))))
    End Sub

    <Fact>
    Public Sub TheReportWorkbookHoldsTheTableAndMergesItsFirstColumn()
        Dim folder As String = TestProject.Open()
        SeedAds()
        ' An extra 广州 ad of a second medium gives 广州 two groups, which is what the first-column
        ' merge needs.
        TestProject.Sql("insert into ys_广告数据 (区域, 媒体名称, 日期, 面积) values (@p0, @p1, @p2, 4)", "广州", "广州日报", #3/3/2010#)
        Execute("Print_Setup")
        Execute("Tj_fz", "统计ㄉ区域;区域;|媒体名称;媒体;ㄉ面积;面积;合计ㄉㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ")
        GlobalProperties.CurrentTable = GlobalProperties.Tables("输出_Table1")
        GlobalProperties.Tables("_查询")(0, "M") = "导出"
        Directory.CreateDirectory(Path.Combine(folder, "Images"))
        Dim file As String = Path.Combine(folder, "报表.xls")
        Dialogs.Reset("=" & file)
        ' The chart settings as 图表设置 joins them: a clustered column chart of 面积 by 区域.
        Execute("App_ToExcel", "1ㄉ1ㄉFalseㄉFalseㄉ柱形图ㄉ簇状柱形图ㄉFalseㄉFalseㄉ(2)面积ㄉ(2)面积ㄉㄉㄉFalseㄉㄉFalseㄉFalseㄉFalseㄉㄉFalseㄉFalseㄉ(0)区域ㄉFalseㄉㄉFalseㄉㄉFalseㄉFalse")
        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
            Dim sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(fs).GetSheetAt(0)
            ' Row 0 is the header. Within 广州, 广州日报 (area 4) comes before 羊城晚报 (2 + 3 = 5), so rows
            ' 1 and 2 are the two 广州 groups and their region cells merge into A2:A3.
            Assert.Equal("广州", sheet.GetRow(1).GetCell(0).StringCellValue)
            Assert.Equal("广州日报", sheet.GetRow(1).GetCell(1).StringCellValue)
            Assert.Equal(4.0, sheet.GetRow(1).GetCell(2).NumericCellValue)
            Assert.Equal(5.0, sheet.GetRow(2).GetCell(2).NumericCellValue)
            Assert.Equal("A2:A3", sheet.GetMergedRegion(0).FormatAsString())
        End Using
    End Sub

    <Fact>
    Public Sub AReportChartOfOneRowWithTwoColumnsPlottedByRowsIsExported()
        Dim folder As String = TestProject.Open()
        SeedAds()
        Execute("Print_Setup")
        ' The condition 区域='深圳' leaves a single row, so the chart plots one row with two value
        ' columns.
        Execute("Tj_fz", "统计ㄉ区域;区域;ㄉ推算费用;推算额;合计|面积;面积;合计ㄉ区域='深圳'ㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉFalseㄉㄉ")
        GlobalProperties.CurrentTable = GlobalProperties.Tables("输出_Table1")
        GlobalProperties.Tables("_查询")(0, "M") = "导出"
        Directory.CreateDirectory(Path.Combine(folder, "Images"))
        Dim file As String = Path.Combine(folder, "报表.xls")
        Dialogs.Reset("=" & file)
        ' 系列按列 unticked: each row is a series.
        Execute("App_ToExcel", "1ㄉ1ㄉFalseㄉFalseㄉ柱形图ㄉ簇状柱形图ㄉFalseㄉFalseㄉ(1)推算额,(2)面积ㄉ(1)推算额,(2)面积ㄉㄉㄉFalseㄉㄉFalseㄉFalseㄉFalseㄉㄉFalseㄉFalseㄉ(0)区域ㄉFalseㄉㄉFalseㄉㄉFalseㄉFalse")
        Assert.Equal("深圳", Workbook.ReadSheets(file).Single().Rows(0)("区域"))
    End Sub

    <Fact>
    Public Sub ColumnLettersAndChartTypes()
        TestProject.Open()
        ' Column numbers map to spreadsheet letters: 1 → A, 26 → Z, and 27 → AA, where a second
        ' letter starts.
        Assert.Equal("A", Execute("App_ColChr", 1))
        Assert.Equal("Z", Execute("App_ColChr", 26))
        Assert.Equal("AA", Execute("App_ColChr", 27))
        Assert.Equal(51, Execute("App_ChartType", "柱形图", "簇状柱形图"))
        ' A chart subtype it does not know gives 0.
        Assert.Equal(0, Execute("App_ChartType", "柱形图", "未知"))
    End Sub

End Class
