' Fills the dropdown of column B with the distinct media names for the region in column A, both
' when a B cell is about to be edited and when the current row changes, and renumbers the rows
' before showing a context menu. Both dropdown paths run the same query through the "Query"
' function and then read the list from Vars("List").
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "B" Then
            ' An empty A cancels the edit, so B can't be chosen before a region is set.
            If e.Row("A") = Nothing Then
                e.Cancel = True
            Else
                Dim Col As Col = e.Col
                Col.DataCol.ExtendType = ExtendTypeEnum.数据缓存
                ' Single quotes are doubled so the region stays one SQL literal, for example
                ' O'Hare becomes 'O''Hare'. Vars("Mtqx") is appended as a further condition.
                Dim parms$() = {"Select distinct 媒体名称 from 采集_媒体列表 where 区域='" & e.Row("A").ToString().Replace("'", "''") & "' and " & Vars("Mtqx"), "媒体名称"}
                Functions.Execute("Query", parms)
                Col.AllowDirectType = False
                Col.ComboList = Vars("List")
            End If
        End If
    End Sub

    Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        Dim R As Row = e.Table.Current
        If R IsNot Nothing Then
            If R("A") IsNot Nothing Then
                Dim Col As Col = e.Table.Cols("B")
                Col.DataCol.ExtendType = ExtendTypeEnum.数据缓存
                Dim parms$() = {"Select distinct 媒体名称 from 采集_媒体列表 where 区域='" & R("A").ToString().Replace("'", "''") & "' and " & Vars("Mtqx"), "媒体名称"}
                Functions.Execute("Query", parms)
                Col.AllowDirectType = False
                Col.ComboList = Vars("List")
            End If
        End If
    End Sub

    Public Sub BeforeShowContextMenu(e As BeforeShowContextMenuEventArgs)
        For Each R As Row In e.Table.Rows
            ' The numbering is 1-based, so the row at index 0 gets 序号 1.
            R.Item("序号") = R.Index + 1
        Next
        e.ContextMenu = ContextMenus("Tj_1")
    End Sub
End Module
