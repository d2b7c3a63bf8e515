' Handles double-clicks on a report tree. Level-1 nodes under fz, jc and xl store a config value
' and open a statistics form. Nodes under kh build customer-flow SQL for each region and media
' pair and load the results into 输出_Table1. Nodes named gs… build current, year-to-date and
' prior-year date filters and pass them to report functions. Both report branches read their
' settings from the G1 cell of the first _查询 row, split on § and then on ㄉ, and the kh branch
' writes its filters back into G2. With Option Compare Text, every string = and <> below, such as
' kh(0) = "True", ignores case.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode
    ''' <summary>
    ''' The first If block acts only on level-1 nodes. The second acts on any deeper node whose name
    ''' starts with gs, so a level-1 gs node first runs through the Select Case on its parent's name
    ''' and then reaches the second block.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_a14b160e(ByVal e As Foxtable.TreeViewEventArgs)
        If e.Node.Level = 1 Then
            ' G2 is cleared on every level-1 double-click, so it is non-empty only after the kh
            ' branch reaches the point where it writes G2 back.
            Tables("_查询")(0, "G2") = ""
            Dim Index As Integer = e.Node.Index
            Select Case e.Node.ParentNode.Name
                Case "fz"
                    ' The node's position among its siblings is passed with the list file name to
                    ' MailStr, and the result is saved under tjly before the matching form is
                    ' opened.
                    ProjectConfig.SaveConfigValue("tjly", Functions.Execute("MailStr", Index, "FztjList.Txt"))
                    Forms("分组统计").Open()
                Case "jc"
                    ProjectConfig.SaveConfigValue("tjly", Functions.Execute("MailStr", Index, "JctjList.Txt"))
                    Forms("交叉统计").Open()
                Case "xl"
                    ProjectConfig.SaveConfigValue("tjly", Functions.Execute("MailStr", Index, "XltjList.Txt"))
                    Forms("序列统计").Open()
                Case "kh"
                    ' kh0 is the settings entry: it only opens the settings form and builds
                    ' nothing.
                    If e.Node.Name = "kh0" Then
                        Forms("统计设置").Open()
                        Exit Sub
                    End If
                    ' G1 must hold exactly two §-separated parts. The first part must split on ㄉ
                    ' into 10 fields, which the copy loops below assign in order: region, ad
                    ' types, statistic start and end, comparison start and end, and four customer
                    ' flags.
                    Dim s() As String = Tables("_查询")(0, "G1").Split("§")
                    If s.Length <> 2 Then
                        MessageBox.Show("统计分析设置不完整, 请点击【客户分析设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    ElseIf s(0).Split("ㄉ").Length <> 10 Then
                        MessageBox.Show("客户流向分析设置不完整, 请点击【客户分析设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    Dim t() As String = s(0).Split("ㄉ") '目的设置区域
                    Dim tt(2) As String '统计条件: 区域,广告类型
                    For i As Integer = 0 To 1
                        tt(i) = t(i)
                    Next
                    Dim tjqj(4) As String '统计区间: 统计区间起, 统计区间止, 对比区间起, 对比区间止
                    For i As Integer = 0 To 3
                        tjqj(i) = t(i + 2)
                    Next
                    ' Dates are doubled on single quotes because they are pasted into SQL text.
                    ' The escaped rq values, not tjqj, are what s1 contains and what the s2
                    ' Replace searches for.
                    Dim rq(4) As String '统计区间(SQL文本)
                    For i As Integer = 0 To 3
                        rq(i) = Replace(tjqj(i), "'", "''")
                    Next
                    Dim kh(4) As String '客户设置: 品牌, 广告主, 刊例费用, 推算费用
                    For i As Integer = 0 To 3
                        kh(i) = t(i + 6)
                    Next
                    ' kh(0) = "True" selects brand as the customer column, and anything else
                    ' selects the advertiser. kh(2) = "True" sums list-price cost, and anything
                    ' else sums the estimated cost.
                    Dim khField As String = IIf(kh(0) = "True", "品牌", "广告主") '设置客户
                    Dim sumField As String = IIf(kh(2) = "True", "刊例费用", "推算费用") '设置金额
                    ' s1 is the statistic-period WHERE text: the four Vars conditions, no 未监测
                    ' customers, positive amounts only, one region, the ad types quoted by
                    ' InListText, and the date range. Example: types A,B give 广告类型 in ('A','B').
                    Dim s1 As String = Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") & " and " & Vars.Var("Hyqx") & " and " & Vars.Var("Bmqx") & " and " & khField & "<>'未监测' and " & sumField & ">0 and 区域='" & Replace(tt(0), "'", "''") & "' and 广告类型 in (" & InListText(tt(1)) & ") And 日期>='" & rq(0) & "' and 日期<='" & rq(1) & "'"
                    Dim DbSourceStr As String = "(select 区域,媒体名称,一级行业 as 行业," & khField & " as 客户,sum(面积) As 面积,sum(刊例费用) As 刊例费用,sum(推算费用) As 推算费用 from YS_广告数据 where " & s1 & " group by 区域,媒体名称,一级行业," & khField & ") A"
                    ' The comparison filter is made by swapping the statistic-period date range
                    ' in s1 for the comparison-period one, so every other condition stays the
                    ' same as in s1.
                    Dim s2 As String = s1.Replace("日期>='" & rq(0) & "' and 日期<='" & rq(1) & "'", "日期>='" & rq(2) & "' and 日期<='" & rq(3) & "'")
                    ' DbSourceStr2 is the same grouped subquery over the comparison period. The
                    ' Replace works because s1 appears verbatim inside DbSourceStr.
                    Dim DbSourceStr2 As String = DbSourceStr.Replace(s1, s2)
                    ' G2 is written before the kh2 comparison check and the empty-data check, so
                    ' it is updated even when the report stops at either check.
                    Tables("_查询")(0, "G2") = e.Node.Text & "§" & khField & "§" & s1 & "§" & s2
                    ' The kh2 report compares two periods, so both comparison dates must be set;
                    ' kh1 only uses the statistic period.
                    If e.Node.Name = "kh2" And (tjqj(2) = "" Or tjqj(3) = "") Then
                        MessageBox.Show("客户管理分析必须设置数据对比区间! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    ' Each distinct region and media pair in the statistic period gets its own SQL
                    ' pass below, and the number of pairs sets the progress bar maximum.
                    Dim dt As Foxtable.DataTable = Functions.Execute("Data", "Select distinct 区域,媒体名称 from YS_广告数据 where " & s1)
                    If dt.DataRows.Count = 0 Then
                        MessageBox.Show("系统在数据库中没有找到您需要的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    RibbonMenu.StatusBar.Message1 = "正在统计..."
                    System.Windows.Forms.Application.DoEvents()
                    RibbonMenu.StatusBar.ProgressBar.Visible = True '设置总进度条可见
                    RibbonMenu.StatusBar.ProgressBar.Maximum = dt.DataRows.Count
                    Dim t0 As Table = Tables("输出_Table1")
                    ' Redraw stays stopped through the whole loop, the sort and the save, and
                    ' ResumeRedraw at the end is reached only on this path.
                    t0.StopRedraw()
                    ' The comparison period is shown in the heading for every node except kh1.
                    e.Form.Controls("Label16").Text = "【客户流向分析】 统计区间: " & tjqj(0) & " 至 " & tjqj(1) & IIf(e.Node.Name = "kh1", "", "  对比区间: " & tjqj(2) & " 至 " & tjqj(3))

                    Dim DbDest1, DbDest2 As String '目的地sql语句
                    ' For each pair, DbDest1 is a join fragment that ends just before its ON
                    ' clause, so each use appends ON Z.客户=Y.客户 AND Z.行业=Y.行业. DbDest2 is the full
                    ' report query for that pair.
                    For j As Integer = 0 To dt.DataRows.Count - 1
                        Dim regionName As String = Replace(dt.DataRows(j)("区域"), "'", "''")
                        Dim mediaName As String = Replace(dt.DataRows(j)("媒体名称"), "'", "''")
                        ' s5 writes the pair as constants plus an industry column, and WITH
                        ' ROLLUP's total row (grouping = 1) is labelled 小计. s6, s7 and s8 build
                        ' the same expression qualified by alias Z, Y or A for the joined
                        ' subqueries.
                        Dim s5 As String = "'" & regionName & "' as 区域,'" & mediaName & "' as 媒体名称,case when grouping(行业)=1 then '小计' else 行业 end "
                        Dim s6 As String = s5.Replace("行业", "Z.行业")
                        Dim s7 As String = s5.Replace("行业", "Y.行业")
                        Dim s8 As String = s5.Replace("行业", "A.行业")
                        ' kh1 compares this media with the other media of the same region during
                        ' the statistic period.
                        If e.Node.Name = "kh1" Then
                            ' Z holds this media's customers by industry. Y holds the customers of
                            ' the other media in the region, summed per industry and customer.
                            DbDest1 = "(SELECT * FROM " & DbSourceStr & " where 区域='" & regionName & "' and 媒体名称='" & mediaName & "') Z LEFT JOIN (SELECT 行业,客户,sum(面积) as 面积,sum(刊例费用) as 刊例费用,sum(推算费用) as 推算费用 FROM " & DbSourceStr & " WHERE 区域='" & regionName & "' and 媒体名称<>'" & mediaName & "' group by 行业,客户) Y"
                            ' H lists every industry seen plus 小计, so report rows exist even where
                            ' a group is empty. A counts Z customers matched in Y (shared), and B
                            ' counts those without a match (exclusive). C uses the join flipped to
                            ' RIGHT and counts Y customers absent from this media. Shares divide
                            ' by the Z totals, areas by 整版面积 from 采集_媒体列表, and amounts by 10000.
                            DbDest2 = "Select H.区域,H.媒体名称,H.行业 As 行业类别,Z1 As 客户总量_客户数,Round(Z2/整版面积,2) As 客户总量_广告占版,Round(Z3/10000,2) As 客户总量_广告额,A1 as 重叠客户_客户数_值,Round(A1*1.0/Z1*1.0,4) as 重叠客户_客户数_贡献率,Round(A2/整版面积,2) As 重叠客户_广告占版_值,Round(A2/Z2,4) as 重叠客户_广告占版_贡献率,Round(A3/10000,2) As 重叠客户_广告额_值,Round(A3/Z3,4) as 重叠客户_广告额_贡献率,B1 as 独家客户_客户数_值,Round(B1*1.0/Z1*1.0,4) as 独家客户_客户数_贡献率,Round(B2/整版面积,2) as 独家客户_广告占版_值,Round(B2/Z2,4) as 独家客户_广告占版_贡献率,Round(B3/10000,2) as 独家客户_广告额_值,Round(B3/Z3,4) as 独家客户_广告额_贡献率,C1 as 缺少客户_客户数,Round(C2/整版面积,2) as 缺少客户_广告占版,Round(C3/10000,2) as 缺少客户_广告额 from (select distinct '" & regionName & "' as 区域,'" & mediaName & "' as 媒体名称,一级行业 as 行业 from YS_广告数据 where " & s1 & " union select '" & regionName & "' as 区域,'" & mediaName & "' as 媒体名称,'小计' as 行业) H left join (select " & s5 & "as 行业,Count(客户) as Z1,sum(面积) as Z2,Sum(" & sumField & ") as Z3 from " & DbSourceStr & " where 区域='" & regionName & "' and 媒体名称='" & mediaName & "' group by 行业 with rollup) Z on H.行业=Z.行业 left join (SELECT " & s6 & "as 行业,count(Z.客户) AS A1,sum(Z.面积) AS A2,sum(Z." & sumField & ") as A3 from (" & DbDest1 & " ON Z.客户=Y.客户 AND Z.行业=Y.行业) where Y.客户 is not null and Y.行业 is not null GROUP BY Z.行业 with rollup) A on H.行业=A.行业 left join (SELECT " & s6 & "as 行业,count(Z.客户) AS B1,sum(Z.面积) AS B2,sum(Z." & sumField & ") as B3 from (" & DbDest1 & " ON Z.客户=Y.客户 AND Z.行业=Y.行业) where Y.客户 is null and Y.行业 is null GROUP BY Z.行业 with rollup) B on H.行业=B.行业 left join (SELECT " & s7 & "as 行业,count(Y.客户) AS C1,sum(Y.面积) AS C2,sum(Y." & sumField & ") as C3 from (" & DbDest1.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.行业=Y.行业) where Z.客户 is null and Z.行业 is null GROUP BY Y.行业 with rollup) C on H.行业=C.行业 left join 采集_媒体列表 D on H.区域=D.区域 and H.媒体名称=D.媒体名称"
                        Else
                            ' Outside kh1, Z is this media in the statistic period and Y is the
                            ' same media in the comparison period.
                            DbDest1 = "(Select * FROM " & DbSourceStr & " where 区域='" & regionName & "' and 媒体名称='" & mediaName & "') Z LEFT OUTER JOIN (SELECT * FROM " & DbSourceStr2 & " WHERE 区域='" & regionName & "' and 媒体名称='" & mediaName & "') Y"
                            ' A counts customers present in both periods, B those only in the
                            ' current period, and C those only in the comparison period. D counts
                            ' the C customers found with the same industry on another media of the
                            ' region in the statistic period, and C1-D1 gives the rest. Example:
                            ' C1=10 and D1=4 give 0.4, and 6 at 0.6.
                            DbDest2 = "select H.区域,H.媒体名称,H.行业 As 行业类别,Z1 As 客户总量_客户数,Round(Z2/整版面积,2) As 客户总量_广告占版,Round(Z3/10000,2) As 客户总量_广告额,A1 as 稳定客户_客户数_值,Round(A1*1.0/Z1*1.0,4) as 稳定客户_客户数_贡献率,Round(A2/整版面积,2) as 稳定客户_广告占版_值,Round(A2/Z2,4) as 稳定客户_广告占版_贡献率,Round(A3/10000,2) as 稳定客户_广告额_值,Round(A3/Z3,4) as 稳定客户_广告额_贡献率,B1 as 新增客户_客户数_值,Round(B1*1.0/Z1*1.0,4) as 新增客户_客户数_贡献率,Round(B2/整版面积,2) as 新增客户_广告占版_值,Round(B2/Z2,4) as 新增客户_广告占版_贡献率,Round(B3/10000,2) as 新增客户_广告额_值,Round(B3/Z3,4) as 新增客户_广告额_贡献率,C1 as 流失客户_客户数,D1 as 流失客户_转投客户_客户数,Round(D1*1.0/C1*1.0,4) as 流失客户_转投客户_占比,C1-D1 as 流失客户_自然流失客户_客户数,Round((C1-D1)*1.0/C1*1.0,4) as 流失客户_自然流失客户_占比 from (select distinct '" & regionName & "' as 区域,'" & mediaName & "' as 媒体名称,一级行业 as 行业 from YS_广告数据 where (" & s1 & ") or (" & s2 & ") union select '" & regionName & "' as 区域,'" & mediaName & "' as 媒体名称,'小计' as 行业) H left join (select " & s5 & "as 行业,Count(客户) As Z1,sum(面积) As Z2,Sum(" & sumField & ") As Z3 from " & DbSourceStr & " where 区域='" & regionName & "' and 媒体名称='" & mediaName & "' group by 行业 with rollup) Z on H.行业=Z.行业 left join (SELECT " & s6 & "as 行业,count(Z.客户) As A1,sum(Z.面积) As A2,sum(Z." & sumField & ") As A3 from (" & DbDest1 & " ON Z.客户=Y.客户 And Z.行业=Y.行业) where Y.客户 Is not null And Y.行业 Is not null GROUP BY Z.行业 with rollup) A on H.行业=A.行业 left join (SELECT " & s6 & "as 行业,count(Z.客户) As B1,sum(Z.面积) As B2,sum(Z." & sumField & ") As B3 from (" & DbDest1 & " ON Z.客户=Y.客户 And Z.行业=Y.行业) where Y.客户 Is null And Y.行业 Is null GROUP BY Z.行业 with rollup) B on H.行业=B.行业 left join (SELECT " & s7 & "as 行业,count(Y.客户) As C1 from (" & DbDest1.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.行业=Y.行业) where Z.客户 is null and Z.行业 is null GROUP BY Y.行业 with rollup) C on H.行业=C.行业 left join (SELECT " & s8 & "as 行业,count(B.客户) As D1 from ((Select Y.行业,Y.客户 from (" & DbDest1.Replace("LEFT", "RIGHT") & " ON Z.客户=Y.客户 AND Z.行业=Y.行业) where Z.客户 is null and Z.行业 is null) A LEFT OUTER JOIN (SELECT distinct 行业,客户 FROM " & DbSourceStr & " where 区域='" & regionName & "' and 媒体名称<>'" & mediaName & "') B ON A.客户=B.客户 AND A.行业=B.行业) where B.客户 is not null and B.行业 is not null GROUP BY A.行业 with rollup) D on H.行业=D.行业 left join 采集_媒体列表 E on H.区域=E.区域 and H.媒体名称=E.媒体名称"
                        End If
                        ' The first pair fills 输出_Table1 from its query. Later pairs run their
                        ' query separately and copy each result row into a new table row.
                        If j = 0 Then
                            t0.Fill(DbDest2, "监测数据库", True)
                        Else
                            Dim dtDest As Foxtable.DataTable = Functions.Execute("Data", DbDest2)
                            For Each row As Foxtable.DataRow In dtDest.DataRows
                                Dim NewRow As Row = t0.AddNew
                                ' Values are copied by the table's column names, so every column
                                ' of t0 must exist in each pair's result.
                                For Each col As Col In t0.Cols
                                    NewRow(col.Name) = row(col.Name)
                                Next
                            Next
                        End If
                        RibbonMenu.StatusBar.ProgressBar.Value = j + 1
                        System.Windows.Forms.Application.DoEvents()
                        ' The progress text is the finished fraction formatted as a percentage,
                        ' e.g. 3 of 4 pairs gives 75.00%.
                        RibbonMenu.StatusBar.Message2 = " " & Format((j + 1) / dt.DataRows.Count, "Percent")
                        System.Windows.Forms.Application.DoEvents()
                    Next
                    ' Rows from separate pairs are appended in loop order, so sorting groups them
                    ' by region and media with the largest customer counts first.
                    t0.Sort = "区域,媒体名称,客户总量_客户数 DESC"
                    Functions.Execute("Format", t0)
                    t0.DataTable.Save()
                    t0.ResumeRedraw()
                    e.Form.Controls("TabControl1").SelectedIndex = 0
                    e.Form.Controls("TabControl1").Visible = True
                    Functions.Execute("Menu_CX")
                    Functions.Execute("Menu_PT")
                    RibbonMenu.StatusBar.Reset()
            End Select
        End If
        ' This block also runs for the level-2 nodes created under gs10, whose names start with
        ' gskh.
        If e.Node.Level > 0 And e.Node.Name.StartsWith("gs") Then
            ' These reports use G1's second §-part split on ㄉ: t(0) and t(1) are the start and end
            ' dates, t(2) is the region, and t(3) onward are the customer-statistics settings
            ' checked under gs10.
            Dim s() As String = Tables("_查询")(0, "G1").Split("§") '读取统计设置
            ' gs0 opens the settings form whether or not G1 is complete.
            If e.Node.Name = "gs0" Then
                Forms("统计区间设置").Open() '打开设置窗体
                Exit Sub
            ElseIf s.Length <> 2 Then
                MessageBox.Show("统计设置不完整, 请点击【统计区间设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            Tables("_查询")(0, "G2") = ""
            Dim t() As String = s(1).Split("ㄉ") '目的设置统计
            Dim tj(2) As DateTime '统计区间: 统计起始日期, 统计截止日期
            For i As Integer = 0 To 1
                ' CType throws if either stored date text cannot be read as a date.
                tj(i) = CType(t(i), Date)
            Next

            '统计时间段
            Dim s1 As String = "日期>='" & tj(0) & "' and 日期<='" & tj(1) & "' and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") '当期统计区间, 比如: 2011年1月1日~2011年3月31日
            Dim s2 As String = "Year(日期)=Year('" & tj(1) & "') and 日期<='" & tj(1) & "' and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx") '当期比较区间, 比如: 2011年年初~2011年3月31日
            ' s3 and s4 move s1 and s2 back one year for the year-on-year figures. AddYears maps
            ' 29 February to 28 February in a non-leap year.
            Dim s3 As String = "日期>='" & tj(0).AddYears(-1) & "' and 日期<='" & tj(1).AddYears(-1) & "' and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx")
            Dim s4 As String = "Year(日期)=Year('" & tj(1).AddYears(-1) & "') and 日期<='" & tj(1).AddYears(-1) & "' and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx")
            ' The region filter is appended to all four periods alike, so the current and prior
            ' figures cover the same area.
            If t(2) <> "全部地区" Then '如果统计地区不是全部的
                Dim s5 As String = "区域='" & Replace(t(2), "'", "''") & "'"
                s1 = s1 & " and " & s5
                s2 = s2 & " and " & s5
                s3 = s3 & " and " & s5
                s4 = s4 & " and " & s5
            End If
            If e.Node.Level = 1 Then
                Select Case e.Node.Name
                    ' gs1–gs4 pass the four filters and their grouping columns to Tj_db. gs5–gs9
                    ' below do the same with Tj_gg, and the nodes differ only in the grouping
                    ' columns.
                    Case "gs1", "gs2", "gs3", "gs4"
                        RibbonMenu.StatusBar.Message2 = "正在统计, 请稍候...".PadLeft(30)
                        System.Windows.Forms.Application.DoEvents()
                        Dim tjfz() As String
                        If e.Node.Name = "gs1" Then
                            tjfz = {"月份"}
                        ElseIf e.Node.Name = "gs2" Then
                            tjfz = {"区域"}
                        ElseIf e.Node.Name = "gs3" Then
                            tjfz = {"媒体名称"}
                        Else
                            tjfz = {"媒体名称", "版面叠次"}
                        End If
                        Functions.Execute("Tj_db", s1, s2, s3, s4, tjfz)
                    Case "gs5", "gs6", "gs7", "gs8", "gs9"
                        RibbonMenu.StatusBar.Message2 = "正在统计, 请稍候...".PadLeft(30)
                        System.Windows.Forms.Application.DoEvents()
                        Dim tjfz() As String
                        If e.Node.Name = "gs5" Then
                            tjfz = {"区域"}
                        ElseIf e.Node.Name = "gs6" Then
                            tjfz = {"媒体名称"}
                        ElseIf e.Node.Name = "gs7" Then
                            tjfz = {"一级行业"}
                        ElseIf e.Node.Name = "gs8" Then
                            tjfz = {"一级行业", "媒体名称"}
                        Else
                            tjfz = {"媒体名称", "一级行业"}
                        End If
                        Functions.Execute("Tj_gg", s1, s2, s3, s4, tjfz)
                    Case "gs10"
                        ' gs10 builds no report itself. After its settings pass these checks it
                        ' rebuilds its child nodes, and a double-click on one of those runs the
                        ' report.
                        If t(3) = "" Then
                            MessageBox.Show("客户统计的媒体对象没有设置, 请点击【统计区间设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        ElseIf t(4) = "" Then
                            MessageBox.Show("为保证统计效率并取得可读性的数据, 请点击【统计区间设置】以设置统计条件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        ElseIf (Val(t(9)) = 0 Or Val(t(9)) > 99) Then '统计数量
                            MessageBox.Show("统计的广告客户数量必须介于1-99之间, 请点击【统计区间设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        ElseIf t(10) = "False" And t(11) = "False" And t(12) = "False" Then '统计金额
                            MessageBox.Show("客户统计依据必须至少选择一个, 请点击【统计区间设置】! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        End If
                        Dim p As Foxtable.WinForm.TreeNode = e.Node
                        p.Nodes.Clear()
                        ' t(3) holds |-separated entries. Each child node is named gskh plus its
                        ' position and shows the entry's text before its first ;, so every entry
                        ' needs a ;.
                        Dim tjkh() As String = t(3).Split("|")
                        For i As Integer = 0 To tjkh.Length - 1
                            p.Nodes.Add("gskh" & i, tjkh(i).Substring(0, tjkh(i).IndexOf(";")), "Property.ico")
                        Next
                        Exit Sub
                End Select
            End If
            ' A child's Index equals the loop index that created it, so it picks the same t(3)
            ' entry that produced it, as long as t(3) has not changed since the children were
            ' built.
            If e.Node.Level = 2 Then
                RibbonMenu.StatusBar.Message2 = "正在统计, 请稍候...".PadLeft(30)
                System.Windows.Forms.Application.DoEvents()
                Dim tjkh() As String = t(3).Split("|")
                Dim nodeIndex As Integer = e.Node.Index
                Functions.Execute("Tj_kh", tjkh(nodeIndex), t(12), t(5), t(7), t(9), t(4), t(10), t(11), s1, s2)
            End If
            If e.Node.Name <> "gs10" Then Functions.Execute("Format", Tables("输出_Table1"))
            ' For a level-2 node the heading uses the parent's text as the report name and the
            ' child's own text as the area label.
            e.Form.Controls("Label16").Text = "【常用格式报表-" & IIf(e.Node.Level = 1, e.Node.Text, e.Node.ParentNode.Text) & "】 统计地区:" & IIf(e.Node.Level = 1, t(2), e.Node.Text) & " 统计区间:" & tj(0) & "至" & tj(1)
            e.Form.Controls("TabControl1").SelectedIndex = 0
            e.Form.Controls("TabControl1").Visible = True
            Functions.Execute("Menu_PT")
            Functions.Execute("Menu_Cx")
            RibbonMenu.StatusBar.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into a quoted SQL IN list and accepts items that already carry
    ''' quotes.
    ''' </summary>
    Private Function InListText(ByVal list As String) As String
        Dim items() As String = list.Split(","c)
        For i As Integer = 0 To items.Length - 1
            Dim v As String = items(i).Trim()
            ' An item already wrapped in quotes is unwrapped and its doubled quotes are undone, so
            ' it is not escaped twice.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' Example: a, 'b''c' becomes 'a','b''c', and an empty list gives a single '' item.
            items(i) = "'" & v.Replace("'", "''") & "'"
        Next
        Return String.Join(",", items)
    End Function

End Module
