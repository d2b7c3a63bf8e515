' When a row's 高 or 宽 column changes, this rebuilds its 尺寸 text and looks up the matching 规格 in
' the 规格对照 table, clearing 规格 when no row matches.
Option Compare Text

Imports System
Imports Foxtable
Imports System.Security.Cryptography


Public Module UserCode

    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        If e.DataCol.Name = "高" Or e.DataCol.Name = "宽" Then
            '赋值尺寸字段
            e.DataRow("尺寸") = e.DataRow("高") & "×" & e.DataRow("宽")
            '根据尺寸匹配规格
            Dim drGG As Foxtable.DataRow
            ' For example, 高 120 and 宽 80 build the filter [高]=120 and [宽]=80, with the values
            ' left unquoted.
            drGG = GlobalProperties.DataTables("规格对照").Find("[高]=" & e.DataRow("高") & " and [宽]=" & e.DataRow("宽"), "", 0)
            If Not drGG Is Nothing Then
                e.DataRow("规格") = drGG("规格")
            Else
                e.DataRow("规格") = Nothing
            End If
        End If
    End Sub
End Module
