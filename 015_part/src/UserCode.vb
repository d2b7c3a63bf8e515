' When a row is added, fills three of its columns from a date picker on form 主窗口 and the global Dq
' and Media variables, then saves the table.
Option Compare Text

Public Module UserCode
    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)
        With e.DataRow
            .Item("日期") = Foxtable.GlobalProperties.Forms("主窗口").Controls("DateTimePicker1").Value
            .Item("区域") = Foxtable.GlobalProperties.Vars.Var("Dq")
            .Item("媒体名称") = Foxtable.GlobalProperties.Vars.Var("Media")
            e.DataTable.Save()
        End With
    End Sub
End Module
