' Fills the 规格 dropdown from 采集_规格列表 entries that match the row's 区域 and 媒体名称, and copies the
' matching entry's 面积 into the row when 规格 changes.
Option Compare Text
Imports Foxtable
Public Module UserCode
    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "规格" Then
            ' Single quotes are doubled so that values containing them stay inside the SQL string
            ' literals.
            Functions.Execute("Query", "select distinct 规格 from 采集_规格列表 where 区域='" & Replace(e.Row("区域") & "", "'", "''") & "' and 媒体名称='" & Replace(e.Row("媒体名称") & "", "'", "''") & "'", "规格")
            e.Col.ComboList = GlobalProperties.Vars.Var("List")
        End If
    End Sub

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "规格" Then
            Dim dt As Foxtable.DataTable
            With e.DataRow
                dt = Functions.Execute("Data", "select top 1 * from 采集_规格列表 where 区域='" & Replace(.Item("区域") & "", "'", "''") & "' and 媒体名称='" & Replace(.Item("媒体名称") & "", "'", "''") & "' and 规格='" & Replace(.Item("规格") & "", "'", "''") & "'")
                ' 面积 is set only when exactly one row is found; otherwise it keeps its earlier
                ' value.
                If dt.DataRows.Count = 1 Then
                    .Item("面积") = dt.DataRows(0).Item("面积")
                End If
            End With
        End If
    End Sub

End Module
