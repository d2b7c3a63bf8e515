' Event handlers for a Foxtable table that lock column C unless column A holds "日期", copy A or C
' into B after edits, and renumber 序号 before showing a context menu.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub PrepareEdit(ByVal e As RowColEventArgs)
        If e.Col.Name = "C" Then
            If e.Row("A") <> "日期" Then
                e.Cancel = True
            End If
        End If
    End Sub

    Public Sub AfterEdit(ByVal e As RowColEventArgs)
        If e.Col.Name = "A" Then
            If e.Row("A") <> "日期" Then
                ' Keeps C empty on rows where PrepareEdit would forbid editing it.
                e.Row("C") = ""
            End If
            If e.Row("B") = "" Then e.Row("B") = e.Row("A")
        End If
        If e.Col.Name = "C" Then
            If e.Row("C") <> "" Then e.Row("B") = e.Row("C")
        End If
    End Sub

    Public Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
        For Each rowtemp As Row In e.Table.Rows
            ' Index is zero-based, so numbering starts at 1.
            rowtemp("序号") = rowtemp.Index + 1
        Next
        e.ContextMenu = GlobalProperties.ContextMenus("Tj_1")
    End Sub

End Module
