' Checks grid cell edits before they are committed: display names are trimmed and may not contain
' commas, and display widths must be positive numbers, otherwise the edit is cancelled with a
' warning.
Option Compare Text
Imports System.Windows.Forms

Public Module UserCode
    Public Sub ValidateEdit(ByVal e As Foxtable.ValidateEditEventArgs)
        '请在此添加自定义代码
        If e.Col.Name = "显示名称" Then
            ' The trimmed text is written back to e.Text, so surrounding spaces are dropped even
            ' when the name passes.
            e.Text = e.Text.Trim
            If e.Text.Contains(",") Then
                e.Cancel = True
                MessageBox.Show("显示名称中不能包含逗号! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
        'v18.11.24添加
        If e.Col.Name = "显示宽度" Then
            ' Text that is no number, and zero or negative widths, are rejected.
            If Not IsNumeric(e.Text) OrElse e.Text <= 0 Then
                e.Cancel = True
                MessageBox.Show("显示宽度设置不正确! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub
End Module
