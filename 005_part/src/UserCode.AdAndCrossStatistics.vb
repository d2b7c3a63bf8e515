' Two routines build advertising statistics from YS_广告数据 on the 监测数据库 connection and bind them to
' a grid table. ATJ_GG builds one grouped source for each of four time windows, merges them on the
' grouping fields, adds growth-rate expression columns, then renames, reorders and saves the
' columns. ATJ_JC unpacks a definition string (parts split by ㄉ, items by |, settings by ;) into
' cross-table groups, totals, proportions and a filter, and binds the result to a grid chosen by a
' config value. Option Compare Text makes = and Select Case string comparisons case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Args holds the current-period filter, the YTD filter, the same-period-last-year filter, the
    ''' last-year YTD filter, and an array of one or two grouping field names.
    ''' </summary>
    Public Function ATJ_GG(ByVal Args() As Object)
        Dim PeriodFilter As String = Args(0)
        Dim YtdFilter As String = Args(1)

        Dim LastPeriodFilter As String = Args(2)
        Dim LastYtdFilter As String = Args(3)
        Dim Arr() As String = Args(4)
        Dim sort As String = "广告推算额_本期 Desc"
        ' With two grouping fields, rows sort by the first field and then by current amount within
        ' it.
        If Arr.Length = 2 Then
            sort = Arr(0) & "," & sort
        End If
        Dim datasource(3) As fxDataSource
        Dim Periods As String() = {"本期", "同期", "累计", "同期累计"}
        ' This order differs from the order of Args (the YTD filter is Args(1)), so each filter
        ' lines up with the suffix in Periods of the same index.
        Dim timestr As String() = {PeriodFilter, LastPeriodFilter, YtdFilter, LastYtdFilter}
        Dim groups() As String = {"区域", "媒体名称"}

        For m As Integer = 0 To 3
            Dim ds1 As New SQLGroupTableBuilder("tj", "YS_广告数据")
            ds1.ConnectionName = "监测数据库"

            ' Field names are prefixed with YS_广告数据 because 采集_媒体列表 is joined on columns with the
            ' same names, which would otherwise be ambiguous.
            ds1.Filter = timestr(m).Replace("日期", "Ys_广告数据.日期").Replace("区域", "YS_广告数据.区域").Replace("媒体名称", "YS_广告数据.媒体名称")
            ' The inner join on both 区域 and 媒体名称 drops ad rows that have no matching media-list
            ' entry.
            ds1.AddTable("YS_广告数据", groups, "采集_媒体列表", groups, JoinModeEnum.Inner)
            For Each field_name As String In Arr
                ds1.Groups.AddDef("{YS_广告数据}." & field_name)
            Next

            ds1.Totals.AddExp("广告占版数_" & Periods(m), "面积/整版面积", False)
            ' Column names come out as, for example, 广告推算额_同期, and dividing by 10000 gives the 万元
            ' unit used in the captions below.
            ds1.Totals.AddExp("广告推算额_" & Periods(m), "推算费用/10000", False)
            ' With two grouping fields the vertical total is off, and the group proportion columns
            ' are then named with Arr(0) plus "gpr" instead of "gdr", as the renaming loop
            ' expects.
            ds1.VerticalTotal = IIf(Arr.Length = 2, False, True)
            ds1.GroupProportion = True
            datasource(m) = ds1.BuildDataSource()
        Next
        For m As Integer = 1 To 3
            ' Merges the other three windows into datasource(0), matching rows on the grouping
            ' fields, so each row holds all four windows side by side.
            datasource(0).Combine(Arr, datasource(m), Arr)
        Next

        Dim table As Table = GlobalProperties.Tables("输出_Table1")
        table.StopRedraw()
        table.DataSource = datasource(0)

        Dim Caps() As String = {"广告占版数", "广告推算额"}
        Dim mkexp As String
        For Each capName As String In Caps
            Dim syear() As String = {"本期,同期", "累计,同期累计"}
            For Each syear_name In syear
                Dim a() As String = syear_name.Split(",")
                ' Growth is current/previous - 1, kept to four decimals through Int64 scaling,
                ' e.g. 130/120-1 = 0.08333 → 833 → 0.0833.
                mkexp = _
                "Convert(([" & capName & "_" & a(0) & "]/[" & capName & "_" & a(1) & "]-1)*10000,'System.Int64')/10000"
                ' A previous value of zero or less yields Null instead of dividing by it.
                table.DataTable.DataCols.Add(capName & "_" & a(0) & "增幅", GetType(Double), "IIf([" & capName & "_" & a(1) & "]>0," & mkexp & ",Null)")
            Next
        Next
        table.Sort = sort
        ' oldexps and newexps are parallel, so index i gives both the new caption and the target
        ' position. Because the second metric's columns are also moved to positions 0–9, the 广告推算额
        ' block ends up before the 广告占版数 block.
        Dim oldexps() As String = {"本期", "本期gdr", "同期", "同期gdr", "本期增幅", "累计", "累计gdr", "同期累计", "同期累计gdr", "累计增幅"}
        Dim newexps() As String = {"本期_今年_值", "本期_今年_占比", "本期_去年_值", "本期_去年_占比", "本期_同比增幅", "累计_今年_值", "累计_今年_占比", "累计_去年_值", "累计_去年_占比", "累计_同比增幅"}
        Dim colName As String

        For Each capName As String In Caps
            For i As Integer = 0 To oldexps.Length - 1
                colName = capName & "_" & oldexps(i)
                If Arr.Length = 2 Then
                    colName = colName.Replace("gdr", Arr(0) + "gpr")
                End If
                ' 值 becomes the unit: 占版数 for area share, otherwise 万元.
                table.Cols(colName).Caption = capName & "_" & newexps(i).Replace("值", IIf(capName = "广告占版数", "占版数", "万元"))
                table.Cols(colName).Move(i)
            Next
        Next
        For i As Integer = 0 To Arr.Length - 1
            table.Cols(Arr(i)).Caption = table.Cols(Arr(i)).Caption.Replace("一级行业", "行业类别")

            ' Grouping fields go to the leftmost positions, ahead of both metric blocks.
            table.Cols(Arr(i)).Move(i)
        Next
        ' Builds the multi-level header from the underscore-separated captions set above.
        table.DataTable.BuildHeader()
        table.DataTable.Save()
        table.ResumeRedraw()
    End Function

    Public Function ATJ_JC(ByVal Args() As Object)

        RibbonMenu.StatusBar.Message2 = "正在统计, 请稍候...".PadLeft(30)
        ' Lets the status message paint before the query blocks the UI.
        System.Windows.Forms.Application.DoEvents()
        Dim GzmcObj = Args(0)
        ' Only the text before § is used.
        Dim gzmcarr() As String = GzmcObj.Split("§")
        Dim gzmc = gzmcarr(0)
        Dim DCLArr() As String = gzmc.Split("ㄉ")
        ' A 14-part definition is widened to 16 parts: default captions are inserted after parts 7
        ' and 8, so old part 8 moves to 9, old 9 to 11, and old 13 to 15.
        If DCLArr.Length = 14 Then
            DCLArr(7) = DCLArr(7) & "ㄉ结构比"
            DCLArr(8) = DCLArr(8) & "ㄉ份额比"
            gzmc = String.Join("ㄉ", DCLArr)
            DCLArr = gzmc.Split("ㄉ")
        End If
        Dim TableBuilder As New SQlCrossTableBuilder("tjb", "YS_广告数据")
        TableBuilder.ConnectionName = "监测数据库"
        Select Case DCLArr(4)
            Case ""
                TableBuilder.Filter = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx")

            Case Else
                ' The extra condition is wrapped in parentheses so any OR inside it stays within
                ' the AND of the four stored filters.
                TableBuilder.Filter = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx") & " and (" & DCLArr(4) & ")"
        End Select
        ' Parts 5–7, 9 and 11 are "True"/"False" strings converted implicitly to Boolean.
        TableBuilder.HorizontalTotal = DCLArr(5)
        TableBuilder.VerticalTotal = DCLArr(6)

        TableBuilder.HorizontalProportion = DCLArr(7)
        TableBuilder.HorizontalProportionCaption = IIf(DCLArr(8) = "", "结构比", DCLArr(8))
        TableBuilder.VerticalProportion = DCLArr(9)
        TableBuilder.VerticalProportionCaption = IIf(DCLArr(10) = "", "份额比", DCLArr(10))

        TableBuilder.OrderByTotal = DCLArr(11)

        For i As Integer = 1 To 2

            ' Part 1 holds horizontal groups and part 2 vertical groups, each "field;format;date
            ' unit". An unknown date unit leaves DateGroupEnum.None, and an empty format falls
            ' back to the field name.
            Dim Groups() As String = DCLArr(i).Split("|")
            For Each Group In Groups
                Dim GroupArr() As String = Group.Split(";")
                Dim Field = GroupArr(0)
                Dim DataFormat = GroupArr(1)

                Dim DateBz = GroupArr(2)

                Dim DateGroup As DateGroupEnum = DateGroupEnum.None
                Select Case DateBz
                    Case "年"
                        DateGroup = DateGroupEnum.Year
                    Case "季"
                        DateGroup = DateGroupEnum.Quarter
                    Case "月"
                        DateGroup = DateGroupEnum.Month
                    Case "周"
                        DateGroup = DateGroupEnum.Week
                    Case "日"
                        DateGroup = DateGroupEnum.Day

                End Select
                If i = 1 Then
                    TableBuilder.HGroups.AddDef(Field, DateGroup, IIf(DataFormat = "", Field, DataFormat))
                Else
                    TableBuilder.VGroups.AddDef(Field, DateGroup, IIf(DataFormat = "", Field, DataFormat))
                End If

            Next
        Next


        Dim Totals() As String = DCLArr(3).Split("|")
        For Each Total In Totals
            Dim TotalArr() As String = Total.Split(";")

            Dim ExpName = TotalArr(0)
            Dim DataFormat = TotalArr(1)
            Dim ValueAgg = TotalArr(2)

            ' Each total is "field;format;aggregation", and an unrecognised aggregation stays
            ' Count.
            Dim VAgg As AggregateEnum = AggregateEnum.Count
            Select Case ValueAgg
                Case "累计值"
                    VAgg = AggregateEnum.Sum
                Case "平均值"
                    VAgg = AggregateEnum.Average
                Case "最大值"
                    VAgg = AggregateEnum.Max
                Case "最小值"
                    VAgg = AggregateEnum.Min
            End Select


            ' When part 12 is "True", amount fields whose names contain 刊例 or 推算 are reported in
            ' units of 10000.
            If DCLArr(12) = "True" And (ExpName.Contains("刊例") Or ExpName.Contains("推算")) Then

                Dim exp As String = "[" & ExpName & "]/10000"

                TableBuilder.Totals.AddExp(ExpName, exp, IIf(DataFormat = "", ExpName, DataFormat), VAgg)
            ElseIf DCLArr(13) = "True" And ExpName = "面积" And Not DCLArr(14) = "" Then

                ' When area conversion is on, part 14 supplies a divisor. Only if part 14 is empty
                ' does part 15 go to Mjbds to produce the expression.
                Dim exp As String = "[面积]/" & DCLArr(14)
                TableBuilder.Totals.AddExp("面积", exp, IIf(DataFormat = "", ExpName, DataFormat), VAgg)

            ElseIf DCLArr(13) = "True" And ExpName = "面积" And Not DCLArr(15) = "" Then

                Dim exp As String = Functions.Execute("Mjbds", DCLArr(15))
                TableBuilder.Totals.AddExp("面积", exp, IIf(DataFormat = "", ExpName, DataFormat), VAgg)
            Else
                TableBuilder.Totals.AddDef(ExpName, VAgg, IIf(DataFormat = "", ExpName, DataFormat))
            End If

        Next

        Dim table As Table = GlobalProperties.Tables("输出_Table1")
        If ProjectConfig.GetConfigValue("tjly", "") = "明细" Then
            ' When config tjly is 明细, the result goes to the detail query grid instead of the
            ' output grid.
            table = GlobalProperties.Tables("查询窗口_Table5")
        End If
        table.DataSource = TableBuilder.BuildDataSource()
        ' Clearing the sort keeps the row order produced by the builder, including OrderByTotal.
        table.Sort = ""
        Functions.Execute("Format", table)
        RibbonMenu.StatusBar.Reset()

    End Function
End Module
