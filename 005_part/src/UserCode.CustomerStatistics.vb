Option Compare Text
Imports System
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports Foxtable

Partial Public Module UserCode


    ''' <summary>
    ''' Builds a report of the top customers, showing each selected medium's share of each
    ''' customer's total, and adds a row counting for how many customers each medium held the top
    ''' share. Args(0) holds "key;media1,media2", where the key is matched against the region or
    ''' source column.
    ''' </summary>
    Function ATJ_KH(ByVal Args() As Object) As Object
        Dim SKH() As String = Args(0).Split(";")
        Dim KP As String = IIf(Args(1) = "True", "区域", "来源地")
        Dim PP As String = IIf(Args(2) = "True", "品牌", "广告主")
        Dim AN As String = IIf(Args(3) = "True", "占版数", "推算额")
        Dim SX As String = IIf(AN = "占版数", "sum(面积)", "sum(推算费用)")
        Dim TOP As Integer = Args(4)
        Dim KPLISTstr As String = IIf(KP = "区域", Args(5), Args(5).Replace("区域", "来源地"))
        Dim bq As String = Args(6) '同媒体占比
        Dim lj As String = Args(7) '累计媒体占比
        Dim fl1 As String = Args(8) '本期
        Dim fl2 As String = Args(9) '累计
        Dim ft1, ft2, ft3, kh, fybl1, bqjoin, wh, wh1, wh2 As String
        ' Every later query is limited to the chosen region or source and to the listed media,
        ' with each comma in the list turned into a quoted IN item.
        KPLISTstr = KPLISTstr & " and " & KP & "='" & SKH(0) & "' and 媒体名称 in ('" & SKH(1).Replace(",", "','") & "')"
        ft1 = "Select top " & TOP & " " & PP & " as 客户," & SX & " As zl from ys_广告数据 where " & KPLISTstr & " and " & fl1 & " group by " & PP & " having " & SX & ">0 order by zl Desc"
        ' With both flags set, the customer list is the union of the top TOP by current and by
        ' cumulative totals, so it can hold up to twice TOP customers.
        If bq = "True" And lj = "True" Then
            ft1 = "select 客户 from (" & ft1 & ") A union select 客户 from (" & ft1.Replace(fl1, fl2) & ") B"
        ElseIf lj = "True" Then
            ft1 = ft1.Replace(fl1, fl2)
        End If
        Dim dt As Foxtable.DataTable = Functions.Execute("Data", ft1)
        ' The combo list joins customers with "|", which becomes a quoted IN list.
        kh = dt.GetComboListString("客户").Replace("|", "','")
        fl1 = fl1 & " and " & PP & " In ('" & kh & "') and " & KPLISTstr
        fl2 = fl2 & " and " & PP & " In ('" & kh & "') and " & KPLISTstr
        ' Totals each customer over all selected media. zl is scaled for display, while mj and fy
        ' stay raw and serve as share denominators.
        wh = "select " & PP & " as 客户,sum(" & IIf(AN = "占版数", "面积/整版面积", "推算费用/10000") & ") as zl,sum(面积) as mj,sum(推算费用) as fy from (select * from ys_广告数据 where " & fl1 & ") A " & "left join 采集_媒体列表 B on A.区域=B.区域 and A.媒体名称=B.媒体名称 group by " & PP
        wh1 = wh.Replace(fl1, fl2)
        Dim npz() As String = SKH(1).Split(",")
        For i = 0 To npz.Length - 1
            ft2 = "select " & PP & " as 客户," & SX & " as zl from ys_广告数据 where " & fl1 & " And 媒体名称='" & npz(i) & "' group by " & PP
            ft3 = ft2.Replace(fl1, fl2)
            bqjoin = bqjoin & " left join (" & ft2 & ") bq" & i & " on A.客户=bq" & i & ".客户"
            wh2 = wh2 & " left join (" & ft3 & ") lj" & i & " on A.客户=lj" & i & ".客户"
            ' Each medium gets a current and a cumulative share, rounded to four places and null
            ' when the customer's total is zero. For example, area 30 of a 120 total gives 0.25.
            fybl1 = fybl1 & ",case when " & IIf(AN = "占版数", "B.mj", "B.fy") & ">0 then Round(bq" & i & ".zl/" & IIf(AN = "占版数", "B.mj", "B.fy") & ",4) else null end as " & npz(i) & "febl1," & "case when " & IIf(AN = "占版数", "C.mj", "C.fy") & ">0 then Round(lj" & i & ".zl/" & IIf(AN = "占版数", "C.mj", "C.fy") & ",4) else null end as " & npz(i) & "febl2,null as " & npz(i) & "bs1,null as " & npz(i) & "bs2"

        Next
        Dim Sql As String = "select A.客户,B.zl as " & AN & "总量_本期,C.zl As " & AN & "总量_累计" & fybl1 & " from (" & ft1 & ") A left join (" & wh & ") B on A.客户=B.客户 left join (" & wh1 & ") C on A.客户=C.客户" & bqjoin & wh2
        Dim sdt As Foxtable.DataTable = Functions.Execute("Data", Sql)
        Dim tb = Tables("输出_Table1")
        tb.StopRedraw()
        tb.DataSource = sdt
        Dim mz(1) As Double
        ' mz holds the row's largest current and cumulative share and is reset for each customer.
        For Each row In tb.Rows
            mz(0) = 0
            mz(1) = 0
            For m = 0 To npz.Length - 1
                For f = 1 To 2
                    wh = npz(m) & "febl" & f
                    If row(wh) >= mz(f - 1) Then
                        mz(f - 1) = row(wh)
                    End If
                Next
            Next
            ' Every medium that ties the positive maximum is flagged, so shares of 0.4, 0.4 and
            ' 0.2 flag two media.
            For m = 0 To npz.Length - 1
                For f = 1 To 2
                    wh = npz(m) & "febl" & f
                    If row(wh) > 0 And row(wh) = mz(f - 1) Then
                        row(npz(m) & "bs" & f) = 1
                    End If
                Next
            Next
        Next
        tb.Sort = AN & "总量_累计 Desc"
        Dim row1 = tb.AddNew()
        row1("客户") = "最高份额客户数量"
        For m = 0 To npz.Length - 1
            For i = 1 To 2
                wh = npz(m) & "febl" & i
                wh2 = npz(m) & "bs" & i
                ' Summing a flag column gives the number of customers for which that medium held
                ' the top share.
                row1(wh) = tb.Compute("sum(" & wh2 & ")")
                tb.Cols(wh2).Visible = False
                If i = 1 Then
                    tb.Cols(wh).Caption = npz(m) & "_本期"
                Else
                    tb.Cols(wh).Caption = npz(m) & "_累计"
                End If
            Next
        Next

        With tb.DataTable
            .BuildHeader() '根据设置的标题合并单元生成表头
            .Save()
            .DataCols(AN & "总量_本期").SetFormat("0.00")
            .DataCols(AN & "总量_累计").SetFormat("0.00")
            .AddUserStyle("max", SeaGreen, White)
        End With
        tb.AutoSizeCols(10)

        ' Ends the redraw pause started before the table was bound.
        tb.ResumeRedraw()
    End Function


End Module
