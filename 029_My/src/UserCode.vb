' On a row double-click, opens the 图片预览 form if the row's 原稿图片 field is non-empty, otherwise shows
' a warning.
Option Compare Text
Imports Foxtable

Public Module UserCode

    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        ' When the event carries no row, it is ignored without a message.
        If Not e.Row Is Nothing Then
            If CStr(e.Row("原稿图片")) <> "" Then
                Forms!图片预览.Open(Integer.MaxValue, Integer.MaxValue)
            Else
                MessageBox.Show("当前数据记录没有对应的广告原始图片! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

End Module
