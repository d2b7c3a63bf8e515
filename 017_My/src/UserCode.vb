' Event handlers link a table's rows to the 选择维护窗口 form: a double-click and some keys act on the
' form's controls, new rows are filled from Label4's text, deletions are saved at once, and edits
' to 高 or 宽 recompute 尺寸 and 面积.
Option Compare Text

Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode

    Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        If Not e.Row Is Nothing Then
            ' Clicks Button3 in code, so double-clicking a row runs the button's own handler.
            Forms("选择维护窗口").Controls("Button3").PerformClick()

        End If


    End Sub

    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)

        ' Label4 text such as "【区域-名称】" loses its brackets and is split on "-"; without a hyphen,
        ' sParts(1) throws.
        Dim sParts As String() = Forms("选择维护窗口").Controls("Label4").Text.TrimStart("【").TrimEnd("】").Split("-")
        Dim r As Foxtable.DataRow = e.DataRow

        r("区域") = Trim(sParts(0))
        r("媒体名称") = Trim(sParts(1))

        '智能起止时间
        If e.DataTable.DataCols.Contains("起") And e.DataTable.DataCols.Contains("止") Then
            ' These dates are only set when the table has both a 起 and a 止 column.
            r("起") = Date.Today
            r("止") = Date.Today
        End If

    End Sub

    Public Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)


        If Not e.Table.Current Is Nothing Then
            ' Up on the first row or Down on the last row moves focus out of the table to a form
            ' control.
            If e.KeyCode = Keys.Up And e.Table.Current.Index = 0 Then
                Forms("选择维护窗口").Controls("TextBox1").Select()
            End If
            If e.KeyCode = Keys.Down And e.Table.Current.Index = e.Table.Rows.Count - 1 Then
                Forms("选择维护窗口").Controls("Button1").Select()

            End If

            '智能选择框
            If e.KeyCode = Keys.Space Then
                e.Table.Current.Checked = Not e.Table.Current.Checked
            End If
        End If

    End Sub

    Public Sub DataRowDeleted(e As Foxtable.DataRowEventArgs)
        '让删除立即生效
        e.DataTable.Save()
    End Sub

    Public Sub DataColChanged(e As Foxtable.DataColEventArgs)
        Dim r As Foxtable.DataRow = e.DataRow
        ' This is a substring test on the text "高,宽", so the column names 高 and 宽 both match it.
        If "高,宽".Contains(e.DataCol.Name) Then
            ' For example, 高 1.5 and 宽 2 give 尺寸 "1.5×2" and 面积 3.
            r("尺寸") = Val(r("高")) & "×" & Val(r("宽"))
            r("面积") = Math.Round(r("高") * r("宽"), 2)
        End If

    End Sub
End Module
