Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' The four values are read into String variables, so each picker's date reaches "Dcsj" as
    ''' text. The three Guangzhou buttons pass the same arguments and differ only in the last one,
    ''' which is "广州_新快" here.
    ''' </summary>
    Public Sub Click_14c9c261(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2, savename, strcon As String
        strcon = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        savename = e.Form.Controls("TextBox2").Value
        Functions.Execute("Dcsj", strcon, dtpicker1, dtpicker2, savename, Tables("导出广州数据_Table1"), "广州_新快")

    End Sub

    ''' <summary>
    ''' This button passes an empty string as the last argument, in place of a named preset.
    ''' </summary>
    Public Sub Click_062e39b7(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2, savename, strcon As String
        strcon = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        savename = e.Form.Controls("TextBox2").Value
        Functions.Execute("Dcsj", strcon, dtpicker1, dtpicker2, savename, Tables("导出广州数据_Table1"), "")
    End Sub

    ''' <summary>
    ''' This button uses the "广州_常规" preset.
    ''' </summary>
    Public Sub Click_ed45c887(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2, savename, strcon As String
        strcon = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        savename = e.Form.Controls("TextBox2").Value
        Functions.Execute("Dcsj", strcon, dtpicker1, dtpicker2, savename, Tables("导出广州数据_Table1"), "广州_常规")

    End Sub

    ''' <summary>
    ''' Cancelling validation keeps focus on the control while its value is Nothing, so the user
    ''' cannot leave it empty.
    ''' </summary>
    Public Sub Validating_ff0f8c20(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Loads every row of 采集_媒体列表 into TreeView1 as a two-level tree, with 区域 above 媒体名称, then
    ''' re-checks the nodes named in TextBox1 of whichever export form is open. The "gz" connection
    ''' is used only when the Guangzhou form is open, and "zsj" otherwise.
    ''' </summary>
    Public Sub AfterLoad_31c17b0b(ByVal e As Foxtable.FormEventArgs)
        Dim cmd As New SQLCommand
        Dim dt As DataTable
        Dim strtv As String

        If Forms("导出广州数据").Opened Then
            strtv = Forms("导出广州数据").Controls("TextBox1").Value
            cmd.ConnectionName = "gz"
        Else
            ' These checks run in turn, so if several forms are open the last match wins: 导出图库
            ' over 广日数据 over 导出珠三角数据. If none is open, strtv stays Nothing, Nothing <> "" is
            ' False, and no checks are restored.
            If Forms("导出珠三角数据").Opened Then
                strtv = Forms("导出珠三角数据").Controls("TextBox1").Value
            End If
            If Forms("广日数据").Opened Then
                strtv = Forms("广日数据").Controls("TextBox1").Value
            End If
            If Forms("导出图库").Opened Then
                strtv = Forms("导出图库").Controls("TextBox1").Value
            End If
            cmd.ConnectionName = "zsj"
        End If
        cmd.CommandText = "Select * from 采集_媒体列表"
        dt = cmd.ExecuteReader

        e.Form.Controls("TreeView1").BuildDataTree(dt, "", "区域", "媒体名称")
        '把历史的树传回到窗体控件中
        Vars("YN2") = "否"
        If strtv <> "" Then
            Dim TreeView1 As WinForm.TreeView = e.Form.Controls("TreeView1")
            ' Groups are split on "|", depth levels on ";" and names on ",". For example,
            ' "A;B,C|D" checks top node A, then every second-level node named B or C, then top
            ' node D.
            For Each S As String In strtv.Split("|")
                Dim i As Integer = 0
                For Each ss As String In S.Split(";")
                    For Each sss As String In ss.Split(",")
                        ' i is the depth of the current ";" segment. A name is checked under every
                        ' parent at that depth, so a media name found in two regions is checked in
                        ' both. Segments past the third are ignored.
                        Select Case i
                            Case 0
                                '遍历第一个节点
                                For Each n As WinForm.TreeNode In TreeView1.Nodes
                                    If n.Name = sss Then
                                        n.Checked = True
                                    End If
                                Next
                            Case 1
                                For Each n As WinForm.TreeNode In TreeView1.Nodes
                                    '遍历第二个节点
                                    For Each nc As WinForm.TreeNode In n.Nodes
                                        If nc.Name = sss Then
                                            nc.Checked = True
                                        End If
                                    Next
                                Next
                            Case 2
                                For Each n As WinForm.TreeNode In TreeView1.Nodes
                                    '遍历第三个节点
                                    For Each nc As WinForm.TreeNode In n.Nodes
                                        For Each nd As WinForm.TreeNode In nc.Nodes
                                            If nd.Name = sss Then
                                                nd.Checked = True
                                            End If
                                        Next
                                    Next
                                Next
                        End Select
                    Next
                    ' This moves the next ";" segment one level deeper. i starts again at 0 for
                    ' each "|" group.
                    i = i + 1
                Next
            Next
        End If
        Vars("YN2") = "是"
    End Sub

    ''' <summary>
    ''' Same flow for the 珠三角 form, using its own grid and the "珠三角_常规" preset.
    ''' </summary>
    Public Sub Click_2b181e78(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2, savename, strcon As String
        strcon = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        savename = e.Form.Controls("TextBox2").Value
        Functions.Execute("Dcsj", strcon, dtpicker1, dtpicker2, savename, Tables("导出珠三角数据_Table1"), "珠三角_常规")
    End Sub

End Module
