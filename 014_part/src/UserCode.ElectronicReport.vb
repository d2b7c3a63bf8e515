Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Builds the whole report workbook in one synchronous pass. A summary section of twelve charts
    ''' covering all regions comes first. Then comes one section for each of the nine regions in the
    ''' array further down, each holding six tables and eight charts. Intermediate data passes
    ''' through the tables 电子报告_Table1 to Table8. Charts name these tables as their DataSource and
    ''' are rendered by GetImage at the moment they are placed, so each table must be filled before
    ''' the chart that reads it. The single counter sheetRow decides where every block lands.
    ''' </summary>
    Public Sub Click_93994bd2(ByVal e As Foxtable.ControlEventArgs)
        '定义对象
        Dim book As New XLS.Book()
        ' Cells that get no style of their own keep this default font.
        book.DefaultFont = New System.Drawing.Font("宋体", 9)

        Dim style_Normal As XLS.Style  '文本样式
        Dim style_Sin_Complex As XLS.Style '小数复杂格式
        Dim style_Sin_Number As XLS.Style '小数常规格式
        Dim cmd As SQLCommand
        Dim dt, dt2 As DataTable
        Dim chart, chart2, chart3, chart4, chart5, chart6, chart7, chart8, chart9, chart10, chart11, chart12 As ChartBuilder
        Dim Stsdate, Etsdate, Stsdate2, Etsdate2, Stsdate3, Etsdate3 As Date '开始
        Dim filString, Filtr1, Filtr2, Filtr3, fills, filtr, strb, strc, strp As String
        Dim tb7, tb8 As DataTableBuilder
        Dim gtb As SQLGroupTableBuilder
        Dim ctb As SQlCrossTableBuilder
        Dim dtb, TB1, TB2, TB3, TB4, TB5, TB6 As Table
        Dim Series As WinForm.ChartSeries
        Dim StyleL As XLS.Style  '文本样式
        Dim sheet As XLS.Sheet '表格
        Dim style_title1, style_title2 As XLS.Style '标题样式
        ' sheetRow is the running sheet row where the next block starts. cyc is the month span
        ' between the two pickers and drives the comparison period. MarginL is the padding used to
        ' centre the page header.
        Dim sheetRow, cyc, MarginL As Integer
        Dim total As Double
        Dim colStr, RowC, RowN, strCols As String()
        Dim ss, ss1, region, media As String
        Dim datestr, datestr2, datestr3 As String
        Dim tblA, tblB, tblB2 As String
        Dim joinStr, sel1, sel2, sel3, sel4, fromH, fromZ, joinA, joinB, joinC, joinD As String
        Dim newRow As Row
        Dim savestring As String
        '新建样式
        style_title1 = book.NewStyle()
        style_title1.Font = New System.Drawing.Font("方正大标宋简体", 22)
        style_title1.AlignHorz = XLS.AlignHorzEnum.Center
        style_title1.AlignVert = XLS.AlignVertEnum.Center

        style_title2 = book.NewStyle()
        style_title2.Font = New System.Drawing.Font("黑体", 12)
        style_title2.AlignHorz = XLS.AlignHorzEnum.Center
        style_title2.AlignVert = XLS.AlignVertEnum.Center

        ' style_Normal is the bordered, centred style used for every table header cell.
        style_Normal = book.NewStyle()
        style_Normal.BorderTop = XLS.LineStyleEnum.Thin
        style_Normal.BorderBottom = XLS.LineStyleEnum.Thin
        style_Normal.BorderLeft = XLS.LineStyleEnum.Thin
        style_Normal.BorderRight = XLS.LineStyleEnum.Thin
        style_Normal.BorderColorTop = Color.Gray
        style_Normal.BorderColorBottom = Color.Gray
        style_Normal.BorderColorLeft = Color.Gray
        style_Normal.BorderColorRight = Color.Gray
        style_Normal.AlignHorz = XLS.AlignHorzEnum.Center
        style_Normal.AlignVert = XLS.AlignVertEnum.Center

        '新建左
        StyleL = book.NewStyle()
        StyleL.BorderTop = XLS.LineStyleEnum.Thin
        StyleL.BorderBottom = XLS.LineStyleEnum.Thin
        StyleL.BorderLeft = XLS.LineStyleEnum.Thin
        StyleL.BorderRight = XLS.LineStyleEnum.Thin
        StyleL.BorderColorTop = Color.Gray
        StyleL.BorderColorBottom = Color.Gray
        StyleL.BorderColorLeft = Color.Gray
        StyleL.BorderColorRight = Color.Gray
        StyleL.AlignVert = XLS.AlignVertEnum.Center

        '新建小数复杂样式
        style_Sin_Complex = book.NewStyle()
        style_Sin_Complex.BorderTop = XLS.LineStyleEnum.Thin
        style_Sin_Complex.BorderBottom = XLS.LineStyleEnum.Thin
        style_Sin_Complex.BorderLeft = XLS.LineStyleEnum.Thin
        style_Sin_Complex.BorderRight = XLS.LineStyleEnum.Thin
        style_Sin_Complex.BorderColorTop = Color.Gray
        style_Sin_Complex.BorderColorBottom = Color.Gray
        style_Sin_Complex.BorderColorLeft = Color.Gray
        style_Sin_Complex.BorderColorRight = Color.Gray
        ' Formatting the literal "0.00" with an empty format string gives back "0.00", so these
        ' cells show two decimals.
        style_Sin_Complex.Format = Format("0.00", "")
        style_Sin_Complex.AlignVert = XLS.AlignVertEnum.Center

        '新建小数常规样式
        style_Sin_Number = book.NewStyle()
        style_Sin_Number.BorderTop = XLS.LineStyleEnum.Thin
        style_Sin_Number.BorderBottom = XLS.LineStyleEnum.Thin
        style_Sin_Number.BorderLeft = XLS.LineStyleEnum.Thin
        style_Sin_Number.BorderRight = XLS.LineStyleEnum.Thin
        style_Sin_Number.BorderColorTop = Color.Gray
        style_Sin_Number.BorderColorBottom = Color.Gray
        style_Sin_Number.BorderColorLeft = Color.Gray
        style_Sin_Number.BorderColorRight = Color.Gray
        ' This format shows a fraction as a percentage with two decimals, so 0.1234 displays as
        ' 12.34%.
        style_Sin_Number.Format = Format("0.00%", "")
        style_Sin_Number.AlignVert = XLS.AlignVertEnum.Center

        sheet = book.Sheets(0)
        sheet.Name = "自动报表"
        sheet.ShowGridLines = False

        With sheet.PrintSetting
            .PaperKind = System.Drawing.Printing.PaperKind.A4
            .CenterHorizontal = True
            .MarginHeader = 20
            .MarginTop = 30
            .MarginFooter = 20
            .MarginBottom = 30
            ss1 = "珠三角地区报业广告监测快报"
            ' Integer division centres the title in an 84-character header. The title here has 13
            ' characters, so (84 - 13) \ 2 = 35 spaces go on each side.
            MarginL = (84 - ss1.Length) \ 2
            ' &C puts the text in the centre section and &U underlines it. The padding spaces are
            ' underlined too, so the rule runs wider than the title.
            .Header = "&C&U" & "".PadLeft(MarginL) & ss1 & "".PadLeft(MarginL)
            ' &P prints the page number between dashes, and &R moves the notice that follows into
            ' the right-hand section.
            .Footer = "&C- &P -&R" & "睿思通传媒顾问·版权所有"
        End With
        ' Column 0 is wider for names. Together with columns 1 to 8 this makes the nine columns
        ' that every title merge, MergeCell(row, 0, 1, 9), spans.
        sheet.Cols(0).Width = 80
        For i As Integer = 1 To 8
            sheet.Cols(i).Width = 66
        Next
        Stsdate = e.Form.Controls("DateTimePicker1").Value
        Etsdate = e.Form.Controls("DateTimePicker2").Value
        ' DateDiff with "m" counts month boundaries crossed, not days. A range from the 1st of
        ' January to the 31st of March gives cyc = 2. Every branch below shifts the range back by
        ' cyc + 1 months: one month for cyc 0, three for cyc 2, six for cyc 5 and twelve for cyc
        ' 11.
        cyc = DateDiff("m", Stsdate, Etsdate)
        If cyc = 0 Then
            Stsdate2 = Stsdate.AddMonths(-1)
            ' The comparison end is pinned to the last day of its month. With cyc 2, a range from
            ' 1 January to 31 March becomes 1 October to 31 December, and a single month ending 30
            ' April shifted one month ends on 31 March.
            Etsdate2 = New DateTime(Etsdate.AddMonths(-1).Year, Etsdate.AddMonths(-1).Month, DateTime.DaysInMonth(Etsdate.AddMonths(-1).Year, Etsdate.AddMonths(-1).Month))
        ElseIf cyc = 2 Then
            Stsdate2 = Stsdate.AddMonths(-3)
            Etsdate2 = New DateTime(Etsdate.AddMonths(-3).Year, Etsdate.AddMonths(-3).Month, DateTime.DaysInMonth(Etsdate.AddMonths(-3).Year, Etsdate.AddMonths(-3).Month))
        ElseIf cyc = 5 Then
            Stsdate2 = Stsdate.AddMonths(-6)
            Etsdate2 = New DateTime(Etsdate.AddMonths(-6).Year, Etsdate.AddMonths(-6).Month, DateTime.DaysInMonth(Etsdate.AddMonths(-6).Year, Etsdate.AddMonths(-6).Month))
        ElseIf cyc = 11 Then
            Stsdate2 = Stsdate.AddMonths(-12)
            Etsdate2 = New DateTime(Etsdate.AddMonths(-12).Year, Etsdate.AddMonths(-12).Month, DateTime.DaysInMonth(Etsdate.AddMonths(-12).Year, Etsdate.AddMonths(-12).Month))
        Else
            Stsdate2 = Stsdate.AddMonths(-cyc - 1)
            Etsdate2 = New DateTime(Etsdate.AddMonths(-cyc - 1).Year, Etsdate.AddMonths(-cyc - 1).Month, DateTime.DaysInMonth(Etsdate.AddMonths(-cyc - 1).Year, Etsdate.AddMonths(-cyc - 1).Month))
        End If
        ' This is the year-on-year range: the same start one year earlier, and an end pinned to
        ' the last day of the month one year earlier.
        Stsdate3 = Stsdate.AddYears(-1)
        Etsdate3 = New DateTime(Etsdate.AddYears(-1).Year, Etsdate.AddYears(-1).Month, DateTime.DaysInMonth(Etsdate.AddYears(-1).Year, Etsdate.AddYears(-1).Month))
        '日期条件
        filtr = "日期>='" & Stsdate & "' and 日期<='" & Etsdate & "'"

        ' The button is hidden and the progress label shown. DoEvents repaints the form so each
        ' status text actually appears during the long run.
        e.Form.Controls("Button1").Visible = False
        e.Form.Controls("Label4").Visible = True
        e.Form.Controls("Label4").Text = "正在生成 [广告收入10强媒体] ..."
        Application.DoEvents()

        '数据报告第一部分
        filString = "(select sum(面积) as A,sum(推算费用) as B From Ys_广告数据 where " & filtr & ") A,"
        Filtr1 = "(select 媒体名称,Round(sum(面积)/840,2) as C,sum(面积) as D,sum(推算费用) as E From Ys_广告数据 where " & filtr & " group by 媒体名称) B"
        ' In the outer query the bare A and B are the total columns of subquery A, not the
        ' aliases. 占版数 divides area by 840, the area shares are rounded to 4 places, and fees are
        ' shown in units of 10,000. For example, a media with area 4200 out of a total of 21000
        ' gets 占版数 5 and 面积占 0.2.
        Filtr2 = "select top 10 媒体名称,C as 占版数,Round(D/A,4) as 面积占,Round(E/10000,2) as 推算费用,Round(E/B,4) as 费用占 from " & filString & Filtr1 & " Order by E Desc"
        dtb = Tables("电子报告_Table1")   '获取综述媒体
        ' 电子报告_Table1 now holds only these rows. Charts 1 and 2 must render before the next Fill
        ' replaces them.
        dtb.Fill(Filtr2, "cx", True)
        ' MergeCell takes row, column, row count and column count, so this title spans one row
        ' across all nine columns.
        sheet.MergeCell(0, 0, 1, 9)
        sheet(0, 0).Value = "本期数据提要"
        sheet(0, 0).Style = style_title1
        '图标题
        sheet.MergeCell(2, 0, 1, 9)
        sheet(2, 0).Value = "图1  广告收入10强媒体排名"
        sheet(2, 0).Style = style_title2
        '图注
        sheet.MergeCell(4, 0, 1, 9)
        sheet(4, 0).Value = "注:以下数据中,广州媒体已经包含在珠三角地区发行的地方版数据."
        chart = New ChartBuilder
        chart.DataSource = "电子报告_Table1"
        ' Fees are drawn as bars on the primary Y axis. The XYPlot on the second axis carries 占版数,
        ' and both series share the media name on X.
        chart.ChartType = ChartTypeEnum.Bar
        chart.ChartType2 = ChartTypeEnum.XYPlot
        chart.VisualEffect = True
        chart.AxisX.AnnoRotation = -25
        chart.SeriesList.Clear()
        Series = chart.SeriesList.Add
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "推算费用"
        Series = chart.SeriesList2.Add
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "占版数"
        chart.AxisY.Text = "广告推算额(万元)"
        chart.AxisY2.Text = "广告占版数"
        chart.PrintWidth = 162
        chart.PrintHeight = 110
        ' The chart image is anchored at row 5. The next block starts at the fixed row 30, which
        ' leaves room for the picture.
        sheet(5, 0).Value = New XLS.Picture(chart.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [广告投放10强行业] ..."
        Application.DoEvents()
        ' The top 10 industries by estimated fee, leaving out the catch-all 其它行业.
        filString = "select top 10 一级行业,Round(sum(面积)/840,2) as 占版数,Round(sum(推算费用)/10000,2) as 推算费用 from YS_广告数据 where 一级行业<>'其它行业' and " & filtr & " group by 一级行业 order by 推算费用 Desc"
        dtb.Fill(filString, "cx", True)
        sheetRow = 30
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图2  广告投放量最高的前10个行业"
        sheet(sheetRow, 0).Style = style_title2
        chart2 = New ChartBuilder
        chart2.DataSource = "电子报告_Table1"
        chart2.ChartType = ChartTypeEnum.Bar
        chart2.ChartType2 = ChartTypeEnum.XYPlot
        chart2.VisualEffect = True
        chart2.AxisX.AnnoRotation = -25
        chart2.SeriesList.Clear()
        Series = chart2.SeriesList.Add()
        Series.X.DataField = "一级行业"
        Series.Y.DataField = "推算费用"
        Series = chart2.SeriesList2.Add()
        Series.X.DataField = "一级行业"
        Series.Y.DataField = "占版数"
        chart2.AxisY.Text = "广告推算额(万元)"
        chart2.AxisY2.Text = "广告占版数"
        chart2.PrintWidth = 162
        chart2.PrintHeight = 110
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart2.GetImage())
        ' Two charts fit on each page. The break goes 25 rows below the second chart's title, and
        ' the next title follows on the row after the break.
        sheetRow = sheetRow + 25
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [地市级党报排名] ..."
        Application.DoEvents()
        ' Subquery A gives the fee total for each region, and B gives each media's total within
        ' its region.
        filString = "(select 区域,sum(推算费用) as A From Ys_广告数据 where " & filtr & " group by 区域) A,"
        Filtr1 = "(select 区域,媒体名称,sum(推算费用) as B From Ys_广告数据 where " & filtr & " group by 区域,媒体名称) B"
        ' 占 is a media's share of its own region's total, as a percentage to two places. For
        ' example, 30 out of a regional 120 gives 25. One fill feeds charts 3 to 10, each of which
        ' picks its rows with its own DataFilter.
        Filtr2 = "select B.区域,B.媒体名称,Round(B/10000,2) as 推算费用,Round(B/A*100,2) as 占 from " & filString & Filtr1 & " where A.区域=B.区域 order by B Desc"
        dtb.Fill(Filtr2, "cx", True)
        sheetRow = sheetRow + 1
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图3  地市级党报广告收入排名"
        sheet(sheetRow, 0).Style = style_title2
        chart3 = New ChartBuilder
        chart3.DataSource = "电子报告_Table1"
        ' Charts 3 and 4 each keep a fixed list of six media names and plot one bar per media. A
        ' media with rows in several regions gives several bars.
        chart3.DataFilter = "媒体名称='东莞日报' or 媒体名称='佛山日报' or 媒体名称='中山日报' or 媒体名称='惠州日报' or 媒体名称='江门日报' or 媒体名称='珠海特区报'"
        chart3.ChartType = ChartTypeEnum.Bar
        chart3.ChartType2 = ChartTypeEnum.XYPlot
        chart3.VisualEffect = True
        chart3.AxisX.AnnoRotation = -25
        chart3.SeriesList.Clear()
        Series = chart3.SeriesList.Add()
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "推算费用"
        Series = chart3.SeriesList2.Add()
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "占"
        chart3.AxisY.Text = "广告推算额(万元)"
        chart3.AxisY2.Text = "在当地占份额%"
        chart3.PrintWidth = 162
        chart3.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart3.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [地市级都市报排名] ..."
        Application.DoEvents()
        ' The usual layout for a pair of charts: the title row, the chart on the next row, 29 rows
        ' down to the second title, then 28 rows down to the page break.
        sheetRow = sheetRow + 29
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图4  地市级都市报广告收入排名"
        sheet(sheetRow, 0).Style = style_title2
        chart4 = New ChartBuilder
        chart4.DataSource = "电子报告_Table1"
        chart4.DataFilter = "媒体名称='东莞时报' or 媒体名称='珠江商报' or 媒体名称='珠江时报' or 媒体名称='东江时报' or 媒体名称='中山商报' or 媒体名称='珠江晚报'"
        chart4.ChartType = ChartTypeEnum.Bar
        chart4.ChartType2 = ChartTypeEnum.XYPlot
        chart4.VisualEffect = True
        chart4.AxisX.AnnoRotation = -25
        chart4.SeriesList.Clear()
        Series = chart4.SeriesList.Add()
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "推算费用"
        Series = chart4.SeriesList2.Add()
        Series.X.DataField = "媒体名称"
        Series.Y.DataField = "占"
        chart4.AxisY.Text = "广告推算额(万元)"
        chart4.AxisY2.Text = "在当地占份额%"
        chart4.PrintWidth = 162
        chart4.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart4.GetImage())
        sheetRow = sheetRow + 28
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [广州日报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 1
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图5  广州日报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart5 = New ChartBuilder
        chart5.DataSource = "电子报告_Table1"
        ' From here to chart 10, each chart keeps one media and uses 区域 as its X field, so each
        ' bar is that media's fee in one region alongside its local share.
        chart5.DataFilter = "媒体名称='广州日报'"
        chart5.ChartType = ChartTypeEnum.Bar
        chart5.ChartType2 = ChartTypeEnum.XYPlot
        chart5.VisualEffect = True
        chart5.AxisX.AnnoRotation = -25
        chart5.SeriesList.Clear()
        Series = chart5.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart5.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart5.AxisY.Text = "广告推算额(万元)"
        chart5.AxisY2.Text = "在当地占份额%"
        chart5.PrintWidth = 162
        chart5.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart5.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [南方都市报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 29
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图6  南方都市报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart6 = New ChartBuilder
        chart6.DataSource = "电子报告_Table1"
        chart6.DataFilter = "媒体名称='南方都市报'"
        chart6.ChartType = ChartTypeEnum.Bar
        chart6.ChartType2 = ChartTypeEnum.XYPlot
        chart6.VisualEffect = True
        chart6.AxisX.AnnoRotation = -25
        chart6.SeriesList.Clear()
        Series = chart6.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart6.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart6.AxisY.Text = "广告推算额(万元)"
        chart6.AxisY2.Text = "在当地占份额%"
        chart6.PrintWidth = 162
        chart6.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart6.GetImage())
        sheetRow = sheetRow + 28
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [羊城晚报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 1
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图7  羊城晚报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart7 = New ChartBuilder
        chart7.DataSource = "电子报告_Table1"
        chart7.DataFilter = "媒体名称='羊城晚报'"
        chart7.ChartType = ChartTypeEnum.Bar
        chart7.ChartType2 = ChartTypeEnum.XYPlot
        chart7.VisualEffect = True
        chart7.AxisX.AnnoRotation = -25
        chart7.SeriesList.Clear()
        Series = chart7.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart7.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart7.AxisY.Text = "广告推算额(万元)"
        chart7.AxisY2.Text = "在当地占份额%"
        chart7.PrintWidth = 162
        chart7.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart7.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [南方日报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 29
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图8  南方日报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart8 = New ChartBuilder
        chart8.DataSource = "电子报告_Table1"
        chart8.DataFilter = "媒体名称='南方日报'"
        chart8.ChartType = ChartTypeEnum.Bar
        chart8.ChartType2 = ChartTypeEnum.XYPlot
        chart8.VisualEffect = True
        chart8.AxisX.AnnoRotation = -25
        chart8.SeriesList.Clear()
        Series = chart8.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart8.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart8.AxisY.Text = "广告推算额(万元)"
        chart8.AxisY2.Text = "在当地占份额%"
        chart8.PrintWidth = 162
        chart8.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart8.GetImage())
        sheetRow = sheetRow + 28
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [新快报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 1
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图9  新快报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart9 = New ChartBuilder
        chart9.DataSource = "电子报告_Table1"
        chart9.DataFilter = "媒体名称='新快报'"
        chart9.ChartType = ChartTypeEnum.Bar
        chart9.ChartType2 = ChartTypeEnum.XYPlot
        chart9.VisualEffect = True
        chart9.AxisX.AnnoRotation = -25
        chart9.SeriesList.Clear()
        Series = chart9.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart9.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart9.AxisY.Text = "广告推算额(万元)"
        chart9.AxisY2.Text = "在当地占份额%"
        chart9.PrintWidth = 162
        chart9.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart9.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [信息时报各地排名] ..."
        Application.DoEvents()
        sheetRow = sheetRow + 29
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图10  信息时报各地广告竞争力分析"
        sheet(sheetRow, 0).Style = style_title2
        chart10 = New ChartBuilder
        chart10.DataSource = "电子报告_Table1"
        chart10.DataFilter = "媒体名称='信息时报'"
        chart10.ChartType = ChartTypeEnum.Bar
        chart10.ChartType2 = ChartTypeEnum.XYPlot
        chart10.VisualEffect = True
        chart10.AxisX.AnnoRotation = -25
        chart10.SeriesList.Clear()
        Series = chart10.SeriesList.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "推算费用"
        Series = chart10.SeriesList2.Add()
        Series.X.DataField = "区域"
        Series.Y.DataField = "占"
        chart10.AxisY.Text = "广告推算额(万元)"
        chart10.AxisY2.Text = "在当地占份额%"
        chart10.PrintWidth = 162
        chart10.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart10.GetImage())
        sheetRow = sheetRow + 28
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [房地产投放媒体] ..."
        Application.DoEvents()
        ' The top 10 media by estimated fee within the 房地产 industry for the period.
        filString = "select top 10 媒体名称,sum(推算费用) as 推算费用 from ys_广告数据 where 一级行业='房地产' and " & filtr & " group by 媒体名称 order by 推算费用 Desc"
        dtb.Fill(filString, "cx", True)
        ' total is the sum over these ten rows only, so the slice labels show shares among the ten
        ' listed media. When the fill returns no rows, total is left as it was and the loop adds
        ' no slices.
        If dtb.Rows.Count > 0 Then total = dtb.DataTable.Compute("sum(推算费用)")
        sheetRow = sheetRow + 1
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图11  房地产行业投放广告最多的前10位媒体"
        sheet(sheetRow, 0).Style = style_title2
        chart11 = New ChartBuilder
        chart11.VisualEffect = True
        chart11.SeriesList.Clear()
        chart11.ChartType = ChartTypeEnum.Pie
        ' Each row becomes its own single-point series, so every media is a separate pie slice
        ' with its own label. For example, 50 out of a total of 200 is labelled 25.00%.
        For Each r As Row In dtb.Rows
            Series = chart11.SeriesList.Add()
            Series.Length = 1
            Series.Y(0) = r("推算费用")
            Series.DataLabelVisible = True
            Series.DataLabelText = "  " & r("媒体名称") & " " & Format(r("推算费用") / total, "Percent")
            Series.DataLabelCompass = CType(9, LabelCompassEnum)
        Next
        chart11.PrintWidth = 162
        chart11.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart11.GetImage())

        e.Form.Controls("Label4").Text = "正在生成 [汽车投放媒体] ..."
        Application.DoEvents()
        ' Same as chart 11 for the 汽车 industry. It reuses dtb and overwrites the rows that chart
        ' 11 has already rendered.
        filString = "select top 10 媒体名称,sum(推算费用) as 推算费用 from ys_广告数据 where 一级行业='汽车' and " & filtr & " group by 媒体名称 order by 推算费用 Desc"
        dtb.Fill(filString, "cx", True)
        If dtb.Rows.Count > 0 Then total = dtb.DataTable.Compute("sum(推算费用)")
        sheetRow = sheetRow + 29
        sheet.MergeCell(sheetRow, 0, 1, 9)
        sheet(sheetRow, 0).Value = "图12  汽车行业投放广告最多的前10位媒体"
        sheet(sheetRow, 0).Style = style_title2
        chart12 = New ChartBuilder
        chart12.VisualEffect = True
        chart12.SeriesList.Clear()
        chart12.ChartType = ChartTypeEnum.Pie
        For Each r As Row In dtb.Rows
            Series = chart12.SeriesList.Add()
            Series.Length = 1
            Series.Y(0) = r("推算费用")
            Series.DataLabelVisible = True
            Series.DataLabelText = "  " & r("媒体名称") & " " & Format(r("推算费用") / total, "Percent")
            Series.DataLabelCompass = CType(9, LabelCompassEnum)
        Next
        chart12.PrintWidth = 162
        chart12.PrintHeight = 118
        sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart12.GetImage())
        sheetRow = sheetRow + 28
        sheet.Rows(sheetRow).PageBreak = True

        e.Form.Controls("Label4").Text = "正在生成 [叠版统计数据] ..."
        Application.DoEvents()
        ' This refills Table1 with the columns A1 to A12 that each region's 表1 reads. A3 is the
        ' number of distinct issue dates, and A4 is whole pages per issue. For example, 48 pages
        ' over 12 dates gives 4.
        filString = "select A.媒体名称 as A1,A.区域 as A2,B as A3,Case When A>0 and B>0 Then Round(A/B,0) Else Null End as A4,"
        ' A5 is ad pages (ad area / 840) and A6 is ad area over total page area. A7 and A8 are
        ' list and estimated fees in units of 10,000.
        Filtr1 = "E as A5,Case When F>0 and C>0 Then Round(F/C,4) Else Null End as A6,Round(G/10000,2) as A7,Round(H/10000,2) as A8,"
        ' A9 and A10 divide the fees by total page area, and A11 and A12 divide them by ad area.
        ' Each Case returns Null instead of dividing when either side is not positive.
        Filtr2 = "Case when G>0 and C>0 Then Round(G/C,2) Else Null End as A9,Case when H>0 and C>0 Then Round(H/C,2) Else Null End as A10,Case when G>0 and F>0 Then Round(G/F,2) Else Null End as A11,Case when H>0 and F>0 Then Round(H/F,2) Else Null End as A12"
        ' Layout data is summed per region and media, then matched to the ad data on both media
        ' name and region.
        Filtr3 = " from (Select 区域,媒体名称,convert(int,sum(版数)) as A,count(distinct 日期) as B,sum(面积) as C from ys_版面数据 where " & filtr & " group by 区域,媒体名称) A,"
        fills = "(Select 区域,媒体名称,sum(广告条数) as D,Round(sum(面积)/840,2) as E,sum(面积) as F,sum(刊例费用) as G,sum(推算费用) as H from ys_广告数据 where " & filtr & " group by 区域,媒体名称) B where A.媒体名称=B.媒体名称 and A.区域=B.区域"
        Tables("电子报告_Table1").Fill(filString & Filtr1 & Filtr2 & Filtr3 & fills, "cx", True)

        e.Form.Controls("Label4").Text = "正在生成 [客户开发数据] ..."
        Application.DoEvents()
        ' From here on, filtr leaves out the placeholder brands and rows with no estimated fee, so
        ' only real paying clients are counted.
        filtr = "品牌<>'未监测' and 品牌<>'其它' and 品牌 <> '启事' and 推算费用>0 and " & filtr
        ' The 贡献率 columns are expression columns that divide a value by its matching total. Only
        ' the raw counts and sums are copied in, so 3 overlapping clients out of 12 shows 0.25.
        tb7 = New DataTableBuilder("tjb")
        tb7.AddDef("区域", GetType(String), 10)
        tb7.AddDef("媒体名称", GetType(String), 20)
        tb7.AddDef("行业类别", GetType(String), 50)
        tb7.AddDef("客户总量_客户数", GetType(Integer))
        tb7.AddDef("客户总量_占版数", GetType(Double))
        tb7.AddDef("客户总量_广告额", GetType(Double))
        tb7.AddDef("重叠客户_客户数_值", GetType(Integer))
        tb7.AddDef("重叠客户_客户数_贡献率", GetType(Double), "[重叠客户_客户数_值]/[客户总量_客户数]")
        tb7.AddDef("重叠客户_占版数_值", GetType(Double))
        tb7.AddDef("重叠客户_占版数_贡献率", GetType(Double), "[重叠客户_占版数_值]/[客户总量_占版数]")
        tb7.AddDef("重叠客户_广告额_值", GetType(Double))
        tb7.AddDef("重叠客户_广告额_贡献率", GetType(Double), "[重叠客户_广告额_值]/[客户总量_广告额]")
        tb7.AddDef("独家客户_客户数_值", GetType(Integer))
        tb7.AddDef("独家客户_客户数_贡献率", GetType(Double), "[独家客户_客户数_值]/[客户总量_客户数]")
        tb7.AddDef("独家客户_占版数_值", GetType(Double))
        tb7.AddDef("独家客户_占版数_贡献率", GetType(Double), "[独家客户_占版数_值]/[客户总量_占版数]")
        tb7.AddDef("独家客户_广告额_值", GetType(Double))
        tb7.AddDef("独家客户_广告额_贡献率", GetType(Double), "[独家客户_广告额_值]/[客户总量_广告额]")
        tb7.AddDef("缺少客户_客户数", GetType(Integer))
        tb7.AddDef("缺少客户_占版数", GetType(Double))
        tb7.AddDef("缺少客户_广告额", GetType(Double))
        Tables("电子报告_Table7").DataSource = tb7.BuildDataSource()
        dtb = Tables("电子报告_Table7")
        ' Redraw stays off while hundreds of rows are appended, and is switched back on once the
        ' loop ends.
        dtb.Redraw = False
        ' tblA totals each client (品牌) within each region, media and industry. 占版数 and the fees
        ' here are already in pages and units of 10,000.
        tblA = "(select 区域,媒体名称,一级行业,品牌 as 客户,sum(广告条数) as 广告条数,Round(sum(面积)/840,2) as 占版数,round(sum(刊例费用)/10000,2) as 刊例费用,round(sum(推算费用)/10000,2) as 推算费用 from YS_广告数据 where " & filtr & " group by 区域,媒体名称,一级行业,品牌) A"
        cmd = New SQLCommand
        cmd.ConnectionName = "cx"
        ' One pass runs for each region and media pair present in the filtered data.
        cmd.CommandText = "Select distinct 区域,媒体名称 from YS_广告数据 where " & filtr
        dt = cmd.ExecuteReader
        For Each dr As DataRow In dt.DataRows
            region = dr("区域")
            media = dr("媒体名称")
            ' Z holds this media's clients, and Y holds the same region's clients summed over all
            ' other media. The LEFT join keeps every Z row, so an empty Y means the client appears
            ' on no other media in that region.
            joinStr = "(SELECT * FROM " & tblA & " where 区域='" & region & "' and 媒体名称='" & media & "') Z LEFT OUTER JOIN (SELECT 一级行业,客户,sum(广告条数) as 广告条数,sum(占版数) as 占版数,sum(刊例费用) as 刊例费用,sum(推算费用) as 推算费用 FROM " & tblA & " WHERE 区域='" & region & "' and 媒体名称<>'" & media & "' group by 一级行业,客户) Y"
            sel1 = "select H.区域,H.媒体名称,H.一级行业 as 行业类别,convert(int,Z1) as 客户总量_客户数,convert(numeric(10,2),Z2) as 客户总量_占版数,convert(numeric(10,2),Z3) as 客户总量_广告额,"
            sel2 = "convert(int,A1) as 重叠客户_客户数_值,convert(numeric(10,2),A2) as 重叠客户_占版数_值,convert(numeric(10,2),A3) as 重叠客户_广告额_值,"
            sel3 = "convert(int,B1) as 独家客户_客户数_值,convert(numeric(10,2),B2) as 独家客户_占版数_值,convert(numeric(10,2),B3) as 独家客户_广告额_值,"
            sel4 = "convert(int,C1) as 缺少客户_客户数,convert(numeric(10,2),C2) as 缺少客户_占版数,convert(numeric(10,2),C3) as 缺少客户_广告额 from "
            ' H lists every industry found anywhere in the filtered data, so each pair gets a row
            ' for every industry. Industries with no clients get Null counts from the left joins.
            fromH = "(select distinct '" & region & "' as 区域,'" & media & "' as 媒体名称,一级行业 from YS_广告数据 where " & filtr & ") H left join "
            fromZ = "(select 一级行业,Count(客户) as Z1,sum(占版数) as Z2,Sum(推算费用) as Z3 from " & tblA & " where 区域='" & region & "' and 媒体名称='" & media & "' group by 一级行业) Z on H.一级行业=Z.一级行业 left join "
            ' A holds the overlapping clients: this media's clients who also advertise with
            ' another media in the same region.
            joinA = "(SELECT Z.一级行业,count(distinct Z.客户) AS A1,sum(Z.占版数) AS A2,sum(Z.推算费用) as A3 from (" & joinStr & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Y.客户 is not null and Y.一级行业 is not null GROUP BY Z.一级行业) A on H.一级行业=A.一级行业 left join "
            ' B holds the exclusive clients, those whose Y side is empty.
            joinB = "(SELECT Z.一级行业,count(distinct Z.客户) AS B1,sum(Z.占版数) AS B2,sum(Z.推算费用) as B3 from (" & joinStr & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Y.客户 is null and Y.一级行业 is null GROUP BY Z.一级行业) B on H.一级行业=B.一级行业 left join "
            ' Replacing LEFT with RIGHT keeps every Y row. Where Z is then empty, the client uses
            ' other media in the region but not this one, which gives the 缺少客户 columns. The swap
            ' works because the only LEFT in joinStr, as built here, is the join keyword.
            joinC = "(SELECT Y.一级行业,count(distinct Y.客户) AS C1,sum(Y.占版数) AS C2,sum(Y.推算费用) as C3 from (" & joinStr.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Z.客户 is null and Z.一级行业 is null GROUP BY Y.一级行业) C on H.一级行业=C.一级行业 order by 客户总量_客户数 desc"
            cmd.CommandText = sel1 & sel2 & sel3 & sel4 & fromH & fromZ & joinA & joinB & joinC
            dt2 = cmd.ExecuteReader
            strCols = {"区域", "媒体名称", "行业类别", "客户总量_客户数", "客户总量_占版数", "客户总量_广告额", "重叠客户_客户数_值", "重叠客户_占版数_值", "重叠客户_广告额_值", "独家客户_客户数_值", "独家客户_占版数_值", "独家客户_广告额_值", "缺少客户_客户数", "缺少客户_占版数", "缺少客户_广告额"}
            ' Result columns are copied by name. The 贡献率 columns recompute themselves from the
            ' copied values.
            For Each dr2 As DataRow In dt2.DataRows
                dtb.AddNew()
                newRow = dtb.Current
                For Each colName As String In strCols
                    newRow(colName) = dr2(colName)
                Next
            Next
            ' The 小计 row already carries this region and media, so it matches the Compute filter.
            ' Its own cell is still empty when each column is summed, so only the industry rows
            ' count. Charts 7 and 8 read these 小计 rows.
            dtb.AddNew()
            newRow = dtb.Current
            newRow("区域") = region
            newRow("媒体名称") = media
            newRow("行业类别") = "小计"
            For Each colName As String In strCols
                ' The three text columns are skipped because they were set above.
                If Not dtb.Cols(colName).DataCol.IsString Then
                    newRow(colName) = dtb.DataTable.Compute("sum(" & colName & ")", "区域='" & region & "' and 媒体名称='" & media & "'")
                End If
            Next
        Next
        dtb.Redraw = True

        e.Form.Controls("Label4").Text = "正在生成 [客户管理数据] ..."
        Application.DoEvents()
        ' datestr is the current period with the same client exclusions. datestr2 swaps in the
        ' comparison dates by text replacement, which relies on the date text matching exactly
        ' what was written here.
        datestr = "品牌<>'未监测' and 品牌<>'其它' and 品牌 <> '启事' and 推算费用>0 and 日期>='" & Stsdate & "' and 日期<='" & Etsdate & "'"
        datestr2 = datestr.Replace("日期>='" & Stsdate & "'", "日期>='" & Stsdate2 & "'").Replace("日期<='" & Etsdate & "'", "日期<='" & Etsdate2 & "'")
        tb8 = New DataTableBuilder("tjb")
        tb8.AddDef("区域", GetType(String), 10)
        tb8.AddDef("媒体名称", GetType(String), 20)
        tb8.AddDef("行业类别", GetType(String), 50)
        tb8.AddDef("客户总量_客户数", GetType(Integer))
        tb8.AddDef("客户总量_占版数", GetType(Double))
        tb8.AddDef("客户总量_广告额", GetType(Double))
        tb8.AddDef("稳定客户_客户数_值", GetType(Integer))
        tb8.AddDef("稳定客户_客户数_贡献率", GetType(Double), "[稳定客户_客户数_值]/[客户总量_客户数]")
        tb8.AddDef("稳定客户_占版数_值", GetType(Double))
        tb8.AddDef("稳定客户_占版数_贡献率", GetType(Double), "[稳定客户_占版数_值]/[客户总量_占版数]")
        tb8.AddDef("稳定客户_广告额_值", GetType(Double))
        tb8.AddDef("稳定客户_广告额_贡献率", GetType(Double), "[稳定客户_广告额_值]/[客户总量_广告额]")
        tb8.AddDef("新增客户_客户数_值", GetType(Integer))
        tb8.AddDef("新增客户_客户数_贡献率", GetType(Double), "[新增客户_客户数_值]/[客户总量_客户数]")
        tb8.AddDef("新增客户_占版数_值", GetType(Double))
        tb8.AddDef("新增客户_占版数_贡献率", GetType(Double), "[新增客户_占版数_值]/[客户总量_占版数]")
        tb8.AddDef("新增客户_广告额_值", GetType(Double))
        tb8.AddDef("新增客户_广告额_贡献率", GetType(Double), "[新增客户_广告额_值]/[客户总量_广告额]")
        tb8.AddDef("流失客户_客户数", GetType(Integer))
        tb8.AddDef("流失客户_转投客户_客户数", GetType(Integer))
        ' IIF yields Null instead of dividing when there are no lost clients.
        tb8.AddDef("流失客户_转投客户_占比例", GetType(Double), "IIF([流失客户_客户数]>0,[流失客户_转投客户_客户数]/[流失客户_客户数],Null)")
        tb8.AddDef("流失客户_自然流失客户_客户数", GetType(Integer))
        tb8.AddDef("流失客户_自然流失客户_占比例", GetType(Double), "IIF([流失客户_客户数]>0,[流失客户_自然流失客户_客户数]/[流失客户_客户数],Null)")
        Tables("电子报告_Table8").DataSource = tb8.BuildDataSource()
        dtb = Tables("电子报告_Table8")
        dtb.Redraw = False
        ' tblB totals clients for the current period, and tblB2 is the same query over the
        ' comparison period.
        tblB = "(select 区域,媒体名称,一级行业,品牌 as 客户,sum(广告条数) as 广告条数,Round(sum(面积)/840,2) as 占版数,round(sum(刊例费用)/10000,2) as 刊例费用,round(sum(推算费用)/10000,2) as 推算费用 from YS_广告数据 where " & datestr & " group by 区域,媒体名称,一级行业,品牌) A"
        tblB2 = tblB.Replace(datestr, datestr2)
        cmd.CommandText = "Select distinct 区域,媒体名称 from YS_广告数据 where " & datestr
        dt = cmd.ExecuteReader
        For Each dr As DataRow In dt.DataRows
            region = dr("区域")
            media = dr("媒体名称")
            ' Z holds this media's clients in the current period, and Y holds the same media's
            ' clients in the comparison period. Z with Y gives stable clients, and Z without Y
            ' gives new clients.
            joinStr = "(SELECT * FROM " & tblB & " where 区域='" & region & "' and 媒体名称='" & media & "') Z LEFT OUTER JOIN (SELECT * FROM " & tblB2 & " WHERE 区域='" & region & "' and 媒体名称='" & media & "') Y"
            sel1 = "select H.区域,H.媒体名称,H.一级行业 as 行业类别,convert(int,Z1) as 客户总量_客户数,convert(numeric(10,2),Z2) as 客户总量_占版数,convert(numeric(10,2),Z3) as 客户总量_广告额,"
            sel2 = "convert(int,A1) as 稳定客户_客户数_值,convert(numeric(10,2),A2) as 稳定客户_占版数_值,convert(numeric(10,2),A3) as 稳定客户_广告额_值,"
            sel3 = "convert(int,B1) as 新增客户_客户数_值,convert(numeric(10,2),B2) as 新增客户_占版数_值,convert(numeric(10,2),B3) as 新增客户_广告额_值,"
            sel4 = "convert(int,C1) as 流失客户_客户数,convert(int,D1) as 流失客户_转投客户_客户数,convert(int,C1-D1) as 流失客户_自然流失客户_客户数 from "
            ' Industries are taken from either period, so an industry that only had lost clients
            ' still gets a row.
            fromH = "(select distinct '" & region & "' as 区域,'" & media & "' as 媒体名称,一级行业 from YS_广告数据 where (" & datestr & ") or (" & datestr2 & ")) H left join "
            fromZ = "(select 一级行业,Count(客户) as Z1,sum(占版数) as Z2,Sum(推算费用) as Z3 from " & tblB & " where 区域='" & region & "' and 媒体名称='" & media & "' group by 一级行业) Z on H.一级行业=Z.一级行业 left join "
            joinA = "(SELECT Z.一级行业,count(distinct Z.客户) AS A1,sum(Z.占版数) AS A2,sum(Z.推算费用) as A3 from (" & joinStr & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Y.客户 is not null and Y.一级行业 is not null GROUP BY Z.一级行业) A on H.一级行业=A.一级行业 left join "
            joinB = "(SELECT Z.一级行业,count(distinct Z.客户) AS B1,sum(Z.占版数) AS B2,sum(Z.推算费用) as B3 from (" & joinStr & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Y.客户 is null and Y.一级行业 is null GROUP BY Z.一级行业) B on H.一级行业=B.一级行业 left join "
            ' After the swap to RIGHT, comparison-period clients with no current match are the
            ' lost clients, counted as C1.
            joinC = "(SELECT Y.一级行业,count(distinct Y.客户) AS C1 from (" & joinStr.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Z.客户 is null and Z.一级行业 is null GROUP BY Y.一级行业) C on H.一级行业=C.一级行业 left join "
            ' D1 counts the lost clients that appear on a different media of the same region in
            ' the current period. 自然流失 is C1 - D1, so 5 lost clients with 2 found elsewhere gives
            ' 3.
            joinD = "(SELECT A.一级行业,count(distinct B.客户) AS D1 from ((select Y.一级行业 as 一级行业,Y.客户 as 客户 from (" & joinStr.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.一级行业=Y.一级行业) where Z.客户 is null and Z.一级行业 is null) A LEFT OUTER JOIN (SELECT * FROM " & tblB & " where 区域='" & region & "' and 媒体名称<>'" & media & "') B ON A.客户=B.客户 AND A.一级行业=B.一级行业) where B.客户 is not null and B.一级行业 is not null GROUP BY A.一级行业) D on H.一级行业=D.一级行业 order by 客户总量_客户数 desc"
            cmd.CommandText = sel1 & sel2 & sel3 & sel4 & fromH & fromZ & joinA & joinB & joinC & joinD
            dt2 = cmd.ExecuteReader
            strCols = {"区域", "媒体名称", "行业类别", "客户总量_客户数", "客户总量_占版数", "客户总量_广告额", "稳定客户_客户数_值", "稳定客户_占版数_值", "稳定客户_广告额_值", "新增客户_客户数_值", "新增客户_占版数_值", "新增客户_广告额_值", "流失客户_客户数", "流失客户_转投客户_客户数", "流失客户_自然流失客户_客户数"}
            For Each dr2 As DataRow In dt2.DataRows
                dtb.AddNew()
                newRow = dtb.Current
                For Each colName As String In strCols
                    newRow(colName) = dr2(colName)
                Next
            Next
            dtb.AddNew()
            newRow = dtb.Current
            newRow("区域") = region
            newRow("媒体名称") = media
            newRow("行业类别") = "小计"
            For Each colName As String In strCols
                If Not dtb.Cols(colName).DataCol.IsString Then
                    newRow(colName) = dtb.DataTable.Compute("sum(" & colName & ")", "区域='" & region & "' and 媒体名称='" & media & "'")
                End If
            Next
        Next
        dtb.Redraw = True

        ' Each region becomes one section of the report. Its index picks the section ordinal in
        ' the Select Case below, so a tenth region would also need a tenth Case.
        Dim regions As String() = {"广州", "深圳", "东莞", "佛山", "中山", "惠州", "珠海", "江门", "顺德"}

        For di As Integer = 0 To regions.Length - 1
            e.Form.Controls("Label4").Text = "正在生成 [" & regions(di) & "篇] ..."
            Application.DoEvents()
            Select Case di

                Case 0
                    ss = "第一部分"

                Case 1
                    ss = "第二部分"

                Case 2
                    ss = "第三部分"

                Case 3
                    ss = "第四部分"

                Case 4
                    ss = "第五部分"

                Case 5
                    ss = "第六部分"

                Case 6
                    ss = "第七部分"

                Case 7
                    ss = "第八部分"

                Case 8
                    ss = "第九部分"

            End Select
            sheetRow = sheetRow + 1
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = ss & "  " & regions(di) & "篇"
            sheet(sheetRow, 0).Style = style_title1
            '同期条件
            datestr = "[日期]>='" & Stsdate & "' and [日期]<='" & Etsdate & "' and 区域='" & regions(di) & "'"
            datestr2 = "[日期]>='" & Stsdate2 & "' and [日期]<='" & Etsdate2 & "' and 区域='" & regions(di) & "'"
            datestr3 = "[日期]>='" & Stsdate3 & "' and [日期]<='" & Etsdate3 & "' and 区域='" & regions(di) & "'"

            sheetRow = sheetRow + 2
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表1  广告占版及含金量分析"
            sheet(sheetRow, 0).Style = style_title2
            '写入媒体
            TB1 = Tables("电子报告_Table1")
            ' Table1 still holds the A1 to A12 data filled earlier. The filter keeps this region's
            ' media, and sorting by A6 puts the highest ad-page share first.
            TB1.Filter = "A2='" & regions(di) & "'"
            TB1.Sort = "A6 Desc"

            colStr = {"A1", "A1", "A1", "A3", "A4", "A5", "A6", "A10", "A12"}
            ' The header takes two rows. RowC holds group headings merged over pairs of columns,
            ' and RowN holds the sub-headings beneath them.
            RowC = {"媒体名称", "", "", "总版数", "", "广告版数", "", "含金量(元/平方厘米)", ""}
            RowN = {"媒体名称", "", "", "出版期数", "期均版数", "占版数", "占版率", "全部版面", "广告版面"}
            sheetRow = sheetRow + 2 '加2
            sheet.MergeCell(sheetRow, 3, 1, 2)
            sheet.MergeCell(sheetRow, 5, 1, 2)
            sheet.MergeCell(sheetRow, 7, 1, 2)
            ' The 媒体名称 header spans two rows and three columns.
            sheet.MergeCell(sheetRow, 0, 2, 3)
            sheet.Rows(sheetRow).Height = 22
            sheet.Rows(sheetRow + 1).Height = 22
            For i As Integer = 0 To RowC.Length - 1
                sheet(sheetRow, i).Value = RowC(i)
                sheet(sheetRow, i).Style = style_Normal
                sheet(sheetRow + 1, i).Value = RowN(i)
                sheet(sheetRow + 1, i).Style = style_Normal
            Next
            sheetRow = sheetRow + 1
            RibbonMenu.StatusBar.ProgressBar.Maximum = TB1.Rows.Count
            For CountN As Integer = 0 To TB1.Rows.Count - 1
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                For I As Integer = 0 To colStr.Length - 1
                    sheet(sheetRow, I).Value = TB1.Rows(CountN)(colStr(I))
                    ' A6 is shown as a percentage, non-integer numbers with two decimals, and
                    ' everything else with StyleL.
                    If colStr(I) = "A6" Then
                        sheet(sheetRow, I).Style = style_Sin_Number
                    ElseIf TB1.Cols(colStr(I)).DataCol.IsNumeric And TB1.Cols(colStr(I)).DataCol.DataType.Name <> "Int32" Then
                        sheet(sheetRow, I).Style = style_Sin_Complex
                    Else
                        sheet(sheetRow, I).Style = StyleL
                    End If
                    ' Numeric zeros are written first and then cleared, so the sheet shows empty
                    ' cells instead of 0.
                    If TB1.Cols(colStr(I)).DataCol.IsNumeric = True Then
                        If TB1.Rows(CountN)(colStr(I)) = 0 Then
                            sheet(sheetRow, I).Value = Nothing
                        End If
                    End If
                Next
                sheet.MergeCell(sheetRow, 0, 1, 3)
            Next

            chart = New ChartBuilder
            chart.DataSource = "电子报告_Table1"
            ' Reusing the table's filter makes the chart plot exactly the rows just written. A8,
            ' the estimated fee in units of 10,000, is drawn as bars against A6.
            chart.DataFilter = TB1.Filter
            chart.ChartType = ChartTypeEnum.Bar
            chart.ChartType2 = ChartTypeEnum.XYPlot
            chart.VisualEffect = True
            chart.AxisX.AnnoRotation = -25
            chart.SeriesList.Clear()
            Series = chart.SeriesList.Add()
            Series.X.DataField = "A1"
            Series.Y.DataField = "A8"
            Series = chart.SeriesList2.Add()
            Series.X.DataField = "A1"
            Series.Y.DataField = "A6"
            chart.AxisY.Text = "广告推算额(万元)"
            chart.AxisY2.Text = "广告占版率"
            chart.PrintWidth = 162
            chart.PrintHeight = 118
            sheetRow = sheetRow + 2
            sheet(sheetRow, 0).Value = New XLS.Picture(chart.GetImage())
            ' The page break sits 25 rows below the chart anchor. The next block starts 27 rows
            ' after the anchor, just past the break.
            sheet.Rows(sheetRow + 25).PageBreak = True

            '报告第二部分
            sheetRow = sheetRow + 27
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表2  媒体广告总量分析"
            sheet(sheetRow, 0).Style = style_title2
            ' Groups the ad data by date segment and media. GroupProportion, SamePeriodGrowth and
            ' CircleGrowth add the columns with the suffixes gpr, stp and cle, which the headers
            ' below label 占总体, 同比 and 环比.
            gtb = New SQLGroupTableBuilder("tjb", "YS_广告数据")
            gtb.ConnectionName = "cx"
            '写入条件
            If cyc <> 0 And cyc <> 2 And cyc <> 11 Then
                gtb.Filter = "(" & datestr & ") or (" & datestr3 & ")"
            Else
                gtb.Filter = "(" & datestr & ") or (" & datestr2 & ") or (" & datestr3 & ")"
            End If
            '第一选择
            If cyc = 0 Then
                gtb.Groups.AddDef("日期", DateGroupEnum.Year, "年")
                gtb.Groups.AddDef("日期", DateGroupEnum.Month, "段")
            ElseIf cyc = 2 Then
                gtb.Groups.AddDef("日期", DateGroupEnum.Year, "年")
                gtb.Groups.AddDef("日期", DateGroupEnum.Quarter, "段")
            Else
                gtb.Groups.AddDef("日期", DateGroupEnum.Year, "年")
            End If
            gtb.Groups.AddDef("媒体名称")
            gtb.Totals.AddExp("占版数", "Round([面积]/840,2)")
            gtb.Totals.AddExp("广告额", "Round([推算费用]/10000,2)")
            gtb.GroupProportion = True
            gtb.SamePeriodGrowth = True
            gtb.CircleGrowth = True
            TB2 = Tables("电子报告_Table2")
            TB2.DataSource = gtb.BuildDataSource()
            ' Only the segment that contains Stsdate is shown. The earlier segments built from the
            ' wider filter serve as the base for the growth columns. For example, a start in May
            ' with cyc 0 keeps 段=5.
            If cyc = 0 Then
                TB2.Filter = "年=" & Stsdate.Year & " and 段=" & Stsdate.Month
            ElseIf cyc = 2 Then
                TB2.Filter = "年=" & Stsdate.Year & " and 段=" & DatePart("q", Stsdate)
            Else
                TB2.Filter = "年=" & Stsdate.Year
            End If

            TB2.Sort = "广告额 Desc"
            colStr = {"媒体名称", "占版数", "占版数段gpr", "占版数cle", "占版数stp", "广告额", "广告额段gpr", "广告额cle", "广告额stp"}
            RowC = {"媒体名称", "占版数", "", "", "", "广告额", "", "", ""}
            RowN = {"", "占版数", "占总体", "环比", "同比", "万元", "占总体", "环比", "同比"}
            ' In the yearly layout there are seven columns, and the cle column is labelled 同比
            ' because the previous segment is the previous year.
            If cyc <> 0 And cyc <> 2 Then
                colStr = {"媒体名称", "占版数", "占版数年gpr", "占版数cle", "广告额", "广告额年gpr", "广告额cle"}
                RowC = {"媒体名称", "占版数", "", "", "广告额", "", ""}
                RowN = {"", "占版数", "占总体", "同比", "万元", "占总体", "同比"}
            End If
            sheetRow = sheetRow + 2
            ' The group headings span four columns each in the month and quarter layout, or three
            ' each in the yearly layout.
            If cyc = 0 Or cyc = 2 Then
                sheet.MergeCell(sheetRow, 1, 1, 4)
                sheet.MergeCell(sheetRow, 5, 1, 4)
            Else
                sheet.MergeCell(sheetRow, 1, 1, 3)
                sheet.MergeCell(sheetRow, 4, 1, 3)
            End If
            sheet.MergeCell(sheetRow, 0, 2, 1)
            sheet.Rows(sheetRow).Height = 22
            sheet.Rows(sheetRow + 1).Height = 22
            For i As Integer = 0 To RowC.Length - 1
                sheet(sheetRow, i).Value = RowC(i)
                sheet(sheetRow, i).Style = style_Normal
                sheet(sheetRow + 1, i).Value = RowN(i)
                sheet(sheetRow + 1, i).Style = style_Normal
            Next
            sheetRow = sheetRow + 1
            For CountN As Integer = 0 To TB2.Rows.Count - 1
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                For I As Integer = 0 To colStr.Length - 1
                    sheet(sheetRow, I).Style = StyleL
                    sheet(sheetRow, I).Value = TB2.Rows(CountN)(colStr(I))
                    ' Share and growth columns use the percentage style.
                    If colStr(I).Contains("gpr") = True Or colStr(I).Contains("cle") = True Or colStr(I).Contains("stp") = True Then
                        sheet(sheetRow, I).Style = style_Sin_Number
                    ElseIf TB2.Cols(colStr(I)).DataCol.IsNumeric And TB2.Cols(colStr(I)).DataCol.DataType.Name <> "Int32" Then
                        sheet(sheetRow, I).Style = style_Sin_Complex
                    Else
                        sheet(sheetRow, I).Style = StyleL
                    End If
                    If TB2.Cols(colStr(I)).DataCol.IsNumeric = True Then
                        If TB2.Rows(CountN)(colStr(I)) = 0 Then
                            sheet(sheetRow, I).Value = Nothing
                        End If
                    End If
                Next
            Next

            chart2 = New ChartBuilder
            chart2.DataSource = "电子报告_Table2"
            chart2.DataFilter = TB2.Filter
            chart2.ChartType = ChartTypeEnum.Bar
            chart2.ChartType2 = ChartTypeEnum.XYPlot
            chart2.VisualEffect = True
            chart2.AxisX.AnnoRotation = -25
            chart2.SeriesList.Clear()
            chart2.SeriesList2.Clear()
            Series = chart2.SeriesList.Add()
            Series.X.DataField = "媒体名称"
            Series.Y.DataField = "广告额"
            Series = chart2.SeriesList2.Add()
            Series.X.DataField = "媒体名称"
            Series.Y.DataField = "占版数"
            chart2.AxisY.Text = "广告额(万元)"
            chart2.AxisY2.Text = "占版数"
            chart2.PrintWidth = 162
            chart2.PrintHeight = 118
            sheetRow = sheetRow + 2
            sheet(sheetRow, 0).Value = New XLS.Picture(chart2.GetImage())
            sheet.Rows(sheetRow + 25).PageBreak = True

            '到第三个表
            sheetRow = sheetRow + 27
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表3  行业广告在各媒体的投放版数分析"
            sheet(sheetRow, 0).Style = style_title2
            ' A cross table with industries as rows and media as columns, summing 占版数.
            ' HorizontalTotal adds the 合计 column used for sorting. For the region 深圳, one fixed
            ' media name is left out.
            ctb = New SQlCrossTableBuilder("tjb", "YS_广告数据")
            ctb.ConnectionName = "cx"
            '写入条件
            ctb.Filter = datestr & IIf(regions(di) = "深圳", " and 媒体名称<>'新快报'", "")
            '行
            ctb.HGroups.AddDef("一级行业")
            '列
            ctb.VGroups.AddDef("媒体名称")
            '自定义计算字段
            ctb.Totals.AddExp("占版数", "Round([面积]/840,2)")
            '横行小计
            ctb.HorizontalTotal = True

            TB3 = Tables("电子报告_Table3")
            TB3.DataSource = ctb.BuildDataSource()
            TB3.Sort = "合计 Desc"
            TB3.Filter = "一级行业<>'其它行业'"
            ' The captions of all columns except 合计 are collected. The first caption is the
            ' industry column, and the rest are media.
            strb = ""
            For Each col As Col In TB3.Cols
                If col.Name <> "合计" Then strb = strb & "," & col.Caption
            Next
            strb = strb.Trim(",")
            colStr = strb.Split(",")
            sheetRow = sheetRow + 2
            sheet.Rows(sheetRow).Height = 22
            If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
            For i As Integer = 0 To 8
                sheet(sheetRow, i).Style = style_Normal
            Next
            For I As Integer = 0 To colStr.Length - 1
                If I = 0 Then
                    sheet(sheetRow, 0).Value = "行业类别"
                    sheet(sheetRow, 0).Style = style_Normal
                Else
                    sheet(sheetRow, I + 9 - colStr.Length).Value = colStr(I)
                    sheet(sheetRow, I + 9 - colStr.Length).Style = style_Normal
                End If
            Next

            For CountN As Integer = 0 To TB3.Rows.Count - 1
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
                For i As Integer = 0 To 8
                    sheet(sheetRow, i).Style = StyleL
                Next
                For I As Integer = 0 To colStr.Length - 1
                    ' The CtoN result is used as the column key for the caption, and that key is
                    ' what the row is read by.
                    strc = Functions.Execute("CtoN", TB3, colStr(I))
                    If I = 0 Then
                        sheet(sheetRow, 0).Value = TB3.Rows(CountN)(strc)
                    Else
                        sheet(sheetRow, I + 9 - colStr.Length).Value = TB3.Rows(CountN)(strc)
                        If TB3.Cols(strc).DataCol.IsNumeric = True Then
                            sheet(sheetRow, I + 9 - colStr.Length).Style = style_Sin_Complex
                            If TB3.Rows(CountN)(strc) = 0 Then
                                sheet(sheetRow, I + 9 - colStr.Length).Value = Nothing
                            End If
                        Else
                            sheet(sheetRow, I + 9 - colStr.Length).Style = StyleL
                        End If
                    End If
                Next
            Next

            chart3 = New ChartBuilder
            chart3.DataSource = "电子报告_Table3"
            chart3.DataFilter = TB3.Filter
            chart3.ChartType = ChartTypeEnum.Bar
            chart3.SeriesList.Clear()
            For Each tstr As String In colStr
                strc = Functions.Execute("CtoN", TB3, tstr)
                ' The industry column itself is skipped, so each remaining column becomes one
                ' series.
                If strc <> "一级行业" Then '内行名不能转换为列名,因此额外一个列名
                    Series = chart3.SeriesList.Add
                    Series.Text = tstr
                    Series.X.DataField = "一级行业"
                    Series.Y.DataField = strc
                    Series.Y.DataType = GetType(Double)

                End If
            Next
            ' Inverted, stacked bars give one horizontal bar per industry, split into a segment
            ' for each media.
            chart3.InVerted = True
            chart3.Stacked = True '堆叠
            chart3.LegendVisible = True
            chart3.LegendCompass = CompassEnum.East
            chart3.PrintWidth = 162
            chart3.PrintHeight = 100
            sheetRow = sheetRow + 1
            sheet(sheetRow, 0).Value = New XLS.Picture(chart3.GetImage())
            ' The chart anchor is one row below the table. The break comes 23 rows later, and the
            ' next title starts 24 rows later, just past it.
            sheet.Rows(sheetRow + 23).PageBreak = True

            sheetRow = sheetRow + 24
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表4  行业广告在各媒体的投放额分析(万元)"
            sheet(sheetRow, 0).Style = style_title2
            ' Same as 表3, but summing estimated fees in units of 10,000.
            ctb = New SQlCrossTableBuilder("tjb", "YS_广告数据")
            ctb.ConnectionName = "cx"
            '写入条件
            ctb.Filter = datestr & IIf(regions(di) = "深圳", " and 媒体名称<>'新快报'", "")
            '行
            ctb.HGroups.AddDef("一级行业")
            '列
            ctb.VGroups.AddDef("媒体名称")
            '自定义计算字段
            ctb.Totals.AddExp("广告额", "Round([推算费用]/10000,2)")
            '横行小计
            ctb.HorizontalTotal = True

            TB4 = Tables("电子报告_Table4")
            TB4.DataSource = ctb.BuildDataSource()
            TB4.Sort = "合计 Desc"
            TB4.Filter = "一级行业<>'其它行业'"
            strb = ""
            For Each col As Col In TB4.Cols
                If col.Name <> "合计" Then strb = strb & "," & col.Caption
            Next
            strb = strb.Trim(",")
            colStr = strb.Split(",")
            sheetRow = sheetRow + 2
            sheet.Rows(sheetRow).Height = 22
            If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
            For i As Integer = 0 To 8
                sheet(sheetRow, i).Style = style_Normal
            Next
            For I As Integer = 0 To colStr.Length - 1
                If I = 0 Then
                    sheet(sheetRow, 0).Value = "行业类别"
                    sheet(sheetRow, 0).Style = style_Normal
                Else
                    sheet(sheetRow, I + 9 - colStr.Length).Value = colStr(I)
                    sheet(sheetRow, I + 9 - colStr.Length).Style = style_Normal
                End If
            Next

            For CountN As Integer = 0 To TB4.Rows.Count - 1
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
                For i As Integer = 0 To 8
                    sheet(sheetRow, i).Style = StyleL
                Next
                For I As Integer = 0 To colStr.Length - 1
                    strc = Functions.Execute("CtoN", TB4, colStr(I))
                    If I = 0 Then
                        sheet(sheetRow, 0).Value = TB4.Rows(CountN)(strc)
                    Else
                        sheet(sheetRow, I + 9 - colStr.Length).Value = TB4.Rows(CountN)(strc)
                        If TB4.Cols(strc).DataCol.IsNumeric = True Then
                            sheet(sheetRow, I + 9 - colStr.Length).Style = style_Sin_Complex
                            If TB4.Rows(CountN)(strc) = 0 Then
                                sheet(sheetRow, I + 9 - colStr.Length).Value = Nothing
                            End If
                        Else
                            sheet(sheetRow, I + 9 - colStr.Length).Style = StyleL
                        End If
                    End If
                Next
            Next

            chart4 = New ChartBuilder
            chart4.DataSource = "电子报告_Table4"
            chart4.DataFilter = TB4.Filter
            chart4.ChartType = ChartTypeEnum.Bar
            chart4.SeriesList.Clear()
            For Each tstr As String In colStr
                strc = Functions.Execute("CtoN", TB4, tstr)
                If strc <> "一级行业" Then '内行名不能转换为列名,因此额外一个列名
                    Series = chart4.SeriesList.Add
                    Series.Text = tstr
                    Series.X.DataField = "一级行业"
                    Series.Y.DataField = strc
                    Series.Y.DataType = GetType(Double)

                End If
            Next
            chart4.InVerted = True
            chart4.Stacked = True '堆叠
            chart4.LegendVisible = True
            chart4.LegendCompass = CompassEnum.East
            chart4.PrintWidth = 162
            chart4.PrintHeight = 100
            sheetRow = sheetRow + 1
            sheet(sheetRow, 0).Value = New XLS.Picture(chart4.GetImage())
            sheet.Rows(sheetRow + 23).PageBreak = True
            '另一个表
            sheetRow = sheetRow + 24
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表5  前20名广告主在各媒体的投放版数分析"
            sheet(sheetRow, 0).Style = style_title2
            ' Same cross table by 品牌 instead of industry. It keeps the client exclusions so
            ' placeholder brands and free rows do not rank.
            ctb = New SQlCrossTableBuilder("tjb", "YS_广告数据")
            ctb.ConnectionName = "cx"
            '写入条件
            ctb.Filter = datestr & " and 品牌<>'未监测' and 品牌<>'其它' and 品牌 <> '启事' and 推算费用>0" & IIf(regions(di) = "深圳", " and 媒体名称<>'新快报'", "") '只查询整合投版
            '行
            ctb.HGroups.AddDef("品牌")
            '列
            ctb.VGroups.AddDef("媒体名称")
            '自定义计算字段
            ctb.Totals.AddExp("占版数", "Round([面积]/840,2)")
            '横行小计
            ctb.HorizontalTotal = True

            TB5 = Tables("电子报告_Table5")
            TB5.DataSource = ctb.BuildDataSource()
            TB5.Sort = "合计 Desc"
            ' After the sort, the first 20 rows are marked Locked. The chart filter [_Locked] =
            ' True then plots exactly the rows that the table below writes.
            For Each Ra1 As Row In TB5.Rows
                If Ra1.Index < 20 Then Ra1.Locked = True
            Next
            strb = ""
            For Each col As Col In TB5.Cols
                If col.Name <> "合计" Then strb = strb & "," & col.Caption
            Next
            strb = strb.Trim(",")
            colStr = strb.Split(",")
            sheetRow = sheetRow + 2
            sheet.Rows(sheetRow).Height = 22
            If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
            For i As Integer = 0 To 8
                sheet(sheetRow, i).Style = style_Normal
            Next
            For I As Integer = 0 To colStr.Length - 1
                If I = 0 Then
                    sheet(sheetRow, 0).Value = "品牌名称"
                    sheet(sheetRow, 0).Style = style_Normal
                Else
                    sheet(sheetRow, I + 9 - colStr.Length).Value = colStr(I)
                    sheet(sheetRow, I + 9 - colStr.Length).Style = style_Normal
                End If
            Next

            ' Math.Min caps the table at 20 rows. It writes fewer when the table is shorter and
            ' none when it is empty.
            For CountN As Integer = 0 To Math.Min(19, TB5.Rows.Count - 1)
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
                For i As Integer = 0 To 8
                    sheet(sheetRow, i).Style = StyleL
                Next
                For I As Integer = 0 To colStr.Length - 1
                    strc = Functions.Execute("CtoN", TB5, colStr(I))
                    If I = 0 Then
                        sheet(sheetRow, 0).Value = TB5.Rows(CountN)(strc)
                    Else
                        sheet(sheetRow, I + 9 - colStr.Length).Value = TB5.Rows(CountN)(strc)
                        If TB5.Cols(strc).DataCol.IsNumeric = True Then
                            sheet(sheetRow, I + 9 - colStr.Length).Style = style_Sin_Complex
                            If TB5.Rows(CountN)(strc) = 0 Then
                                sheet(sheetRow, I + 9 - colStr.Length).Value = Nothing
                            End If
                        Else
                            sheet(sheetRow, I + 9 - colStr.Length).Style = StyleL
                        End If
                    End If
                Next
            Next

            chart5 = New ChartBuilder
            chart5.DataSource = "电子报告_Table5"
            chart5.DataFilter = "[_Locked] = True"
            chart5.ChartType = ChartTypeEnum.Bar
            chart5.SeriesList.Clear()
            For Each tstr As String In colStr
                strp = Functions.Execute("CtoN", TB5, tstr)
                If strp <> "品牌" Then '内行名不能转换为列名,因此额外一个列名
                    Series = chart5.SeriesList.Add
                    Series.Text = tstr
                    Series.X.DataField = "品牌"
                    Series.Y.DataField = strp
                    Series.Y.DataType = GetType(Double)

                End If
            Next
            chart5.InVerted = True
            chart5.Stacked = True '堆叠
            chart5.LegendVisible = True
            chart5.LegendCompass = CompassEnum.East
            chart5.PrintWidth = 162
            chart5.PrintHeight = 100
            sheetRow = sheetRow + 1
            sheet(sheetRow, 0).Value = New XLS.Picture(chart5.GetImage())
            sheet.Rows(sheetRow + 23).PageBreak = True

            sheetRow = sheetRow + 24
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "表6  前20名广告主在各媒体的投放额分析(万元)"
            sheet(sheetRow, 0).Style = style_title2
            ' Same as 表5, but summing estimated fees in units of 10,000.
            ctb = New SQlCrossTableBuilder("tjb", "YS_广告数据")
            ctb.ConnectionName = "cx"
            '写入条件
            ctb.Filter = datestr & " and 品牌<>'未监测' and 品牌<>'其它' and 品牌 <> '启事' and 推算费用>0" & IIf(regions(di) = "深圳", " and 媒体名称<>'新快报'", "") '只查询整合投版
            '行
            ctb.HGroups.AddDef("品牌")
            '列
            ctb.VGroups.AddDef("媒体名称")
            '自定义计算字段
            ctb.Totals.AddExp("广告额", "Round([推算费用]/10000,2)")
            '横行小计
            ctb.HorizontalTotal = True

            TB6 = Tables("电子报告_Table6")
            TB6.DataSource = ctb.BuildDataSource()
            TB6.Sort = "合计 Desc"
            For Each Ra1 As Row In TB6.Rows
                If Ra1.Index < 20 Then Ra1.Locked = True
            Next
            strb = ""
            For Each col As Col In TB6.Cols
                If col.Name <> "合计" Then strb = strb & "," & col.Caption
            Next
            strb = strb.Trim(",")
            colStr = strb.Split(",")
            sheetRow = sheetRow + 2
            sheet.Rows(sheetRow).Height = 22
            If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
            For i As Integer = 0 To 8
                sheet(sheetRow, i).Style = style_Normal
            Next
            For I As Integer = 0 To colStr.Length - 1
                If I = 0 Then
                    sheet(sheetRow, 0).Value = "品牌名称"
                    sheet(sheetRow, 0).Style = style_Normal
                Else
                    sheet(sheetRow, I + 9 - colStr.Length).Value = colStr(I)
                    sheet(sheetRow, I + 9 - colStr.Length).Style = style_Normal
                End If
            Next

            For CountN As Integer = 0 To Math.Min(19, TB6.Rows.Count - 1)
                sheetRow = sheetRow + 1
                sheet.Rows(sheetRow).Height = 22
                If colStr.Length < 9 Then sheet.MergeCell(sheetRow, 0, 1, 10 - colStr.Length)
                For i As Integer = 0 To 8
                    sheet(sheetRow, i).Style = StyleL
                Next
                For I As Integer = 0 To colStr.Length - 1
                    strc = Functions.Execute("CtoN", TB6, colStr(I))
                    If I = 0 Then
                        sheet(sheetRow, 0).Value = TB6.Rows(CountN)(strc)
                    Else
                        sheet(sheetRow, I + 9 - colStr.Length).Value = TB6.Rows(CountN)(strc)
                        If TB6.Cols(strc).DataCol.IsNumeric = True Then
                            sheet(sheetRow, I + 9 - colStr.Length).Style = style_Sin_Complex
                            If TB6.Rows(CountN)(strc) = 0 Then
                                sheet(sheetRow, I + 9 - colStr.Length).Value = Nothing
                            End If
                        Else
                            sheet(sheetRow, I + 9 - colStr.Length).Style = StyleL
                        End If
                    End If
                Next
            Next

            chart6 = New ChartBuilder
            chart6.DataSource = "电子报告_Table6"
            chart6.DataFilter = "[_Locked] = True"
            chart6.ChartType = ChartTypeEnum.Bar
            chart6.SeriesList.Clear()
            For Each tstr As String In colStr
                strp = Functions.Execute("CtoN", TB6, tstr)
                If strp <> "品牌" Then '内行名不能转换为列名,因此额外一个列名
                    Series = chart6.SeriesList.Add
                    Series.Text = tstr
                    Series.X.DataField = "品牌"
                    Series.Y.DataField = strp
                    Series.Y.DataType = GetType(Double)

                End If
            Next
            chart6.InVerted = True
            chart6.Stacked = True '堆叠
            chart6.LegendVisible = True
            chart6.LegendCompass = CompassEnum.East
            chart6.PrintWidth = 162
            chart6.PrintHeight = 100
            sheetRow = sheetRow + 1
            sheet(sheetRow, 0).Value = New XLS.Picture(chart6.GetImage())
            sheet.Rows(sheetRow + 23).PageBreak = True

            '图表7
            sheetRow = sheetRow + 24
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "图7  各媒体广告客户开发力度分析"
            sheet(sheetRow, 0).Style = style_title2
            chart7 = New ChartBuilder
            chart7.DataSource = "电子报告_Table7"
            ' Plots this region's 小计 rows from Table7 as stacked bars of missing, exclusive and
            ' overlapping client counts for each media.
            chart7.DataFilter = "区域='" & regions(di) & "' and 行业类别='小计'"
            chart7.ChartType = ChartTypeEnum.Bar : chart7.SeriesList.Clear()
            strb = "媒体名称,缺少客户_客户数,独家客户_客户数_值,重叠客户_客户数_值"
            colStr = strb.Split(",")
            For Each strf As String In colStr
                If strf <> "媒体名称" Then
                    Series = chart7.SeriesList.Add
                    Series.Text = strf
                    Series.X.DataField = "媒体名称"
                    Series.Y.DataField = strf
                End If
            Next
            chart7.AxisX.AnnoRotation = -25 : chart7.Stacked = True '堆叠
            chart7.LegendVisible = True : chart7.LegendCompass = CompassEnum.South '图例
            chart7.PrintWidth = 162 : chart7.PrintHeight = 100 '设置打印的大小
            sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart7.GetImage())
            ' Chart 7 takes 25 rows, and chart 8's title goes directly below it.
            sheetRow = sheetRow + 25

            '图表8
            sheet.MergeCell(sheetRow, 0, 1, 9)
            sheet(sheetRow, 0).Value = "图8  各媒体广告客户忠诚度分析"
            sheet(sheetRow, 0).Style = style_title2
            chart8 = New ChartBuilder
            chart8.DataSource = "电子报告_Table8"
            ' Plots this region's 小计 rows from Table8 as stacked lost, new and stable client
            ' counts for each media.
            chart8.DataFilter = "区域='" & regions(di) & "' and 行业类别='小计'"
            chart8.ChartType = ChartTypeEnum.Bar : chart8.SeriesList.Clear()
            strb = "媒体名称,流失客户_客户数,新增客户_客户数_值,稳定客户_客户数_值"
            colStr = strb.Split(",")
            For Each strf As String In colStr
                If strf <> "媒体名称" Then
                    Series = chart8.SeriesList.Add
                    Series.Text = strf
                    Series.X.DataField = "媒体名称"
                    Series.Y.DataField = strf
                End If
            Next
            chart8.AxisX.AnnoRotation = -25 : chart8.Stacked = True '堆叠
            chart8.LegendVisible = True : chart8.LegendCompass = CompassEnum.South '图例
            chart8.PrintWidth = 162 : chart8.PrintHeight = 100 '设置打印的大小
            sheet(sheetRow + 1, 0).Value = New XLS.Picture(chart8.GetImage())
            sheetRow = sheetRow + 25
            ' Each region section ends with a page break, so the next region starts on a new page.
            sheet.Rows(sheetRow).PageBreak = True
        Next
        e.Form.Controls("Label4").Text = "保存中..."
        Application.DoEvents()
        '保存
        savestring = e.Form.Controls("TextBox1").Value
        ' .xls is appended unless the typed name already ends with it in any letter case. The file
        ' goes into the Out folder under the project path.
        savestring = ProjectPath & "Out\" & IIf(savestring.ToLower.EndsWith(".xls"), savestring, savestring & ".xls")
        book.Save(savestring)
        e.Form.Controls("Label4").Visible = False
        e.Form.Controls("Button1").Visible = True
        MessageBox.Show("数据报告电子版已经生成完毕! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)

    End Sub

    ''' <summary>
    ''' Suggests a report name from the picker dates. Equal dates give Dzbg_ plus one yyyyMMdd date,
    ''' and different dates give both dates joined by 至.
    ''' </summary>
    Public Sub Enter_5e3c0b1a(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2 As DateTime
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        If dtpicker1 = dtpicker2 Then
            e.Sender.Value = "Dzbg_" + Format(dtpicker1, "yyyyMMdd")
        Else
            e.Sender.Value = "Dzbg_" + Format(dtpicker1, "yyyyMMdd") + "至" + Format(dtpicker2, "yyyyMMdd")
        End If
    End Sub

    ''' <summary>
    ''' Same naming rule as above, with the GZ_ prefix.
    ''' </summary>
    Public Sub Enter_ab62d110(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2 As DateTime
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        If dtpicker1 = dtpicker2 Then
            e.Sender.Value = "GZ_" + Format(dtpicker1, "yyyyMMdd")
        Else
            e.Sender.Value = "GZ_" + Format(dtpicker1, "yyyyMMdd") + "至" + Format(dtpicker2, "yyyyMMdd")
        End If
    End Sub

    Public Sub Click_a4cbfe9d(ByVal e As Foxtable.ControlEventArgs)
        Syscmd.Edit.RepeatFill()
    End Sub

    ''' <summary>
    ''' An empty value cancels validation, so the control keeps focus until a value is entered.
    ''' </summary>
    Public Sub Validating_6e3a5b72(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Both pickers start at today. An unchanged form therefore gives a one-day range, for which
    ''' DateDiff returns 0.
    ''' </summary>
    Public Sub AfterLoad_8a22922d(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Today
        e.Form.Controls("DateTimePicker2").Value = Today
    End Sub

    Public Sub AfterLoad_8c3d3c9e(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Today
        e.Form.Controls("DateTimePicker2").Value = Today
    End Sub

    Public Sub AfterLoad_445991a0(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Today
        e.Form.Controls("DateTimePicker2").Value = Today
    End Sub

End Module
