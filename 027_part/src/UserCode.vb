' Handles user-grid events: permission-cell buttons open a picker, changing the group copies its
' five permission columns, and adding rows is refused while the current user lacks a name or
' password.
Option Compare Text
Imports Foxtable

Public Module UserCode

	Public Sub CellButtonClick(ByVal e As Foxtable.RowColEventArgs)
		If "媒体权限,行业权限,部门权限,功能权限,右键权限".Contains(e.Col.Name) Then 
			e.Cancel = true
			' The form learns which column to edit from this cell, so it must be set before the
			' form opens.
			Tables("_查询")(0,"J",false) = e.Col.Name
			Forms("权限列表").Open(Integer.MaxValue, Integer.MaxValue)
		End If
	End Sub

	Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
		 If e.DataCol.Name = "用户组" Then
			 ' Doubling single quotes keeps a quote in the group name inside the SQL literal.
			 Dim dt As Foxtable.DataTable = Functions.Execute("Data", "Select top 1 * from User_组 where 用户组='" & Replace(e.NewValue & "", "'", "''") & "'")
			 ' If no group matches, the row's permissions stay unchanged.
			 If dt.DataRows.Count = 1 Then
				 Dim row As Foxtable.DataRow = dt.DataRows(0)
				 Dim cols As String() = "媒体权限,行业权限,部门权限,功能权限,右键权限".Split(",")
				 For Each col As String In cols
					 e.DataRow(col) = row(col)
				 Next
			 End If
		 End If
	 End Sub

	Public Sub BeforeAddDataRow(ByVal e As Foxtable.DataRowEventArgs)
		Dim userRow As Foxtable.Row = Tables("用户管理_Table2").Current
		If userRow Is Nothing Then Exit Sub
		If userRow("用户名") = "" or userRow("密码") = "" Then
			e.Cancel = true
			MessageBox.Show("用户名和密码不得为空! ","信息提示",MessageBoxButtons.OK,MessageBoxIcon.Warning)
		End If
	End Sub

End Module
