Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Reloads Table1 with each distinct brand/industry/advertiser combination in lssj that has no
    ''' exact match in YS_客户资料. The right join keeps every lssj row, and the "A.品牌 is null" test
    ''' keeps only the unmatched ones. The current row index is captured before the refill so the
    ''' cursor can return to roughly the same place.
    ''' </summary>
    Public Sub Click_0fad43fc(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row
        Dim t As Table = Tables("品牌检查导入_Table1")
        Dim strsql As String
        Dim iindex As Integer = 0
        ''当前行对象
        r = t.Current
        ' With no current row the index stays 0, so after the refill the cursor goes back to the
        ' first row.
        If r Is Nothing = False Then iindex = r.Index '记录行索引
        strsql = "select distinct B.品牌,B.一级行业,B.二级行业,B.广告主 from YS_客户资料 A right join lssj B "
        strsql = strsql & "on A.一级行业=B.一级行业 and A.二级行业=B.二级行业 and A.品牌=B.品牌 and A.广告主=B.广告主 where A.品牌 is null order by B.品牌"
        t.Fill(strsql, "zsj", True)
        t.SetColVisibleWidth("品牌|256|一级行业|82|二级行业|82|广告主|256")
        ' The position is restored only when the refill returned rows.
        If t.Rows.Count > 0 Then t.Position = iindex
    End Sub

    ''' <summary>
    ''' The typed text goes through the "Filter" function. Its result is used as-is as the WHERE
    ''' clause over ys_客户资料, and Table2 is refilled with the matches.
    ''' </summary>
    Public Sub TextChanged_1a7db479(ByVal e As Foxtable.ControlEventArgs)
        '搜索
        Dim strText As String
        Dim strsql As String
        strText = e.Sender.Text
        ' An empty box leaves Table2 unchanged instead of loading every customer.
        If strText = "" Then Exit Sub    '如果没有内容则不执行后续代码
        Dim t As Table = Tables("品牌检查导入_Table2")
        strText = Functions.Execute("Filter", t, strText)
        strsql = "select * from ys_客户资料 where " & strText
        t.Fill(strsql, "zsj", True)
        t.SetColVisibleWidth("品牌|256|一级行业|82|二级行业|82|广告主|256")
    End Sub

    ''' <summary>
    ''' Cancelling validation while the value is Nothing keeps focus on the control until a value is
    ''' chosen.
    ''' </summary>
    Public Sub Validating_2797d099(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Sub Click_c823c194(ByVal e As Foxtable.ControlEventArgs)
        Forms("品牌检查导入").Open()
    End Sub

    ''' <summary>
    ''' Copies every row of Table1 into Table3 as a new customer of type 非代理, saves Table3, then
    ''' clicks Button2 in code.
    ''' </summary>
    Public Sub Click_0d7607b2(ByVal e As Foxtable.ControlEventArgs)
        Dim tClear As Table = Tables("品牌检查导入_Table1")  '获取数据表对象
        Dim NewRow As Row
        ' Because of AndAlso, the confirmation dialog appears only when Table1 has rows.
        If tClear.Rows.Count > 0 AndAlso MessageBox.Show("确认将上表中的所有客户资料添加到数据库中吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = DialogResult.OK Then
            Dim tKeHu As Table = Tables("品牌检查导入_Table3")
            For Each rClear As Row In tClear.Rows
                NewRow = tKeHu.AddNew
                NewRow("客户类型") = "非代理"
                NewRow("品牌") = rClear("品牌")
                NewRow("一级行业") = rClear("一级行业")
                NewRow("二级行业") = rClear("二级行业")
                NewRow("广告主") = rClear("广告主")
            Next
            ' A single save after the loop writes all the added rows together.
            tKeHu.DataTable.Save()
            e.Form.Controls("Button2").PerformClick()
        End If
    End Sub

    Public Sub Click_7d3b6eb2(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

End Module
