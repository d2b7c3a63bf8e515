' Reacts to two table events: after column A changes, it offers aggregate choices in C depending
' on whether the named field is numeric, and labels B; before a context menu opens, it renumbers
' rows and shows menu "Tj_1".
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub AfterEdit(ByVal e As RowColEventArgs)
        If e.Col.Name = "A" Then
            ' The condition 1=2 matches no rows, so only the column structure is fetched for the
            ' type check.
            Dim DT As Foxtable.DataTable = GlobalProperties.Functions.Execute("Data", "select * from YS_广告数据 where 1=2")
            If DT.DataCols(e.Row("A")).IsNumeric Then
                e.Table.Cols("C").AllowDirectType = False
                e.Table.Cols("C").ComboList = "累计值|平均值|最大值|最小值|记录数"
                e.Row("C") = "累计值"
            Else
                e.Table.Cols("C").ComboList = ""
                e.Row("C") = "记录数"
            End If
            If e.Row("B") = "" Then
                e.Row("B") = e.Row("A") & "_值"
            End If
        End If
    End Sub

    Public Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
        For Each row As Row In e.Table.Rows
            ' Numbering starts at 1, so index 0 becomes 1.
            row("序号") = row.Index + 1
        Next
        e.ContextMenu = GlobalProperties.ContextMenus("Tj_1")
    End Sub
End Module
