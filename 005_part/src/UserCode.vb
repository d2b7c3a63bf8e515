' Builds an Excel chart under a Foxtable table and answers two chart-type lookups. AAPP_CHART
' splits one "ㄉ"-separated settings string and takes the table, workbook and sheet from Args. It
' places a chart just below the table's data and feeds it the chosen columns. It then styles the
' series, axes, legend and title through the App_Wgsz, App_ChartType, App_ColChr and App_Series
' helpers, reading per-series settings from text files under ProjectPath. AAPP_CHARTNUM turns a
' numeric chart-type code into a category and subtype name pair, and AAPP_CHARTS lists a
' category's subtype names.
Option Compare Text

Imports Foxtable
Imports Microsoft.Office.Interop

Partial Public Module UserCode


    ''' <summary>
    ''' Args(0) must hold at least 27 "ㄉ"-separated parts, read by position below. Args(1) to
    ''' Args(3) are the table, workbook and sheet. The flag parts are converted implicitly from
    ''' text, so they must read as values VB can turn into Boolean, such as True or False. The
    ''' function returns no value.
    ''' </summary>
    Public Function AAPP_CHART(ByVal Args() As Object)
        Dim ArgsArray() As String
        Dim xszt, yjxs As Boolean
        Dim ztlx, ChartSubtype As String
        Dim bhbgs, xsbt As Boolean
        Dim dtbnr, y1zk, zldtydsj, y2zk As String
        Dim y1sfxsbt As Boolean
        Dim y1bt As String
        Dim y1zxs, y1zyds, y2sfxsbt As Boolean
        Dim y2bt As String
        Dim xlzl, xssjb As Boolean
        Dim sftbt As Boolean
        Dim y1zkst As String
        Dim zbxsw As Boolean
        Dim zbbt As String
        Dim xzxs, xzyds As Boolean
        Dim DataSource As String
        Dim xzbsj As String
        Dim xzblie As String
        Dim wxrgs() As String
        Dim xzbarr() As String
        Dim zjyarr() As Integer
        Dim zjymin, zjymax As Integer
        Dim firstDataRow, lastDataRow As Integer
        Dim lie1 As Integer
        Dim lieming As String
        Dim sjyarr() As String
        Dim xrk As Excel.Range
        Dim chartheight As Integer
        Dim chartwidth As Integer
        Dim chartobject As Excel.ChartObject
        Dim tu As Excel.Chart
        Dim xilie As Excel.Series
        Dim Table As Foxtable.Table
        Dim WorkBook As Excel.Workbook
        Dim WorkSheet As Excel.Worksheet
        Dim bhczdm As String
        Dim secondaryList As List(Of String)
        Dim xlfxlss As String
        Dim zf As Integer
        Dim bingtulx As Integer
        Dim xlsz(), wjnr(), bingtusz(), bingtunr() As String

        ArgsArray = Args(0).Split("ㄉ")

        chartwidth = ArgsArray(0)
        chartheight = ArgsArray(1)
        xszt = ArgsArray(2)
        yjxs = ArgsArray(3)
        ztlx = ArgsArray(4)
        ChartSubtype = ArgsArray(5)
        bhbgs = ArgsArray(6)
        xsbt = ArgsArray(7)
        dtbnr = ArgsArray(8)
        y1zk = ArgsArray(9)
        zldtydsj = ArgsArray(10)
        y2zk = ArgsArray(11)
        y1sfxsbt = ArgsArray(12)
        y1bt = ArgsArray(13)
        y1zxs = ArgsArray(14)
        y1zyds = ArgsArray(15)
        y2sfxsbt = ArgsArray(16)
        y2bt = ArgsArray(17)
        xlzl = ArgsArray(18)
        xssjb = ArgsArray(19)
        xzblie = ArgsArray(20)
        sftbt = ArgsArray(21)
        y1zkst = ArgsArray(22)
        zbxsw = ArgsArray(23)
        zbbt = ArgsArray(24)
        xzxs = ArgsArray(25)
        xzyds = ArgsArray(26)

        Dim wxsj As String = dtbnr

        ' Each column entry has the form "(n)name", and the text between the first character and
        ' the last ")" is the column number. For "(12)Qty", LastIndexOf(")") is 3, so Substring(1,
        ' 2) gives "12". With several x-axis columns only the sorted smallest and largest numbers
        ' are kept: "(5)A,(2)B" gives 2 and 5, so the range also takes columns 3 and 4.
        If xzblie <> "" Then

            xzbarr = xzblie.Split(",")
            If xzbarr.Length > 1 Then
                zjyarr = New Integer(xzbarr.Length - 1) {}

                For i = 0 To xzbarr.Length - 1
                    zjyarr(i) = xzbarr(i).Substring(1, xzbarr(i).LastIndexOf(")") - 1)
                Next
                Array.Sort(zjyarr)
                zjymin = zjyarr(0)
                zjymax = zjyarr(zjyarr.Length - 1)
            Else
                zjymin = xzblie.Substring(1, xzblie.LastIndexOf(")") - 1)
                zjymax = zjymin
            End If
        End If

        Table = Args(1)
        WorkBook = Args(2)
        WorkSheet = Args(3)


        ' The chart's top-left corner sits in column 1, one empty row below the data. With 1
        ' header row and 10 data rows, the data ends on row 11 and the chart starts on row 12.
        xrk = WorkSheet.Cells(Table.HeaderRows + Table.Rows.Count + 2, 1)


        chartobject = WorkSheet.ChartObjects.Add(xrk.Left, xrk.Top, chartwidth, chartheight)


        chartobject.Shadow = xszt
        chartobject.RoundedCorners = yjxs

        tu = chartobject.Chart

        ' Each App_Wgsz call passes its own triple of numbers: 1–3 here, then 4–6, 7–9 and 10–12.
        ' The series loop goes on from 16 upward.
        Functions.Execute("App_Wgsz", "图表区", WorkBook, tu, 1, 2, 3)
        tu.ChartType = Functions.Execute("App_ChartType", ztlx, ChartSubtype)

        wxrgs = wxsj.Split(",")

        firstDataRow = Table.HeaderRows + 1
        lastDataRow = Table.HeaderRows + Table.Rows.Count

        ' Each listed column becomes a one-column range over the data rows. This is App_ColChr's
        ' text for the column plus the first and last data row, e.g. rows 2 to 11. DataSource
        ' starts as Nothing, so the first pass leaves a leading comma that the Trim below removes.
        For Each lieming In wxrgs
            lie1 = lieming.Substring(1, lieming.LastIndexOf(")") - 1)
            DataSource = DataSource & "," & Functions.Execute("App_ColChr", lie1) & firstDataRow & ":" & Functions.Execute("App_ColChr", lie1) & lastDataRow
        Next
        DataSource = DataSource.Trim(",")

        ' A pie chart takes only the first listed column, and the other ranges are dropped.
        If ztlx = "饼图" Then
            sjyarr = DataSource.Split(",")
            If sjyarr.Length > 1 Then
                DataSource = sjyarr(0)
            End If
        End If

        xrk = WorkSheet.Range(DataSource)
        ' xlzl chooses whether each column or each row of the range becomes a series. The series
        ' loop below runs only for the column choice.
        If xlzl Then
            tu.SetSourceData(xrk, Excel.XlRowCol.xlColumns)
        Else
            tu.SetSourceData(xrk, Excel.XlRowCol.xlRows)
        End If

        Functions.Execute("App_Wgsz", "绘图区", WorkBook, tu, 4, 5, 6)

        If xzblie <> "" Then
            ' The x values are an R1C1 reference on this sheet covering all data rows from column
            ' zjymin to zjymax, e.g. =Sheet1!R2C2:R11C5. Both the series loop and the pie branch
            ' use it.
            xzbsj = "=" & WorkSheet.Name & "!R" & firstDataRow & "C" & zjymin & ":R" & lastDataRow & "C" & zjymax
        End If

        If ztlx <> "饼图" Then

            bhczdm = zldtydsj
            secondaryList = New List(Of String)

            ' Secondary-axis entries are matched against whole column entries such as "(3)Sales",
            ' not only the names.
            If bhczdm > "" Then
                secondaryList.AddRange(bhczdm.Split(","))
            End If
            ' yslk grows by 3 per series, so series 1 gets 16–18, series 2 gets 19–21, and so on.
            Dim yslk As Integer = 15

            ' Only series by columns are the listed columns; series by rows are left as the
            ' chart gives them.
            For i = 1 To If(xlzl, wxrgs.Length, 0)
                ' Series i belongs to the i-th listed column because the source range was built in
                ' list order.
                xilie = tu.SeriesCollection(i)


                If xzblie <> "" Then
                    xilie.XValues = xzbsj
                End If


                ' The name is the text after the last ")", and it also selects this series'
                ' settings file.
                xilie.Name = wxrgs(i - 1).Substring(wxrgs(i - 1).LastIndexOf(")") + 1)

                xlfxlss = ProjectPath & "Net\Chart\数据系列_" & xilie.Name & ".txt"

                Functions.Execute("App_Series", xlfxlss, WorkBook, xilie, yslk + 1, yslk + 2, yslk + 3)

                ' zf is recomputed for every series because the secondary-axis branch may
                ' overwrite it from the file.
                zf = Functions.Execute("App_ChartType", ztlx, ChartSubtype)

                If Not secondaryList.Contains(wxrgs(i - 1)) Then
                    xilie.ChartType = zf
                Else
                    xilie.AxisGroup = Excel.XlAxisGroup.xlSecondary
                    If FileSys.FileExists(xlfxlss) AndAlso Not FileSys.ReadAllText(xlfxlss).EndsWith("ㄉ") Then
                        ' In the saved file, the second "ㄉ" part is a comma list whose item 1 is
                        ' the chart type code. If there is no file, or that part is still empty,
                        ' the series keeps the main chart type.
                        wjnr = FileSys.ReadAllText(xlfxlss).Split("ㄉ")
                        xlsz = wjnr(1).Split(",")
                        zf = xlsz(1)
                    End If
                    xilie.ChartType = zf
                End If
                yslk = yslk + 3
            Next

        Else
            ' The single pie series reads the settings file named after the first column. In part
            ' 1 of that file, items 2, 3 and 4 switch category names, values and percentages on in
            ' the data labels. Item 6 switches on the split value given by item 7, which is set on
            ' the series' chart group.
            xlfxlss = ProjectPath & "Net\Chart\数据系列_" & wxrgs(0).Substring(wxrgs(0).LastIndexOf(")") + 1) & ".txt"
            xilie = tu.SeriesCollection(1)

            If FileSys.FileExists(xlfxlss) AndAlso Not FileSys.ReadAllText(xlfxlss).EndsWith("ㄉ") Then
                bingtunr = FileSys.ReadAllText(xlfxlss).Split("ㄉ")
                bingtusz = bingtunr(1).Split(",")

                If CBool(bingtusz(2)) Or CBool(bingtusz(3)) Or CBool(bingtusz(4)) Then
                    bingtulx = Functions.Execute("App_ChartType", ztlx, ChartSubtype)
                    tu.ChartType = bingtulx
                    xilie.ApplyDataLabels(Excel.XlDataLabelsType.xlDataLabelsShowValue, AutoText:=True, ShowCategoryName:=bingtusz(2), ShowValue:=bingtusz(3), ShowPercentage:=bingtusz(4))

                    If CBool(bingtusz(4)) Then
                        ' Percent labels show two decimals, so 0.25 displays as 25.00%.
                        xilie.DataLabels.NumberFormatLocal = "0.00%"
                    End If

                    If xzblie <> "" Then
                        xilie.XValues = xzbsj
                    End If
                End If


                If CBool(bingtusz(6)) Then
                    xilie.Parent.SplitValue = bingtusz(7)
                End If

            End If

        End If


        ' Axis titles are set only when their flag is on and the title text is not empty. Pie
        ' charts skip all axis settings.
        If ztlx <> "饼图" Then
            If zbxsw = True And zbbt <> "" Then


                With tu.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)

                    .HasTitle = True
                    .AxisTitle.Text = zbbt

                End With


            End If
            If y1sfxsbt = True And y1bt <> "" Then

                With tu.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)

                    .HasTitle = True
                    .AxisTitle.Text = y1bt

                End With


            End If
            If y2sfxsbt = True And y2bt <> "" Then


                With tu.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlSecondary)

                    .HasTitle = True
                    .AxisTitle.Text = y2bt

                End With


            End If

            With tu.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary)

                ' Gridlines on the category axis follow xzxs and xzyds, while those on the primary
                ' value axis follow y1zxs and y1zyds.
                .HasMajorGridlines = xzxs
                .HasMinorGridlines = xzyds

                If sftbt = True And y1zkst > "" Then
                    ' The format appends y1zkst as literal text after the general format, so with
                    ' y1zkst "元" a label of 12 shows as 12元.
                    .TickLabels.NumberFormat = "G/通用格式""" & y1zkst & """"
                End If

            End With

            With tu.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)

                .HasMajorGridlines = y1zxs
                .HasMinorGridlines = y1zyds

            End With
        End If

        ' Legend and title visibility are always set, but their styling runs only when they are
        ' shown.
        tu.HasLegend = bhbgs
        If bhbgs = True Then

            Functions.Execute("App_Wgsz", "图例", WorkBook, tu, 7, 8, 9)

        End If


        tu.HasTitle = xsbt

        If xsbt = True Then
            Functions.Execute("App_Wgsz", "标题", WorkBook, tu, 10, 11, 12)
        End If

        tu.HasDataTable = xssjb

    End Function
    ''' <summary>
    ''' Returns the category and subtype names joined by a comma, the same two-name form that ztlx
    ''' and ChartSubtype carry. A code not listed falls through and returns Nothing.
    ''' </summary>
    Public Function AAPP_CHARTNUM(ByVal Args() As Object)
        Select Case Args(0)
            Case Is = 51
                Return "柱形图,簇状柱形图"
            Case Is = 52
                Return "柱形图,堆积柱形图"
            Case Is = 53
                Return "柱形图,百分比堆积柱形图"
            Case Is = 57
                Return "条形图,簇状条形图"
            Case Is = 58
                Return "条形图,堆积条形图"
            Case Is = 59
                Return "条形图,百分比堆积条形图"
            Case Is = 4
                Return "折线图,折线图"
            Case Is = 65
                Return "折线图,数据点折线图"
            Case Is = 63
                Return "折线图,堆积折线图"
            Case Is = 66
                Return "折线图,堆积数据点折线图"
            Case Is = 64
                Return "折线图,百分比堆积折线图"
            Case Is = 67
                Return "折线图,百分比堆积数据点折线图"
            Case Is = 1
                Return "面积图,面积图"
            Case Is = 76
                Return "面积图,堆积面积图"
            Case Is = 77
                Return "面积图,百分比堆积面积图"
        End Select

    End Function

    ''' <summary>
    ''' Returns the subtype names of a chart category joined by "|". An unknown category returns
    ''' Nothing.
    ''' </summary>
    Public Function AAPP_CHARTS(ByVal Args() As Object)
        Select Case Args(0)
            Case Is = "柱形图"
                Return "簇状柱形图|三维簇状柱形图|堆积柱形图|三维堆积柱形图|百分比堆积柱形图|三维百分比堆积柱形图|三维柱形图"
            Case Is = "条形图"
                Return "簇状条形图|三维簇状条形图|堆积条形图|三维堆积条形图|百分比堆积条形图|三维百分比堆积条形图"
            Case Is = "折线图"
                Return "折线图|数据点折线图|堆积折线图|堆积数据点折线图|百分比堆积折线图|百分比堆积数据点折线图|三维折线图"
            Case Is = "饼图"
                Return "饼图|分离型饼图|三维饼图|三维分离型饼图|复合饼图|复合条饼图"
            Case Is = "面积图"
                Return "面积图|三维面积图|堆积面积图|三维堆积面积图|百分比堆积面积图|三维百分比堆积面积图"
            Case Is = "圆柱图"
                Return "柱形圆柱图|条形圆柱图|堆积柱形圆柱图|堆积条形圆柱图|百分比堆积柱形圆柱图|百分比堆积条形圆柱图|三维柱形圆柱图"
            Case Is = "圆锥图"
                Return "柱形圆锥图|条形圆锥图|堆积柱形圆锥图|堆积条形圆锥图|百分比堆积柱形圆锥图|百分比堆积条形圆锥图|三维柱形圆锥图"
            Case Is = "棱锥图"
                Return "柱形棱锥图|条形棱锥图|堆积柱形棱锥图|堆积条形棱锥图|百分比堆积柱形棱锥图|百分比堆积条形棱锥图|三维柱形棱锥图"
        End Select

    End Function

End Module
