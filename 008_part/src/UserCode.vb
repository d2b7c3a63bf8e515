' On Enter in a lookup table, copies the selected row's values into the current row of the "_录入"
' table, then runs the "Focus" function. The global variable ColName names the column being filled
' and decides which related columns are copied along with it.
Option Compare Text

Imports Foxtable

Public Module UserCode
    Public Sub KeyDown(e As Foxtable.KeyEventArgs)
        ' Acts only when the lookup table has a current row and the key is Enter; every other key
        ' is left alone.
        If e.Table.Current IsNot Nothing AndAlso e.KeyCode = Keys.Enter Then
            ' Cancels the key's normal handling.
            e.Cancel = True
            With GlobalProperties.Tables("_录入")
                ' A ColName not matched by any case copies only its own value.
                Select Case GlobalProperties.Vars.Var("ColName")
                    Case "版面叠次"
                        .Current("叠次名称") = e.Table.Current("叠次名称")
                        .Current("报型") = e.Table.Current("报型")
                    Case "版面名称"
                        .Current("版面通称") = e.Table.Current("版面通称")
                    Case "规格"
                        .Current("高") = e.Table.Current("高")
                        .Current("宽") = e.Table.Current("宽")
                        .Current("尺寸") = e.Table.Current("尺寸")
                        .Current("面积") = e.Table.Current("面积")
                        ' After the size columns are copied, raises a column-changed event for
                        ' 广告条数 on the current row, then runs the "Rows" function.
                        .DataTable.DataCols("广告条数").RaiseDataColChanged(.Current.DataRow)
                        GlobalProperties.Functions.Execute("Rows")
                    Case "品牌"
                        .Current("一级行业") = e.Table.Current("一级行业")
                        .Current("二级行业") = e.Table.Current("二级行业")
                        .Current("三级行业") = e.Table.Current("三级行业")
                        .Current("广告主") = e.Table.Current("广告主")
                    Case "来源地"
                        .Current("一级部门") = e.Table.Current("一级部门")
                        .Current("二级部门") = e.Table.Current("二级部门")
                        .Current("三级部门") = e.Table.Current("三级部门")
                End Select
                ' The named column is read from the lookup row and written last, under the same
                ' name, after the related columns.
                .Value = e.Table.Current(GlobalProperties.Vars.Var("ColName"))
            End With
            GlobalProperties.Functions.Execute("Focus")
        End If
    End Sub
End Module
