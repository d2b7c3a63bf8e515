' Pressing Space on a table toggles the checked state of its current row.
Imports Foxtable

Partial Public Module UserCode

    '表的KeyDown事件，按下键盘上的按键时发生
    '通过e.KeyCode可以获取到按下了哪个键

    Public Sub KeyDown(ByVal e As KeyEventArgs)
            ' Nothing when no row is current.
            If e.Table.Current IsNot Nothing Then
                Dim dr As Row = e.Table.Current
                If e.KeyCode = Keys.Space Then
                    dr.Checked = Not dr.Checked
                End If
            End If
    End Sub

End Module
