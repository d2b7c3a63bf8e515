' Handles two table events for the 品牌检查导入 form: moving to a row copies its 品牌 into TextBox1, and
' double-clicking a row deletes matching lssj records after confirmation, then clicks Button2.
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode
    Sub CurrentChanged(e As TableEventArgs)
        With e
            Dim current As Row = e.Table.Current
            ' With no current row, TextBox1 keeps its old value.
            If current Is Nothing = False Then
                GlobalProperties.Forms("品牌检查导入").Controls("TextBox1").Value = current.Item("品牌") '品牌检索
            End If
        End With

    End Sub

    Sub DoubleClick(e As RowColEventArgs)
        With e
            Dim current As Row = e.Row
            If current Is Nothing = False Then
                If MessageBox.Show("确认删除当前记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    ' Single quotes are doubled, so O'Neil becomes O''Neil; every lssj row
                    ' matching all four fields is deleted.
                    Dim Command As String = "delete from lssj where 品牌='" & Convert.ToString(current.Item("品牌")).Replace("'", "''") & "' and 一级行业='" & Convert.ToString(current.Item("一级行业")).Replace("'", "''") & "' and 二级行业='" & Convert.ToString(current.Item("二级行业")).Replace("'", "''") & "' and 广告主='" & Convert.ToString(current.Item("广告主")).Replace("'", "''") & "'"
                    GlobalProperties.Functions.Execute("Command", Command)
                    ' Runs only after the delete is sent.
                    GlobalProperties.Forms("品牌检查导入").Controls("Button2").PerformClick()
                End If
            End If
        End With

    End Sub
End Module
