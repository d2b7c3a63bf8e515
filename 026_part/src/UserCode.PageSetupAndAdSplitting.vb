' Event handlers for several Foxtable forms, each reaching controls through e.Form.Controls and
' shared tables, forms and variables through GlobalProperties. The page-setup loader parses a
' settings text file line by line into form controls. The ad splitter clones the current row of
' _录入 once per ratio, scales its width and fees, then deletes the source row. The other handlers
' cascade tree-node checks, delete or flag checked rows, store a value before opening another
' form, toggle whether controls can be used, and move focus on arrow keys. Option Compare Text
' makes string comparisons in this module ignore case.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    '选择栏目后同时选中子目录
    Sub AfterCheckNode_3ebdbfb3(ByVal e As Foxtable.TreeViewEventArgs)
        ' Cascading runs only while Button1 is enabled. Checking a node also checks its parent,
        ' but its children are checked only when Button3 has focus; unchecking always clears the
        ' direct children.
        If e.Form.Controls("Button1").Enabled Then
            If e.Node.Checked = True Then
                ' Level > 0 ensures a parent node exists before ParentNode is used.
                If e.Node.Level > 0 AndAlso e.Node.ParentNode.Checked = False Then
                    e.Node.ParentNode.Checked = True
                End If
                If e.Form.Controls("Button3").Focused = True Then
                    For Each cNode As Foxtable.WinForm.TreeNode In e.Node.Nodes
                        cNode.Checked = True
                    Next
                End If
            Else
                For Each cNode As Foxtable.WinForm.TreeNode In e.Node.Nodes
                    cNode.Checked = False
                Next
            End If
        End If
    End Sub

    '打开页面设置时读取保存的设置值
    Sub AfterLoad_3ede7e2b(ByVal e As Foxtable.FormEventArgs)
        Dim fPath As String = GlobalProperties.ProjectPath & "Net\PageSetup.Txt"
        Dim sText As String = GlobalProperties.FileSys.ReadAllText(fPath)
        ' Entries 0 to 7 are read by position as key=value, keeping the text after the first '='.
        ' If lines end in CRLF, the line feed left at the start of each entry sits before the '='
        ' and is dropped by the Substring.
        Dim strs() As String = sText.Split(ChrW(13)) '换行符

        '纸张
        Dim iPaperCode As Integer = strs(0).Substring(strs(0).IndexOf("=") + 1)
        Dim sPaper As String  '纸张
        ' Maps the stored paper code to the combo text, e.g. 9 becomes A4. A code not listed
        ' leaves sPaper as Nothing.
        Select Case iPaperCode
            Case 66 : sPaper = "A2"
            Case 8 : sPaper = "A3"
            Case 9 : sPaper = "A4"
            Case 11 : sPaper = "A5"
            Case 12 : sPaper = "B4"
            Case 13 : sPaper = "B5"
            Case 0 : sPaper = "自定义"
        End Select
        e.Form.Controls("ComboBox1").Value = sPaper
        '纸张宽度
        e.Form.Controls("NumericComboBox1").Value = strs(1).Substring(strs(1).IndexOf("=") + 1)
        '页面高度
        e.Form.Controls("NumericComboBox2").Value = strs(2).Substring(strs(2).IndexOf("=") + 1)
        '打印方向
        e.Form.Controls("RadioButton2").Checked = strs(3).Substring(strs(3).IndexOf("=") + 1)
        '上边距
        e.Form.Controls("NumericComboBox3").Value = strs(4).Substring(strs(4).IndexOf("=") + 1)
        '下边距
        e.Form.Controls("NumericComboBox4").Value = strs(5).Substring(strs(5).IndexOf("=") + 1)
        '左边距
        e.Form.Controls("NumericComboBox5").Value = strs(6).Substring(strs(6).IndexOf("=") + 1)
        '右边距
        e.Form.Controls("NumericComboBox6").Value = strs(7).Substring(strs(7).IndexOf("=") + 1)
    End Sub

    '点击确定分拆后分拆广告, 把原有广告拆分到多个广告
    Sub Click_3f007c40(ByVal e As Foxtable.ControlEventArgs)
        Dim sValue As String = e.Form.Controls("TextBox1").Value
        If sValue = "" Then
            MessageBox.Show("请设置正确的分割比例! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Exit Sub
        End If

        ' Ratios are entered as |-separated numbers, one per advertiser in the comma-separated 广告主
        ' field. For example, 0.6|0.4 with "A,B" yields two rows holding 60% and 40% of the width
        ' and fees.
        Dim strs() As String = sValue.Split("|")
        For Each sStr As String In strs
            ' Val returns 0 for non-numeric text, so this one test rejects both text and zero
            ' ratios. Nothing checks that the ratios sum to 1.
            If Val(sStr) = 0 Then
                MessageBox.Show("分割比例必须全部是数值型, 且不得为0! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        Next
        Dim sAdv() As String = GlobalProperties.Tables("_录入").Current("广告主").Split(",") '广告主
        If strs.Length <> sAdv.Length Then
            MessageBox.Show("分割比例的数量与广告主数量不相符! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim sourceRow As Row
        Dim newRow As Row
        sourceRow = GlobalProperties.Tables("_录入").Current '指向原有数据行
        ' Each copy is cloned from the row at this saved index, and the copy is then taken as
        ' Current. sourceRow keeps the original values used for scaling.
        Dim iIndex As Integer = sourceRow.Index
        Dim i As Integer = 0
        For Each sStr As String In strs
            GlobalProperties.Tables("_录入").Rows(iIndex).Clone()
            newRow = GlobalProperties.Tables("_录入").Current
            ' Each copy gets the source value times its ratio, e.g. width 10 with ratio 0.5 gives
            ' 5. i walks sAdv in step with strs, and the length check above keeps it in range.
            newRow("宽") = sourceRow("宽") * Val(sStr)
            newRow("刊例费用") = sourceRow("刊例费用") * Val(sStr)
            newRow("推算费用") = sourceRow("推算费用") * Val(sStr)
            newRow("广告主") = sAdv(i)
            i += 1
        Next
        ' The source is deleted only after all copies exist, so its values stay readable
        ' throughout the loop.
        sourceRow.Delete() '删除原有广告
        MessageBox.Show("广告分拆成功! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        e.Form.Close()
    End Sub

    Sub Click_40c9095b(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("价格体系管理_Table2")
            Dim selectedRows As List(Of Row) = .GetCheckedRows
            ' Nothing happens when no rows are checked. Otherwise deletion needs OK confirmation,
            ' after which focus returns to the table.
            If selectedRows.Count > 0 Then '大于0则删除
                If MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    For Each r As Row In selectedRows
                        r.Delete()
                    Next
                    .Focus()
                End If
            End If
        End With
    End Sub

    Sub Click_4256e7be(ByVal e As Foxtable.ControlEventArgs)
        Dim rows As List(Of Row) = GlobalProperties.Tables.Item("编辑审核主窗口_Table1").GetCheckedRows()
        If rows.Count = 0 Then
            MessageBox.Show("请先勾选需要标记的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Writes 1 into the ID column of every checked row. The count reported is the number
            ' of checked rows.
            For Each r As Row In rows
                r.Item("ID") = 1
            Next
            MessageBox.Show("已经对" & rows.Count & "条数据记录作了标记! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Sub Click_42651dae(ByVal e As Foxtable.ControlEventArgs)
        ' The tjly config value is stored before either statistics form opens. Button5 having
        ' focus chooses 交叉统计; anything else chooses 分组统计.
        ProjectConfig.SaveConfigValue("tjly", "明细")
        If Not e.Form.Controls("Button5").Focused Then : GlobalProperties.Forms.Item("分组统计").Open()
        Else : GlobalProperties.Forms.Item("交叉统计").Open()
        End If
    End Sub

    Sub Click_42e68cd2(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("SplitContainer2").Visible = True Then '只有当右侧有数据可见时候打开候选值
            ' ColName is stored in the shared Vars before 候选值 opens.
            GlobalProperties.Vars("ColName") = "规格"
            GlobalProperties.Forms("候选值").Open()
        Else
            MessageBox.Show("请先进入数据录入状态! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Sub Click_42fc68e8(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = GlobalProperties.Tables.Item("用户管理_Table2").Current
        ' Deletion is skipped when the table has no current row.
        If Not r Is Nothing Then : r.Delete()
        End If
    End Sub

    'CheckBox的CheckedChanged事件, 用于控制相关控件是否可用
    Sub CheckedChanged_4376ccba(ByVal e As Foxtable.ControlEventArgs)
        ' One checkbox state enables or disables all six dependent controls together.
        Dim flag As Boolean = e.Sender.Checked
        e.Form.Controls("Label5").Enabled = flag
        e.Form.Controls("Label6").Enabled = flag
        e.Form.Controls("NumericComboBox1").Enabled = flag
        e.Form.Controls("Button3").Enabled = flag
        e.Form.Controls("TextBox2").Enabled = flag
        e.Form.Controls("Button6").Enabled = flag
    End Sub

    '广告录入页面, 向上按键切换上步
    Sub KeyDown_439856a5(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("NumericComboBox3").Select()
        End If
    End Sub

    Sub Click_447dea03(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("候选值2_Table1")
            ' Checks every row in the candidate table; an empty table skips the loop.
            For i As Integer = 0 To .Rows.Count - 1
                .Rows(i).Checked = True
            Next
            .Focus()
        End With
    End Sub

    Sub Click_45038085(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables.Item("数据合并_Table1")
            .ClearCheckedRows() '单选必须取消选择状态
        End With
    End Sub


    Sub Click_4512bc8f(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TreeView1").ExpandAll()
    End Sub

    '向上切换数值单位及文本框
    Sub KeyDown_4539b853(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Up Then
            ' Up goes to NumericComboBox2 unless it is disabled, in which case focus falls back to
            ' TextBox11.
            If e.Form.Controls("NumericComboBox2").Enabled Then
                e.Form.Controls("NumericComboBox2").Select()
            Else
                e.Form.Controls("TextBox11").Select()
            End If
        End If
    End Sub

    Sub CheckedChanged_468002ee(ByVal e As Foxtable.ControlEventArgs)
        ' Toggling this checkbox reruns Button7's Click handler through PerformClick.
        e.Form.Controls("Button7").PerformClick()
    End Sub

    Sub TextChanged_46c50d46(ByVal e As Foxtable.ControlEventArgs)
        ' Every text change re-filters the price table through the shared Filter function, using
        ' the box's current text.
        GlobalProperties.Functions.Execute("Filter", GlobalProperties.Tables("价格体系管理_Table2"), e.Form.Controls("TextBox2").Text)
    End Sub

    Sub KeyDown_46c50d46(ByVal e As Foxtable.ControlKeyEventArgs)
        ' Down or Enter moves focus into the table only when it has rows. Or and And do not
        ' short-circuit here, so the row count is read on every key press.
        If (e.KeyCode = Keys.Down Or e.KeyCode = Keys.Enter) And GlobalProperties.Tables("价格体系管理_Table2").Rows.Count > 0 Then
            e.Form.Controls("Table2").Select()
        End If
    End Sub

    Sub Click_47749f8a(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("TextBox1").Value <> "" And e.Form.Controls("TextBox2").Value <> "" Then
            ' Both fields must be non-empty. They are joined with ㄉ as the separator into one
            ' entry, which is passed to MailEdit with the list file name.
            Dim sText As String = e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("TextBox2").Value
            GlobalProperties.Functions.Execute("MailEdit", "ToMailList.Txt", sText)
            e.Form.Close()
        Else
            MessageBox.Show("邮件信息不完整, 请重新设置! ", "信息提示", MessageBoxButtons.OK)
        End If
    End Sub

    Sub Click_478467db(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    '数据分析页面设置图表区字体
    Sub Click_47efef46(ByVal e As Foxtable.ControlEventArgs)
        ' Row 0, column N of _查询 is set to 图表区 before the chart appearance form opens.
        GlobalProperties.Tables("_查询")(0, "N") = "图表区"
        GlobalProperties.Forms.Item("图表外观").Open()
    End Sub

    Sub Click_48d428c0(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("价格体系管理_Table1")
            .AddNew()
            .Focus()
        End With
    End Sub

    Sub Click_4ac68629(ByVal e As Foxtable.ControlEventArgs)
        ' Pending changes in 刊例价格_Table1 are saved before the form closes.
        GlobalProperties.DataTables.Item("刊例价格_Table1").Save()
        e.Form.Close()
    End Sub

End Module
