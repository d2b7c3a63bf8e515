' Before any column except 备注 changes, appends an audit line to the row's 备注 and logs it via
' UserRZ.
Option Compare Text
Imports System
Imports Foxtable
Partial Public Module UserCode

    '表的DataColChanging，修改单元格值时，单元格值更改前发生
    '通过e.DataRow和e.DataCol来获取要返回哪个行的哪个列的内容
    '通过e.NewValue可获取到新内容

    Public Sub DataColChanging(ByVal e As DataColEventArgs)
            Dim d As DataRow = e.DataRow
            If e.DataCol.Name <> "备注" Then '还可以只跟踪文本列之外的列
                ' d(col) is still the old value because this runs before the change.
                d("备注") &= vbCrLf & Now & "  【" & Vars("User") & "】将 〖" & e.DataCol.Name & "〗中的 <" & d(e.DataCol.Name) & "> 修改成了 <" & e.NewValue & ">"
                Functions.Execute("UserRZ", "对记录号为【" & d("_Identify") & "】的广告监测数据进行了修改")
            End If
    End Sub

End Module
