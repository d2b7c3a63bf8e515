' Reloads 查询窗口_Table3 from ys_叠版数据 rows matching six fields of the new current row whenever the
' query window's CheckBox1 is checked, then runs the Format function on that table.
Option Compare Text
Imports Foxtable

Public Module UserCode


    ''' <summary>
    ''' 当前单元格所在行修改后，或所在行、列发生变化后，触发此事件。
    ''' </summary>
    ''' <param name="e">包含事件数据的<see cref="Foxtable.TableEventArgs"/>对象。</param>
    Public Sub CurrentChanged(ByVal e As TableEventArgs)
        Dim dr As Row = e.Table.Current
        Dim isLinked As Boolean
        If Not dr Is Nothing Then
            isLinked = GlobalProperties.Forms("查询窗口").Controls("CheckBox1").Checked
            If isLinked Then
                ' SqlText doubles single quotes, so O'Neil becomes O''Neil inside the quoted
                ' literal.
                Dim sql As String = "select * from ys_叠版数据 where 区域='" & SqlText(dr("区域")) & "' and 媒体名称='" & SqlText(dr("媒体名称")) & "' and 日期='" & SqlText(dr("日期")) & "' and 版面叠次='" & SqlText(dr("版面叠次")) & "' and 叠次名称='" & SqlText(dr("叠次名称")) & "' and 报型='" & SqlText(dr("报型")) & "'"
                GlobalProperties.Tables("查询窗口_Table3").Fill(sql, "监测数据库", True)
                GlobalProperties.Functions.Execute("Format", GlobalProperties.Tables("查询窗口_Table3"))

            End If


        End If

    End Sub

    Private Function SqlText(ByVal value As Object) As String
        ' Concatenating with an empty string turns Nothing into "" instead of failing.
        Dim text As String = "" & value
        Return text.Replace("'", "''")
    End Function


End Module
