' Handles Foxtable table events: shows the current record position on the 输出 form, formats share
' columns in the key-customer media statistics view, and opens the 客户明细 form on double-click when
' the query table has a G2 value. Option Compare Text makes the = and <> string tests below
' case-insensitive.
Option Compare Text

Imports Foxtable
Imports System.Windows.Forms

Public Module UserCode

    '数据表当前记录改变事件
    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        '状态指示
        If Not e.Table.Current Is Nothing And e.Table.Position >= 0 Then
            ' Index is zero-based, so the first of 5 rows shows 1/5.
            Forms("输出").Controls("Label1").Text = "数据记录: " & (e.Table.Current.Index + 1) & "/" & e.Table.Rows.Count & " 条"
        Else
            Forms("输出").Controls("Label1").Text = "数据记录为空"
        End If
    End Sub

    Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        If Forms("输出").Controls("Label16").Text.Contains("重点客户投放媒体统计") Then
            If e.Col.Name.Contains("febl") Then
                Dim bs As String
                ' Finds the paired flag column, so a column named xfebl1 reads its flag from xbs1.
                If e.Col.Name.EndsWith("febl1") Then
                    bs = e.Col.Name.Replace("febl1", "bs1")
                Else
                    bs = e.Col.Name.Replace("febl2", "bs2")
                End If

                If e.Row(bs) = 1 Then
                    e.Style = "max"
                End If
                If e.Row("客户") = "最高份额客户数量" Then
                    ' The count row shows a positive count as, for example, 3 个, and shows a blank
                    ' for zero.
                    e.Text = IIf(e.Row(e.Col.Name) > 0, e.Row(e.Col.Name) & " 个", "")
                Else
                    e.Text = Format(e.Text, "Percent")
                End If
            End If
        End If
    End Sub

    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        If Tables("_查询")(0, "G2", False) <> "" AndAlso Not e.Row Is Nothing Then
            RibbonMenu.StatusBar.Message2 = "正在查询客户明细, 请稍候...".PadLeft(30)
            ' Lets the status message paint before the form opens.
            Application.DoEvents()
            Forms("客户明细").Open(Integer.MaxValue, Integer.MaxValue)
            RibbonMenu.StatusBar.Reset()
        End If
    End Sub
End Module
