' Handles a table key-down event by flipping the current row's checked state when Space is
' pressed.
Option Compare Text

Imports Foxtable


Public Module UserCode

	'表格行的Check状态可以用空格键切换
	Public Sub KeyDown(e As KeyEventArgs)
		' Does nothing when the table has no current row.
		If e.Table.Current IsNot Nothing Then
			Dim currentRow As Row = e.Table.Current
			If e.KeyCode = System.Windows.Forms.Keys.Space Then
				'把当前行的Check状态取反
				currentRow.Checked = Not currentRow.Checked
			End If
		End If
	End Sub

End Module
