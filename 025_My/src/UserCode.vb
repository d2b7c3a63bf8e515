' Permission columns get a button that writes the clicked column's caption into row 0 of "_查询"
' before opening "权限列表", and edits to three permission columns rebuild their paired sql column
' through "Menu_MH".
Option Compare Text
Imports Foxtable

Public Module UserCode
    Public Sub CellButtonClick(e As Foxtable.RowColEventArgs)
        ' Substring test against one comma-joined string, so any caption that is part of it also
        ' passes.
        If "媒体权限,行业权限,部门权限".Contains(e.Col.Caption) Then
            e.Cancel = True
            GlobalProperties.Tables("_查询")(0, "J") = e.Col.Caption
            GlobalProperties.Forms("权限列表").Open()
        End If
    End Sub
    Public Sub DataColChanged(e As Foxtable.DataColEventArgs)
        If e.DataCol.Name="mtqx" Then
            e.DataRow("mtqxsql") = GlobalProperties.Functions.Execute("Menu_MH",e.NewValue,"区域,媒体名称")
        End If
        If e.DataCol.Name="hyqx" Then
            e.DataRow("hyqxsql") = GlobalProperties.Functions.Execute("Menu_MH",e.NewValue,"一级行业,二级行业,三级行业")
        End If
        If e.DataCol.Name="dqqx" Then
            e.DataRow("dqqxsql") = GlobalProperties.Functions.Execute("Menu_MH",e.NewValue,"来源地,一级部门,二级部门,三级部门")
        End If
    End Sub
End Module
