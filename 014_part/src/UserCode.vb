Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Turns the checked tree nodes into a filter string. Each checked top-level node gives its
    ''' name, followed by ";" and its checked children joined by commas. The entries are joined with
    ''' "|", so A with a1 and a2 checked plus B alone gives "A;a1,a2|B". The string is written to
    ''' TextBox1 of every listed export form that is open, and then this form closes.
    ''' </summary>
    Public Sub Click_d8053d28(ByVal e As Foxtable.ControlEventArgs)
        Dim strQF As String = "" '保存的区份
        Dim strqy, strcsc As String
        Dim treeview1 As WinForm.TreeView = e.Form.Controls("TreeView1") '获取窗体中的树控件
        '循环进行遍历
        For Each node As WinForm.TreeNode In treeview1.Nodes
            strqy = ""
            strcsc = ""
            ' Checked children under an unchecked parent are ignored.
            If node.Checked Then
                strqy = strqy & node.Name & ","
                For Each node1 As WinForm.TreeNode In node.Nodes
                    If node1.Checked Then
                        strcsc = strcsc & node1.Name & ","
                    End If
                Next
                If strcsc = "" Then
                    ' strqy only ever holds one name, so the Trim just removes its trailing comma.
                    strQF = strQF & "|" & strqy.Trim(",")
                Else
                    strQF = strQF & "|" & strqy.Trim(",") & ";" & strcsc.Trim(",")
                End If
            End If
        Next
        strQF = strQF.Trim("|")
        If Forms("导出广州数据").Opened Then
            Forms("导出广州数据").Controls("TextBox1").Value = strQF
        End If
        If Forms("导出珠三角数据").Opened Then
            Forms("导出珠三角数据").Controls("TextBox1").Value = strQF
        End If
        If Forms("广日数据").Opened Then
            Forms("广日数据").Controls("TextBox1").Value = strQF
        End If
        If Forms("导出图库").Opened Then
            Forms("导出图库").Controls("TextBox1").Value = strQF
        End If
        e.Form.Close()

    End Sub

    Public Sub AfterCheckNode_c322b304(ByVal e As Foxtable.TreeViewEventArgs)
        ' The cascade runs only when Vars("YN2") is "是". Checking a node checks all its children,
        ' and unchecking a node unchecks them. A child cannot stay checked while its parent is
        ' unchecked.
        If Vars("YN2") = "是" Then
            If e.Node.Checked Then
                For Each CurrentNode As WinForm.TreeNode In e.Node.Nodes
                    CurrentNode.Checked = True
                Next
                If e.Node.Level > 0 Then
                    If e.Node.ParentNode.Checked = False Then
                        e.Node.Checked = False
                    End If
                End If
            Else
                For Each CurrentNode As WinForm.TreeNode In e.Node.Nodes
                    CurrentNode.Checked = False
                Next
            End If
        End If
    End Sub

    Public Sub Validating_d649000e(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If

    End Sub

    Public Sub Enter_89e096c9(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2 As DateTime
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        ' Both pickers are compared as full DateTime values. Equal values give ZSJ_yyyyMMdd, and
        ' different values give ZSJ_yyyyMMdd至yyyyMMdd.
        If dtpicker1 = dtpicker2 Then
            e.Sender.Value = "ZSJ_" + Format(dtpicker1, "yyyyMMdd")
        Else
            e.Sender.Value = "ZSJ_" + Format(dtpicker1, "yyyyMMdd") + "至" + Format(dtpicker2, "yyyyMMdd")
        End If
    End Sub


    Public Sub Click_ce8b5cfe(ByVal e As Foxtable.ControlEventArgs)
        Dim dtpicker1, dtpicker2, savename, strcon As String
        strcon = e.Form.Controls("TextBox1").Value
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        savename = e.Form.Controls("TextBox2").Value
        ' The region string, date range, save name, target table and the label 珠三角_新快 are all
        ' passed on to the "Dcsj" function.
        Functions.Execute("Dcsj", strcon, dtpicker1, dtpicker2, savename, Tables("导出珠三角数据_Table1"), "珠三角_新快")

    End Sub

    '刚装载窗体
    Public Sub AfterLoad_a324506f(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Today
        e.Form.Controls("DateTimePicker2").Value = Today
    End Sub

    Public Sub Click_e1456792(ByVal e As Foxtable.ControlEventArgs)
        Forms("导出珠三角数据").Open()

    End Sub

    Public Sub Validating_cd29b0d6(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Sub Click_da8aeb7f(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_2a44cfe2(ByVal e As Foxtable.ControlEventArgs)
        Dim folder As New FolderBrowserDialog
        ' TextBox1 changes only when the user confirms a folder.
        If folder.ShowDialog() = DialogResult.OK Then
            e.Form.Controls("TextBox1").Value = folder.SelectedPath
        End If
    End Sub

    Public Sub AfterClose_5607cf7f(ByVal e As Foxtable.FormEventArgs)
        Dim ts As String
        ' After the form closes, table lssj is dropped if the zsj connection lists it. Option
        ' Compare Text makes the name check case-insensitive.
        For Each ts In Foxtable.GlobalProperties.GetTableNamesFromConnection("zsj")
            If ts = "lssj" Then
                Functions.Execute("Command", "Drop Table lssj")
            End If
        Next
    End Sub

End Module
