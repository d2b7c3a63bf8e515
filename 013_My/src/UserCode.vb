' Two event handlers: one sends clicks on permission-column buttons to the permission-list form,
' and the other stops a data row being added while the current user row has no group name.
Option Compare Text

Imports Foxtable

Public Module UserCode

    Public Sub CellButtonClick(ByVal e As Foxtable.RowColEventArgs)
        ' This is a substring test on the joined list, so a column named "部门" would also match.
        If ("媒体权限,行业权限,部门权限,功能权限,右键权限".Contains(e.Col.Name)) Then
            '转向权限列表进行修改
            e.Cancel = True
            Tables("_查询")(0, "J") = e.Col.Name
            Forms("权限列表").Open(Int32.MaxValue, Int32.MaxValue)

        End If
    End Sub

    Public Sub BeforeAddDataRow(ByVal e As Foxtable.DataRowEventArgs)
        Dim r As Row = Tables("用户管理_Table1").Current
        ' When no row is current, the add goes ahead.
        If Not r Is Nothing AndAlso r("用户组") = "" Then
            e.Cancel = True '设置为取消
            MessageBox.Show("请设置当前行的用户组名称! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) '名称不能为空
            Return '后续代码不许再执行
        End If

    End Sub

End Module
