Option Compare Text

Imports Foxtable
Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Partial Public Module UserCode
    ''' <summary>
    ''' Args(0) is split at "§", and the first part is split at "ㄉ" into fields; fields 1 to 28 are
    ''' used and field 0 is ignored. One grouped total is built per cross item and per period. The
    ''' totals are combined into 输出_Table1, which then gets ratio, change and growth columns before
    ''' it is sorted, formatted and saved.
    ''' </summary>
    Function ATJ_XL(ByVal Args() As Object)

        Foxtable.RibbonMenu.StatusBar.Message1 = "数据统计中"
        Application.DoEvents()

        Dim arr() As String = Args(0).Split("§")
        arr = arr(0).Split("ㄉ")

        Dim KNSJ As Boolean '跨年数据
        Dim bHJ As Boolean '是否横向合计
        Dim Time As System.DateTime '开始日期
        Dim Time1 As System.DateTime '结束日期
        Dim Time2 As Integer '年季月周数
        Dim Time3 As Integer '年季月周的数量
        Dim sTjTjX As DateTime '统计条件的时间
        Dim bQxX As Boolean '是否分季
        Dim bQxY As Boolean '是否分月
        Dim bQxZ As Boolean '是否分周
        Dim sFzXm As String '分组项目
        Dim sCustZdyBhXmz As String '自定义统计字段
        Dim tjzb As String '统计指标
        Dim bFyWy As Boolean '费用支持万元
        Dim bMjYb As Boolean '面积支持亿为单位
        Dim nLJZ As Decimal
        Dim sCustumText As String
        Dim bJGBL As Boolean '是否设置结构比例
        Dim sJgblText As String
        Dim bJGBH As Boolean '是否设置结构变化
        Dim sJgbhText As String
        Dim bFJCB As Boolean '分解成本
        Dim sFeblText As String
        Dim bFEBH As Boolean '是否设置份额变化
        Dim sFebhText As String
        Dim bPJZZL As Boolean '是否列增长率
        Dim yZzl As String
        Dim bLJ As Boolean '是否纵向累计
        Dim sQxTj As String '统计条件

        ' Fields are converted implicitly from text, so boolean fields must read True/False and
        ' date fields must parse as dates. An empty field 15 gives 0.
        KNSJ = arr(1)
        bHJ = arr(2)
        Time = arr(3)
        Time1 = arr(4)
        Time3 = arr(5)
        sTjTjX = arr(6)
        bQxX = arr(7)
        bQxY = arr(8)
        bQxZ = arr(9)
        sFzXm = arr(10)
        sCustZdyBhXmz = arr(11)
        tjzb = arr(12)
        bFyWy = arr(13)
        bMjYb = arr(14)
        nLJZ = IIf(arr(15) = "", 0, arr(15))
        sCustumText = arr(16)
        bJGBL = arr(17)
        sJgblText = arr(18)
        bJGBH = arr(19)
        sJgbhText = arr(20)
        bFJCB = arr(21)
        sFeblText = arr(22)
        bFEBH = arr(23)
        sFebhText = arr(24)
        bPJZZL = arr(25)
        yZzl = arr(26)
        bLJ = arr(27)
        sQxTj = arr(28)

        Dim iJd As Integer '进度
        Dim iCol As Integer
        Dim sortCol1 As String
        Dim zTjTj As String '排序条件
        Dim yTj As String '季月周统计条件
        Dim tjtj As String '全年或全季度统计条件
        Dim tmpTjTj As String '季月统计条件
        Dim sTjbdx As String
        Dim sj As String '年季月周

        '======统计对象中的横向项目
        Dim arrCity() As String
        Dim arrCity1() As String
        Dim sCity As String

        Dim nDs As Integer
        Dim Obj1 As Table '生成对象

        'DataTable、DataSource变量
        Dim Tb1 As DataTable
        Dim Ds1() As fxDataSource
        Dim x As Integer

        ' In cross-year mode the same date window is compared across Time3+1 years. For example,
        ' Time 2024-01-01, Time1 2024-03-31 and Time3=2 give three windows for 2022, 2023 and
        ' 2024, joined by " or ", with the leading " or " then removed.
        If KNSJ Then '分年
            Time2 = Time.Year
            sj = "年"
            yTj = "日期>='" & Time & "' and 日期<='" & Time1 & "'"
            For ny As Integer = Time3 To 0 Step -1
                tjtj = tjtj & " or (" & yTj.Replace(Time, Time.AddYears(0 - ny)).Replace(Time1, Time1.AddYears(0 - ny)) & ")"
            Next
            tjtj = tjtj.Remove(0, 4)
        Else
            ' Otherwise the range is the year of sTjTjX up to that date, split by quarter, month
            ' or week. Time3 = Time2-1 makes the periods run from 1 to Time2; a May date by month
            ' gives Time2=5, Time3=4 and five periods.
            tjtj = "日期<='" & sTjTjX & "' and Year(日期)= " & sTjTjX.Year
            If bQxX Then '分季
                sj = "季"
                Time2 = DatePart(DateInterval.Quarter, sTjTjX, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                yTj = tjtj & " and DatePart(q,日期)=" & Time2
            ElseIf bQxY Then '分月
                sj = "月"
                Time2 = sTjTjX.Month
                yTj = tjtj & " and DatePart(m,日期)=" & Time2
            ElseIf bQxZ Then '分周
                sj = "周"
                Time2 = DatePart(DateInterval.WeekOfYear, sTjTjX, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                yTj = tjtj & " and DatePart(ww,日期)=" & Time2
            End If
            Time3 = Time2 - 1
        End If

        ' The permission conditions held in the Rqqx, Mtqx, Hyqx and Bmqx variables are always
        ' added, and a user condition is parenthesized first.
        If sQxTj = "" Then
            sQxTj = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx")
        Else
            sQxTj = "(" & sQxTj & ") and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx")
        End If

        ' tjtj covers the whole range and is used for counting and listing cross items. sQxTj is
        ' narrowed to the current period and rewritten for each period in the loop.
        tjtj = sQxTj & " and (" & tjtj & ")"
        sQxTj = sQxTj & " and (" & yTj & ")"

        '横向项目数量超过30个时不允许统计
        If sCustZdyBhXmz <> "" Then
            ' More than 30 distinct cross items stops the run before any table is built.
            Tb1 = Functions.Execute("Data", "select count(distinct " & sCustZdyBhXmz & ") as A from ys_广告数据 where " & tjtj)
            If Tb1.DataRows(0)("A") > 30 Then
                RibbonMenu.StatusBar.Reset()
                MessageBox.Show("为保证统计结果直观有效, 生成的垂直列项目不得超过30个! 请重新定义统计条件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return Nothing
            End If
        End If

        ' "费用" totals become an expression divided by 10000. "面积" totals are divided by nLJZ, or
        ' replaced by the custom expression that Mjbds returns.
        If tjzb.Contains("费用") And bFyWy = True Then '费用支持万元
            tjzb = tjzb + "/10000"
        ElseIf tjzb = "面积" And bMjYb = True Then '面积支持亿为单位
            If nLJZ > 0 Then
                tjzb = "面积/" & nLJZ
            ElseIf sCustumText <> "" Then
                tjzb = Functions.Execute("Mjbds", sCustumText)
            End If
        End If

        Obj1 = Tables("输出_Table1")
        arrCity1 = sFzXm.Split(",")

        ' Redraw stays off until ResumeRedraw, after all columns are added and moved.
        Obj1.StopRedraw()

        If sCustZdyBhXmz <> "" Then
            Functions.Execute("Query", "select distinct " & sCustZdyBhXmz & " from ys_广告数据 where " & tjtj, sCustZdyBhXmz)
        End If
        ' The item list always begins with 总体, then the distinct values read from the "List"
        ' variable, for example "总体|北京|上海".
        sTjbdx = IIf(sCustZdyBhXmz <> "", "总体|" & Vars.Var("List"), "总体")
        arrCity = sTjbdx.Split("|")

        RibbonMenu.StatusBar.ProgressBar.Visible = True
        RibbonMenu.StatusBar.ProgressBar.Maximum = arrCity.Length
        ' There is one data source per item per period; the ReDim upper bound leaves one spare
        ' slot.
        ReDim Ds1(arrCity.Length * (Time3 + 1))
        nDs = 0
        For Each sCity In arrCity

            Dim YJG As String
            For x = Time3 To 0 Step -1
                ' Total column names follow the pattern item_period-unit. Item 北京, Time2=5, x=1
                ' and sj=月 give "北京_4月"; without a cross field the name is "§4月".
                YJG = IIf(sCustZdyBhXmz <> "", sCity + "_", "§") & (Time2 - x) & sj

                ' And binds tighter than Or here, so "_值" is added when bFJCB or bPJZZL is set, or
                ' when cross items, bJGBL and a non-总体 item all hold.
                If (bFJCB Or bPJZZL Or sCustZdyBhXmz <> "" And bJGBL = True And sCity <> "总体") Then
                    YJG += "_值"
                End If

                '循环时把统计条件改为对应年季月周
                tmpTjTj = ""
                If KNSJ = True Then
                    ' In the other modes the period number is replaced in the filter text, so
                    ' "DatePart(m,日期)=5" becomes "=4" when x=1.
                    tmpTjTj = sQxTj.Replace(Time, Time.AddYears(0 - x)).Replace(Time1, Time1.AddYears(0 - x))
                Else
                    tmpTjTj = sQxTj.Replace("=" & Time2, "=" & (Time2 - x))
                End If

                If sCity <> "总体" Then
                    ' Quotes in the item value are doubled inside the SQL literal.
                    tmpTjTj = tmpTjTj & " and " & sCustZdyBhXmz & "='" & sCity.Replace("'", "''") & "'"
                End If

                '生成对象
                Dim sb As New SQLGroupTableBuilder("tjb", "YS_广告数据")
                sb.ConnectionName = "监测数据库"
                sb.Filter = tmpTjTj
                For Each i As String In arrCity1
                    sb.Groups.AddDef(i)
                Next

                ' Each source has the same grouping columns and one total column named YJG, built
                ' from the tjzb expression.
                sb.Totals.AddExp(YJG, tjzb, False)

                sb.VerticalTotal = IIf(bLJ = True, True, False)
                ' bFJCB turns on group proportions. Their columns, named with "gpr" or "gdr", are
                ' pruned and renamed below.
                sb.GroupProportion = IIf(bFJCB, True, False)

                Ds1(nDs) = sb.BuildDataSource
                nDs += 1
            Next
            iJd += 1
            RibbonMenu.StatusBar.ProgressBar.Value = iJd
            Application.DoEvents()
            RibbonMenu.StatusBar.Message2 = " " + Format(iJd / arrCity.Length, "Percent")
            Application.DoEvents()
        Next

        '合并数据源
        For iDs As Integer = 1 To arrCity.Length * (Time3 + 1) - 1
            ' Merges every other source into Ds1(0) on the grouping columns, giving one row per
            ' group and one column per item and period.
            Ds1(0).Combine(arrCity1, Ds1(iDs), arrCity1)
        Next
        Obj1.DataSource = Ds1(0)

        '处理分解成本值
        If bFJCB And arrCity1.Length > 2 Then

            '删除分解成本值
            For iGrp As Integer = 0 To arrCity1.Length - 3
                ' Proportion columns are removed for all groups except the last two. With groups
                ' A,B,C, only the columns containing "Agpr" go.
                For iDel As Integer = Obj1.Cols.Count - 1 To 0 Step -1
                    Dim tmpcol As Col = Obj1.Cols(iDel)
                    If tmpcol.Name.Contains(arrCity1(iGrp) + "gpr") Then
                        Obj1.Cols.Remove(tmpcol.Name)
                    End If
                Next
            Next
        End If

        ' The default sort is descending on the column at position group count + Time3. With the
        ' sources combined in build order, that is 总体's latest period.
        zTjTj = Obj1.Cols(arrCity1.Length + Time3).Name + " Desc"
        iJd = 0
        ' iCol starts at the last grouping column, and each Move below places the next column
        ' right after the previous one.
        iCol = arrCity1.Length - 1

        For Each i As String In arrCity
            For j As Integer = Time3 To 0 Step -1

                Dim YJG As String
                YJG = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j) & sj

                If (bFJCB Or bPJZZL Or sCustZdyBhXmz <> "" And bJGBL = True And i <> "总体") Then
                    YJG += "_值"
                End If

                ' The caption drops "§", so "§4月" is shown as "4月".
                Obj1.DataTable.DataCols(YJG).Caption = YJG.Replace("§", "")
                iCol = iCol + 1
                Obj1.Cols(YJG).Move(iCol)

                If bJGBL = True And i <> "总体" Then '结构比例
                    Dim QK, HJ As String
                    QK = i & "_" & (Time2 - j) & "_jgbl"
                    ' The total's name gets "_值" exactly when 总体's own column did, because the
                    ' bJGBL branch of the suffix rule skips 总体.
                    HJ = "总体_" & (Time2 - j) & sj & IIf(bFJCB = True Or bPJZZL = True, "_值", "")

                    ' Structure ratio is the item total divided by 总体's total for the same period;
                    ' it is null when 总体 is 0 or below.
                    Obj1.DataTable.DataCols.Add(QK, GetType(Double), "IIf([" + HJ + "]>0,[" + YJG + "]/[" + HJ + "],Null)")
                    Obj1.DataTable.DataCols(QK).Caption = i & "_" & (Time2 - j) & sj & "_" & IIf(sJgblText = "", "结构比例", sJgblText)
                    iCol = iCol + 1
                    Obj1.Cols(QK).Move(iCol)

                    ' There is no earlier period for j=Time3, so no change column is made for it.
                    ' The change is the current ratio minus the previous one (0.30 vs 0.25 gives
                    ' 0.05). It is null if either ratio is 0 or below, or if they are equal.
                    If bJGBH = True And Not (j = Time3) Then '结构变化
                        Dim QK1, JX, JX1 As String
                        QK1 = i & "_" & (Time2 - j) & "_jgbh"
                        JX = i & "_" & (Time2 - j) & "_jgbl"
                        JX1 = i & "_" & (Time2 - j - 1) & "_jgbl"

                        Obj1.DataTable.DataCols.Add(QK1, GetType(Double), "IIf([" + JX1 + "]>0 and [" + JX + "]>0,IIf([" + JX + "]-[" + JX1 + "]=0,Null,([" + JX + "]-[" + JX1 + "])),Null)")
                        Obj1.DataTable.DataCols(QK1).Caption = i & "_" & (Time2 - j) & sj & "_" & IIf(sJgbhText = "", "结构变化", sJgbhText)
                        iCol = iCol + 1
                        Obj1.Cols(QK1).Move(iCol)
                    End If

                End If

                If bFJCB = True Then '份额比例
                    Dim YJG1 As String
                    YJG1 = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j) & sj & "_值gdr"

                    '分组含占比
                    If arrCity1.Length > 1 Then
                        ' With more than one group, the share column comes from the second-to-last
                        ' group's proportion, for example "北京_5月_值Agpr" for groups A,B.
                        YJG1 = YJG1.Replace("值gdr", "值" + arrCity1(arrCity1.Length - 2) + "gpr")
                    End If

                    Obj1.DataTable.DataCols(YJG1).Caption = IIf(sCustZdyBhXmz <> "", i + "_", "") & (Time2 - j) & sj & "_" & IIf(sFeblText = "", "份额比例", sFeblText)
                    iCol = iCol + 1
                    Obj1.Cols(YJG1).Move(iCol)

                    If bFEBH = True And Not (j = Time3) Then '份额变化
                        Dim YJG2, YJG3 As String
                        YJG2 = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j) & "_febh"
                        ' The previous period's share column is found by swapping the period text,
                        ' "5月" to "4月".
                        YJG3 = YJG1.Replace((Time2 - j) & sj, (Time2 - j - 1) & sj)

                        Obj1.DataTable.DataCols.Add(YJG2, GetType(Double), "IIf([" + YJG3 + "]>0 and [" + YJG1 + "]>0,IIf([" + YJG1 + "]-[" + YJG3 + "]=0,Null,([" + YJG1 + "]-[" + YJG3 + "])),Null)")
                        Obj1.DataTable.DataCols(YJG2).Caption = IIf(sCustZdyBhXmz <> "", i + "_", "") & (Time2 - j) & sj & "_" & IIf(sFebhText = "", "份额变化", sFebhText)
                        iCol = iCol + 1
                        Obj1.Cols(YJG2).Move(iCol)

                    End If

                End If

                If bPJZZL And Not (j = Time3) Then '增长率
                    Dim zhyj As String = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j) & "_zzl"
                    Dim yj1 As String = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j) & sj & "_值"
                    Dim yj2 As String = IIf(sCustZdyBhXmz <> "", i + "_", "§") & (Time2 - j - 1) & sj & "_值"
                    ' Growth is current/previous-1, so 120 over 100 gives 0.2. It is null when
                    ' either value is 0 or below, or when the growth is exactly zero.
                    Obj1.DataTable.DataCols.Add(zhyj, GetType(Double), "IIf([" + yj2 + "]>0 and [" + yj1 + "]>0,IIf([" + yj1 + "]/[" + yj2 + "]-1=0,Null,[" + yj1 + "]/[" + yj2 + "]-1),Null)")
                    Obj1.DataTable.DataCols(zhyj).Caption = IIf(sCustZdyBhXmz <> "", i + "_", "") & (Time2 - j) & sj & "_" & IIf(yZzl = "", "增幅", yZzl)
                    iCol = iCol + 1
                    Obj1.Cols(zhyj).Move(iCol)
                End If

            Next
            ' iJd was reset to 0 earlier, so the progress bar counts items a second time.
            iJd += 1
            RibbonMenu.StatusBar.ProgressBar.Value = iJd
            Application.DoEvents()
            RibbonMenu.StatusBar.Message2 = " " + Format(iJd / arrCity.Length, "Percent")
            Application.DoEvents()
        Next

        ' Builds the header rows from the captions set above.
        Obj1.DataTable.BuildHeader()

        If arrCity1.Length > 1 Then
            For i As Integer = 0 To arrCity1.Length - 2

                sortCol1 += "," + arrCity1(i)

            Next
            ' The table is sorted by every grouping column except the last, then by the descending
            ' column; groups 地区,媒体 give "地区,<column> Desc".
            zTjTj = sortCol1.Trim(",") + "," + zTjTj

        End If
        Obj1.Sort = zTjTj
        Obj1.ResumeRedraw()
        ' Formatting runs after redraw resumes, and the result is then saved.
        Functions.Execute("Format", Obj1)

        Obj1.DataTable.Save()

        RibbonMenu.StatusBar.Reset()
        Return Nothing

    End Function

End Module
