Option Compare Text

Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode
    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        ' Saves on every cell edit, so each change is written immediately.
        e.DataTable.Save()
    End Sub

    Public Sub DataRowAdded(ByVal e As DataRowEventArgs)
        ' The label text is expected as "【A-B-C-D】": the brackets are trimmed, the rest is split
        ' on "-", and parts 0 to 3 fill the four columns; fewer than four parts raises an
        ' exception here.
        Dim nameParts() As String
        '拆分新增行的名称，区域、媒体名称、价格体系、广告类型
        nameParts = GlobalProperties.Forms("价格体系管理").Controls("Label2").Text.TrimStart("【").TrimEnd("】").Split("-")
        With e.DataRow
            .Item("区域") = Trim(nameParts(0))
            .Item("媒体名称") = Trim(nameParts(1))
            .Item("价格体系") = Trim(nameParts(2))
            .Item("广告类型") = Trim(nameParts(3))
        End With
    End Sub

    ''' <summary>
    ''' Deleting a row saves the table at once, the same way DataColChanged saves after each edit.
    ''' </summary>
    Public Sub DataRowDeleted(ByVal e As DataRowEventArgs)
        e.DataTable.Save()
    End Sub

    Public Sub KeyDown(ByVal e As Foxtable.KeyEventArgs)
        ' With no current row, Index and Checked below cannot be read.
        If Not e.Table.Current Is Nothing Then
            '选中第一行，按上键，焦点跳出表格
            If e.KeyCode = Keys.Up And e.Table.Current.Index = 0 Then
                GlobalProperties.Forms("价格体系管理").Controls("TextBox1").Select()
            End If
            '选中最后一行，按下键，焦点跳出表格
            If e.KeyCode = Keys.Down And e.Table.Current.Index = e.Table.Rows.Count - 1 Then
                ' With one row, Index 0 is both first and last, so Up moves focus to TextBox1 and
                ' Down moves it to Button3.
                GlobalProperties.Forms("价格体系管理").Controls("Button3").Select()
            End If
            '按空格键，切换复选框勾选状态
            If e.KeyCode = Keys.Space Then
                ' Only the current row's check state flips.
                e.Table.Current.Checked = Not e.Table.Current.Checked
            End If
        End If
    End Sub

End Module
