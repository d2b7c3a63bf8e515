' Builds grouped advertising statistics from the monitoring database into output tables. ATJ_DB
' runs four grouped queries: page data and ad data, each for the current and the last-year filter.
' It merges them on the group columns, adds ratio and growth columns, then reorders and trims the
' columns of 输出_Table1. ATJ_FZ turns a delimited argument string into group and total definitions
' for one ad-data group table, filtered by four stored variables. Option Compare Text makes the =
' and Select Case string tests case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Args(0) to Args(3) are the current period, current year-to-date, last-year period and
    ''' last-year year-to-date filters. Args(4) holds the group field names. Grouping by 月份 switches
    ''' every query to the year-to-date filters and groups by month.
    ''' </summary>
    Function ATJ_DB(Args() As Object) As Object


        '输出_统计专用分组表查询
        Dim PeriodFilter, YtdFilter, LastPeriodFilter, LastYtdFilter As String
        PeriodFilter = Args(0)
        YtdFilter = Args(1)
        LastPeriodFilter = Args(2)
        LastYtdFilter = Args(3)
        Dim Fz As String() = Args(4)
        Dim Zd As String
        Zd = Fz(0)
        ' The default sort is by current-year ad estimate, descending. Month grouping sorts by 月份.
        ' Any two-field grouping is replaced by the fixed pair 媒体名称,版面叠次 for both the SQL grouping
        ' and the sort.
        Dim TimeZd As String = "广告推算额_今年 Desc"
        If Fz(0) = "月份" Then
            Zd = "Ltrim(str(Month(日期)))+'月'"
            TimeZd = "月份"
        ElseIf Fz.Length = 2 Then
            Zd = "媒体名称,版面叠次"
            TimeZd = Zd
        End If
        Dim TimeVertical As Boolean = IIf(Fz(0) = "月份", True, False)

        ' For example, Fz = {"区域"} gives "select 区域,CONVERT(int,sum(版数)) as 版数,... where
        ' <PeriodFilter> group by 区域". For month grouping, the expression is aliased as 月份 and
        ' yields values such as "3月".
        Dim sql As String = "select " & Zd & IIf(Fz(0) = "月份", " as 月份", "") & ",CONVERT(int,sum(版数)) as 版数,Count(distinct 日期) as 天数,sum(面积) as 面积 from ys_版面数据 where " & IIf(Fz(0) = "月份", YtdFilter, PeriodFilter) & " group by " & Zd
        Dim Gtb1 As New GroupTableBuilder("b1", sql, "监测数据库")
        For Each Item As String In Fz
            Gtb1.Groups.AddDef(Item)
        Next
        Gtb1.Totals.AddDef("版数", "总版数_今年")
        Gtb1.Totals.AddDef("天数", "出版天数_今年")
        Gtb1.Totals.AddDef("面积", "总面积_今年")
        Gtb1.VerticalTotal = TimeVertical
        Dim zddb As fxDataSource = Gtb1.BuildDataSource()

        '替换
        sql = sql.Replace(YtdFilter, LastYtdFilter).Replace(PeriodFilter, LastPeriodFilter)

        ' The SQL is last year's version of the first query, made by plain text replacement of the
        ' filters. This relies on the current filter text appearing nowhere else in the statement.
        Dim Gtb2 As New GroupTableBuilder("b2", sql, "监测数据库")
        For Each Item As String In Fz
            Gtb2.Groups.AddDef(Item)
        Next
        Gtb2.Totals.AddDef("版数", "总版数_去年")
        Gtb2.Totals.AddDef("天数", "出版天数_去年")
        Gtb2.Totals.AddDef("面积", "总面积_去年")
        Gtb2.VerticalTotal = TimeVertical

        Dim zddb2 As fxDataSource = Gtb2.BuildDataSource()


        ' Ad rows are inner-joined to 采集_媒体列表 on 区域 and 媒体名称, so ads with no matching media-list
        ' row are dropped. The filter's column names are prefixed with the ad table so they stay
        ' unambiguous after the join.
        Dim gtbA As New SQLGroupTableBuilder("b3", "YS_广告数据")
        gtbA.ConnectionName = "监测数据库"
        gtbA.Filter = IIf(Fz(0) = "月份", YtdFilter, PeriodFilter).Replace("日期", "Ys_广告数据.日期").Replace("区域", "YS_广告数据.区域").Replace("媒体名称", "YS_广告数据.媒体名称")
        Dim JoinCols(1) As String
        JoinCols(0) = "区域"
        JoinCols(1) = "媒体名称"
        gtbA.AddTable("YS_广告数据", JoinCols, "采集_媒体列表", JoinCols, JoinModeEnum.Inner)

        For Each Item As String In Fz
            If Item = "月份" Then
                gtbA.Groups.AddExp(Item, "Ltrim(str(Month(日期)))+'月'")
            Else
                gtbA.Groups.AddDef("{YS_广告数据}." & Item)
            End If
        Next
        gtbA.Totals.AddDef("面积", "广告面积_今年")
        ' Per row, ad area is divided by full-page area to give page equivalents, which are then
        ' summed. The estimated cost is scaled to units of 10000.
        gtbA.Totals.AddExp("广告占版数_今年", "面积/整版面积")
        gtbA.Totals.AddExp("广告推算额_今年", "推算费用/10000")
        gtbA.VerticalTotal = TimeVertical

        Dim gtbADB As fxDataSource = gtbA.BuildDataSource()


        Dim gtbB As New SQLGroupTableBuilder("b4", "YS_广告数据")
        gtbB.ConnectionName = "监测数据库"
        gtbB.Filter = IIf(Fz(0) = "月份", LastYtdFilter, LastPeriodFilter).Replace("日期", "Ys_广告数据.日期").Replace("区域", "YS_广告数据.区域").Replace("媒体名称", "YS_广告数据.媒体名称")
        gtbB.AddTable("YS_广告数据", JoinCols, "采集_媒体列表", JoinCols, JoinModeEnum.Inner)

        For Each Item As String In Fz
            If Item = "月份" Then
                gtbB.Groups.AddExp(Item, "Ltrim(str(Month(日期)))+'月'")
            Else
                gtbB.Groups.AddDef("{YS_广告数据}." & Item)
            End If
        Next
        gtbB.Totals.AddDef("面积", "广告面积_去年")
        gtbB.Totals.AddExp("广告占版数_去年", "面积/整版面积")
        gtbB.Totals.AddExp("广告推算额_去年", "推算费用/10000")
        gtbB.VerticalTotal = TimeVertical

        Dim gtbBDB As fxDataSource = gtbB.BuildDataSource()


        ' Each source is merged into zddb by matching the Fz group values. zddb thereby gains the
        ' last-year page columns and both years' ad columns used by the expressions below.
        zddb.Combine(Fz, zddb2, Fz)
        zddb.Combine(Fz, gtbADB, Fz)
        zddb.Combine(Fz, gtbBDB, Fz)


        With Tables("输出_Table1")
            .StopRedraw()

            .DataSource = zddb

            Dim strExp As String
            ' Growth is this/last - 1, scaled by 10000, converted to Int64 and divided back, which
            ' keeps four decimals. For example, 120 against 100 gives 0.2. A result of 0, such as
            ' 100 against 100, is shown as Null, so unchanged rows appear blank.
            strExp = "Convert(([总版数_今年]/[总版数_去年]-1)*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("总版数_同比增幅", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")

            ' Average pages per publishing day is converted to an integer. A zero average is
            ' blanked the same way.
            strExp = "Convert([总版数_今年]/[出版天数_今年],'System.Int32')"
            .DataTable.DataCols.Add("日均版数_今年", GetType(Integer), "IIf(" & strExp & "=0,Null," & strExp & ")")

            strExp = "Convert([总版数_去年]/[出版天数_去年],'System.Int32')"
            .DataTable.DataCols.Add("日均版数_去年", GetType(Integer), "IIf(" & strExp & "=0,Null," & strExp & ")")

            ' The difference is taken between the two daily averages before conversion, so each
            ' average is not rounded on its own.
            strExp = "Convert([总版数_今年]/[出版天数_今年]-[总版数_去年]/[出版天数_去年],'System.Int32')"
            .DataTable.DataCols.Add("日均版数_增减数", GetType(Integer), "IIf(" & strExp & "=0,Null," & strExp & ")")

            ' Ad share is ad area over total page area, kept to four decimals.
            strExp = "Convert(([广告面积_今年]/[总面积_今年])*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("广告占版率_今年", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")

            strExp = "Convert(([广告面积_去年]/[总面积_去年])*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("广告占版率_去年", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")

            strExp = "Convert(([广告面积_今年]/[总面积_今年]-[广告面积_去年]/[总面积_去年])*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("广告占版率_变动数", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")


            strExp = "Convert(([广告占版数_今年]/[广告占版数_去年]-1)*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("广告占版数_同比增幅", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")

            strExp = "Convert(([广告推算额_今年]/[广告推算额_去年]-1)*10000,'System.Int64')/10000"
            .DataTable.DataCols.Add("广告推算额_同比增幅", GetType(Double), "IIf(" & strExp & "=0,Null," & strExp & ")")

            .Sort = TimeZd

            Dim ZdL As String() = {"总版数_今年", "总版数_去年", "总版数_同比增幅", "日均版数_今年", "日均版数_去年", "日均版数_增减数", "广告占版数_今年", "广告占版数_去年", "广告占版数_同比增幅", "广告占版率_今年", "广告占版率_去年", "广告占版率_变动数", "广告推算额_今年", "广告推算额_去年", "广告推算额_同比增幅"}

            Dim colOrder As New List(Of String)
            colOrder.AddRange(Fz)
            colOrder.AddRange(ZdL)

            ' Group columns come first, then the ZdL columns, in that order. Every name in
            ' colOrder must exist as a column, or the lookup fails.
            For i As Integer = 0 To colOrder.Count - 1
                .Cols(colOrder(i)).Move(i)
            Next

            ' Walking backwards removes every column after the ordered ones, including raw totals
            ' such as 总面积 and 广告面积. Removing from the end keeps the indexes still to be visited
            ' valid.
            For i As Integer = .Cols.Count - 1 To colOrder.Count Step -1
                .Cols.Remove(.Cols(i).Name)
            Next

            .DataTable.Save()
            .ResumeRedraw()

        End With


    End Function

    ''' <summary>
    ''' Args(0) is cut at the first "§" and split on "ㄉ". Field 1 holds the groups, 2 the totals, 3
    ''' extra SQL, 4 to 7 builder flags, and 8 to 11 the money and area conversion settings.
    ''' </summary>
    Function ATJ_FZ(Args() As Object) As Object '输出_Table1
        RibbonMenu.StatusBar.Message2 = "正在统计, 请稍候...".PadLeft(30)
        ' DoEvents lets the status message paint before the query blocks the interface.
        Application.DoEvents()
        Dim strArgs As String() = Args(0).Split("§")
        strArgs = strArgs(0).Split("ㄉ")
        Dim Name, Caption, Summary, DateGroup As String
        Dim Tb As Table
        Dim str, fml As String
        Dim tjb2 As New SQLGroupTableBuilder("tjb", "YS_广告数据")
        tjb2.ConnectionName = "监测数据库"
        Dim str_sql As String = strArgs(3)
        If str_sql = "" Then
            tjb2.Filter = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx")
        Else
            ' The extra condition is wrapped in parentheses so any "or" inside it stays within the
            ' and-chain of the four stored filters.
            tjb2.Filter = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx") & " and (" & str_sql & ")"
        End If

        tjb2.GroupProportion = CBool(strArgs(4))
        tjb2.SamePeriodGrowth = CBool(strArgs(5))
        tjb2.CircleGrowth = CBool(strArgs(6))
        tjb2.VerticalTotal = CBool(strArgs(7))

        str = strArgs(1)

        Dim groups As String()
        groups = str.Split("|")

        Dim item As String()

        For Each groupInfo As String In groups

            ' Each group entry is "name;caption;date grouping". For example, "日期;;月" groups 日期 by
            ' month with caption 日期. An unlisted date grouping leaves grp at its default value.
            item = groupInfo.Split(";")

            Name = item(0)
            Caption = item(1)
            DateGroup = item(2)

            Dim grp As DateGroupEnum = Nothing

            Select Case DateGroup
                Case "年"
                    grp = DateGroupEnum.Year
                Case "季"
                    grp = DateGroupEnum.Quarter
                Case "月"
                    grp = DateGroupEnum.Month
                Case "周"
                    grp = DateGroupEnum.Week
                Case "日"
                    grp = DateGroupEnum.Day
            End Select

            tjb2.Groups.AddDef(Name, grp, IIf(Caption = "", Name, Caption))
        Next

        Dim sums As String() = strArgs(2).Split("|")

        Dim sumItem As String()

        For Each sumInfo As String In sums

            sumItem = sumInfo.Split(";")

            Name = sumItem(0)
            Caption = sumItem(1)
            Summary = sumItem(2)

            ' Any summary text other than the four listed falls back to Sum.
            Dim Agg As AggregateEnum = AggregateEnum.Sum

            Select Case Summary
                Case "累计值"
                    Agg = AggregateEnum.CumulativeSum
                Case "平均值"
                    Agg = AggregateEnum.Average
                Case "最大值"
                    Agg = AggregateEnum.Max
                Case "最小值"
                    Agg = AggregateEnum.Min
            End Select

            ' The branches are checked in order. Names containing 刊例 or 推算 are scaled to 10000s
            ' first. Area then takes a divisor in field 10, or else a formula from Mjbds in field
            ' 11, so the divisor wins when both are given. VB And does not short-circuit, so each
            ' field named in a reached condition must exist in the argument string.
            If strArgs(8) = "True" And (Name.Contains("刊例") Or Name.Contains("推算")) Then
                tjb2.Totals.AddExp(Name, "[" & Name & "]/10000", IIf(Caption = "", Name, Caption), Agg)
            ElseIf (strArgs(9) = "True") And Name = "面积" And strArgs(10) <> "" Then
                tjb2.Totals.AddExp("面积", "[面积]/" & strArgs(10), IIf(Caption = "", Name, Caption), Agg)
            ElseIf (strArgs(9) = "True") And Name = "面积" And strArgs(11) <> "" Then
                fml = Functions.Execute("Mjbds", strArgs(11))
                tjb2.Totals.AddExp("面积", fml, IIf(Caption = "", Name, Caption), Agg)
            Else
                tjb2.Totals.AddDef(Name, Agg, IIf(Caption = "", Name, Caption))
            End If
        Next


        Tb = Tables("输出_Table1")
        ' The config value 明细 redirects the result to the detail window's table.
        If ProjectConfig.GetConfigValue("tjly", "") = "明细" Then Tb = Tables("查询窗口_Table5")

        With Tb
            .DataSource = tjb2.BuildDataSource()
            ' Clearing Sort leaves the rows in the order the builder returns them.
            .Sort = ""
            Functions.Execute("Format", Tb)
            RibbonMenu.StatusBar.Reset()
        End With
    End Function
End Module
