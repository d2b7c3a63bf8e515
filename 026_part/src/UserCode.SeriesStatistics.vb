' Event handlers for several Foxtable forms. They toggle control states, discard or save table
' edits, fill a candidate-value grid from SQL, save and restore statistics settings, and open a
' permission list. State passes between forms through the shared variables "r", "YN1", "YN2" and
' "ColName", and through row 0 of the "_查询" table. The settings string saved by Click_d14a6e3b is
' split back apart in AfterLoad_d140f9d1, so both must keep the same field order. Option Compare
' Text makes "=" and Select Case string matches case-insensitive.
Option Compare Text
Imports System.Reflection
Imports Foxtable


Partial Public Module UserCode


    ''' <summary>
    ''' The checkbox's checked state turns the five dependent controls on or off together, so they
    ''' are only usable while the box is ticked.
    ''' </summary>
    Public Sub CheckedChanged_cdad8fd9(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("NumericComboBox2").Enabled = e.Sender.Checked
        e.Form.Controls("Label7").Enabled = e.Sender.Checked
        e.Form.Controls("TextBox1").Enabled = e.Sender.Checked
        e.Form.Controls("Button3").Enabled = e.Sender.Checked
        e.Form.Controls("Button8").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_ce64491d(ByVal e As Foxtable.ControlEventArgs)
        ' Rejecting changes on the row held in variable "r" throws away every edit made through
        ' this form before it closes, so nothing unsaved remains on that row.
        Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub CheckedChanged_cea5784c(ByVal e As Foxtable.ControlEventArgs)
        ' With no current row in "_录入" the handler returns and writes nothing; otherwise unchecked
        ' stores 0 and checked stores 1 in column ID.
        Dim Row As Row = Tables("_录入").Current
        If Row Is Nothing Then Exit Sub
        If e.Sender.Checked = False Then
            Row("ID") = 0
        Else
            Row("ID") = 1
        End If
    End Sub

    Public Sub KeyDown_cea5784c(ByVal e As Foxtable.ControlKeyEventArgs)
        ' Only the Up arrow is handled: it moves focus to CheckBox2, and every other key is left
        ' to the control.
        If (e.KeyCode = System.Windows.Forms.Keys.Up) Then
            e.Form.Controls("CheckBox2").Select()
            Exit Sub
        End If

    End Sub

    Public Sub Click_ceaf74c3(ByVal e As Foxtable.ControlEventArgs)
        Dim dtl As Table = Tables("价格体系管理_Table1")

        ' Checked rows are cleared first, then focus goes back to the grid so the user can keep
        ' working in it.
        dtl.ClearCheckedRows()
        dtl.Focus()
    End Sub

    ''' <summary>
    ''' The title and start date come from variables "YN1" and "Date"; the end date defaults to
    ''' today.
    ''' </summary>
    Public Sub AfterLoad_cefff582(ByVal e As Foxtable.FormEventArgs)
        e.Form.Text = "【" & Vars.Var("YN1") & "】项目维护窗口"
        e.Form.Controls("DateTimePicker1").Value = Vars.Var("Date")
        e.Form.Controls("DateTimePicker2").Value = Date.Today()
        Dim filter As String
        Dim Str As String
        Dim i As Integer
        DataTables("候选值2_Table1").SysStyles("EmptyArea").BackColor = Color.White
        Dim temp() As String
        ' "YN2" holds entries separated by "|", each written as "column,value", and each entry
        ' needs a comma. For example "品牌,A|地区," builds " and 品牌='A' and (地区='' or 地区 is null)": an
        ' empty value also matches null.
        temp = Vars.Var("YN2").Split("|")
        For i = 0 To temp.Length - 1
            If temp(i).Substring(temp(i).IndexOf(",") + 1) = "" Then
                filter = filter & " and (" & temp(i).Substring(0, temp(i).IndexOf(",")) & "='' or " & temp(i).Substring(0, temp(i).IndexOf(",")) & " is null)"
            Else
                ' Single quotes in the value are doubled so the value stays a valid SQL string
                ' literal.
                filter = filter & " and " & temp(i).Substring(0, temp(i).IndexOf(",")) & "='" & temp(i).Substring(temp(i).IndexOf(",") + 1).Replace("'", "''") & "'"

            End If


        Next
        ' Removing the first five characters drops the leading " and " that the loop put in front
        ' of the first condition.
        filter = filter.Remove(0, 5)
        ' "YN1" selects the source table and the column layout. Str holds "column|width" pairs for
        ' SetColVisibleWidth; "商品名称" and "关联信息" read a table named after themselves.
        Select Case True
            Case Vars.Var("YN1") = "商品名称", Vars.Var("YN1") = "关联信息"
                filter = "select * from YS_" & Vars.Var("YN1") & " where " & filter
                Str = Vars.Var("YN1") & "|518"
            Case Vars.Var("YN1") = "关联部门"
                filter = "select * from YS_品牌部门 where " & filter
                Str = "来源地|68|一级部门|150|二级部门|150|三级部门|150"
            Case Vars.Var("YN1") = "报型"
                filter = "select * from 采集_报型 where " & filter
                Str = "报型|150|高|109|宽|109|面积|150"
            Case Vars.Var("YN1") = "人员"
                filter = "select * from 采集_部门人员 where " & filter
                Str = "人员|518"
        End Select
        With Tables("候选值2_Table1")
            ' The grid is filled from the "监测数据库" data source, its sort order comes from the
            ' shared "Sort" function, and editing is then turned off.
            .Fill(filter, "监测数据库")
            .SetColVisibleWidth(Str)
            .Sort = Functions.Execute("Sort", Tables("候选值2_Table1"))
            .AllowEdit = False
        End With
        e.Form.Controls("Table1").Select()
    End Sub

    Public Sub BeforeClose_cefff582(ByVal e As Foxtable.FormEventArgs)
        Dim dtl As DataTable = DataTables("候选值2_Table1")
        ' Pending grid changes are written back only when there are any, so closing without edits
        ' does no save.
        If dtl.HasChanges Then dtl.Save()
    End Sub

    Public Sub Click_cfa26741(ByVal e As Foxtable.ControlEventArgs)
        ' The mode "媒体权限" goes into row 0, column J of "_查询" before the permission list form
        ' opens.
        Tables("_查询")(0, "J") = "媒体权限"
        Forms("权限列表").Open()
    End Sub

    Public Sub Click_d0cebc74(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub DoubleClick_d13ba826(ByVal e As Foxtable.ControlEventArgs)
        ' An empty selection returns at once; otherwise the item is removed only after the user
        ' confirms with OK.
        Dim s As String = e.Form.Controls("ListBox1").Value
        If s = "" Then
            Exit Sub
        End If
        Dim MR As System.Windows.Forms.DialogResult
        MR = MessageBox.Show("确定要将【" & s & "】从邮件附件中删除吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

        If MR = DialogResult.OK Then
            e.Form.Controls("ListBox1").Items.Remove(s)
        End If
    End Sub

    Public Sub AfterLoad_d140f9d1(ByVal e As Foxtable.FormEventArgs)
        ' All three dates default to today, ComboBox1 gets the same choices as CheckedComboBox1,
        ' and I3 is cleared before any saved settings are applied.
        e.Form.Controls("DateTimePicker1").Value = Date.Today()
        e.Form.Controls("DateTimePicker2").Value = Date.Today()
        e.Form.Controls("DateTimePicker3").Value = Date.Today()
        e.Form.Controls("ComboBox1").ComboList = e.Form.Controls("CheckedComboBox1").ComboList
        Tables("_查询")(0, "I3") = Nothing
        Dim str As String
        str = ProjectConfig.GetConfigValue("tjly", "") '读取配置 
        Dim str2() As String
        ' The config value "新增" means a new item, so no settings are restored and the controls
        ' keep their defaults.
        Select Case str
            Case "新增"
                Exit Select
            Case Else
                ' Text after "§" goes back into I3; if there is no "§", the split gives one part
                ' and I3 stays cleared.
                str2 = str.Split("§")
                If str2.Length = 2 Then Tables("_查询")(0, "I3") = str2(1)
                Dim i As Integer
                ' Field 0 is the item name. Fields 1 to 28 go to controls in the same order
                ' Click_d14a6e3b writes them, and only the fields present are applied: a string
                ' with five fields sets just the first four controls after the name.
                str2 = str2(0).Split("ㄉ")
                e.Form.Controls("TextBox8").Value = str2(0)

                For i = 1 To str2.Length - 1
                    Select Case i
                        Case 1
                            e.Form.Controls("RadioButton1").Checked = str2(i)
                        Case 2
                            e.Form.Controls("RadioButton2").Checked = str2(i)
                        Case 3
                            e.Form.Controls("DateTimePicker1").Value = str2(i)
                        Case 4
                            e.Form.Controls("DateTimePicker2").Value = str2(i)
                        Case 5
                            e.Form.Controls("NumericComboBox1").Value = str2(i)
                        Case 6
                            e.Form.Controls("DateTimePicker3").Value = str2(i)
                        Case 7
                            e.Form.Controls("RadioButton3").Checked = str2(i)
                        Case 8
                            e.Form.Controls("RadioButton4").Checked = str2(i)
                        Case 9
                            e.Form.Controls("RadioButton5").Checked = str2(i)
                        Case 10
                            e.Form.Controls("CheckedComboBox1").Value = str2(i)
                        Case 11
                            e.Form.Controls("ComboBox1").Value = str2(i)
                        Case 12
                            e.Form.Controls("ComboBox2").Value = str2(i)
                        Case 13
                            e.Form.Controls("CheckBox1").Checked = str2(i)
                        Case 14
                            e.Form.Controls("CheckBox2").Checked = str2(i)
                        Case 15
                            e.Form.Controls("NumericComboBox2").Value = str2(i)
                        Case 16
                            e.Form.Controls("TextBox1").Value = str2(i)
                        Case 17
                            e.Form.Controls("CheckBox3").Checked = str2(i)
                        Case 18
                            e.Form.Controls("TextBox2").Value = str2(i)
                        Case 19
                            e.Form.Controls("CheckBox4").Checked = str2(i)
                        Case 20
                            e.Form.Controls("TextBox3").Value = str2(i)
                        Case 21
                            e.Form.Controls("CheckBox5").Checked = str2(i)
                        Case 22
                            e.Form.Controls("TextBox4").Value = str2(i)
                        Case 23
                            e.Form.Controls("CheckBox6").Checked = str2(i)
                        Case 24
                            e.Form.Controls("TextBox5").Value = str2(i)
                        Case 25
                            e.Form.Controls("CheckBox7").Checked = str2(i)
                        Case 26
                            e.Form.Controls("TextBox6").Value = str2(i)
                        Case 27
                            e.Form.Controls("CheckBox8").Checked = str2(i)
                        Case 28
                            e.Form.Controls("TextBox7").Value = str2(i)
                    End Select
                Next
        End Select
        ' Button7 is clicked after the settings are restored, so its handler sees the restored
        ' values.
        e.Form.Controls("Button7").PerformClick()
    End Sub

    ''' <summary>
    ''' Button1 and Button4 share this handler; which one has focus decides between running the
    ''' statistics and saving the settings.
    ''' </summary>
    Public Sub Click_d14a6e3b(ByVal e As Foxtable.ControlEventArgs)
        '统计及保存设置
        Dim sql As String = e.Form.Controls("TextBox7").Value
        ' A non-empty SQL in TextBox7 goes through the "SQL" function first, and a result of "NO"
        ' stops both running and saving.
        If sql <> "" Then
            If Functions.Execute("SQL", sql) = "NO" Then Exit Sub
        End If
        ' The fields are joined with "ㄉ" in the fixed order read back by AfterLoad_d140f9d1, with
        ' the SQL last and I3 after "§". Adding or moving a field means changing both methods.
        Dim str As String = e.Form.Controls("TextBox8").Value & "ㄉ" & e.Form.Controls("RadioButton1").Checked & "ㄉ" & e.Form.Controls("RadioButton2").Checked & "ㄉ" & _
        e.Form.Controls("DateTimePicker1").Value & "ㄉ" & e.Form.Controls("DateTimePicker2").Value & "ㄉ" & e.Form.Controls("NumericComboBox1").Value & "ㄉ" & _
        e.Form.Controls("DateTimePicker3").Value & "ㄉ" & e.Form.Controls("RadioButton3").Checked & "ㄉ" & e.Form.Controls("RadioButton4").Checked & "ㄉ" & _
        e.Form.Controls("RadioButton5").Checked & "ㄉ" & e.Form.Controls("CheckedComboBox1").Value & "ㄉ" & e.Form.Controls("ComboBox1").Value & "ㄉ" & _
        e.Form.Controls("ComboBox2").Value & "ㄉ" & e.Form.Controls("CheckBox1").Checked & "ㄉ" & e.Form.Controls("CheckBox2").Checked & "ㄉ" & _
        e.Form.Controls("NumericComboBox2").Value & "ㄉ" & e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("CheckBox3").Checked & "ㄉ" & _
        e.Form.Controls("TextBox2").Value & "ㄉ" & e.Form.Controls("CheckBox4").Checked & "ㄉ" & e.Form.Controls("TextBox3").Value & "ㄉ" & _
        e.Form.Controls("CheckBox5").Checked & "ㄉ" & e.Form.Controls("TextBox4").Value & "ㄉ" & e.Form.Controls("CheckBox6").Checked & "ㄉ" & _
        e.Form.Controls("TextBox5").Value & "ㄉ" & e.Form.Controls("CheckBox7").Checked & "ㄉ" & e.Form.Controls("TextBox6").Value & "ㄉ" & _
        e.Form.Controls("CheckBox8").Checked & "ㄉ" & sql & "§" & Tables("_查询")(0, "I3")
        ' The config value is read before anything is saved, so "新增" here means the item being
        ' saved is new.
        Dim tag As String = ProjectConfig.GetConfigValue("tjly", "")
        If e.Form.Controls("Button1").Focused Then
            ' The "Tj_xl" function runs the statistics with the settings string, then the output
            ' form shows its first tab with the result heading.
            Functions.Execute("Tj_xl", str)
            Dim f = Forms("输出")
            f.Controls("TabControl1").SelectedIndex = 0
            f.Controls("Label16").Text = "【自定义序列统计结果】"
            f.Controls("TabControl1").Visible = True
            Functions.Execute("Menu_PT")
            Functions.Execute("Menu_Cx")
        End If
        If e.Form.Controls("Button4").Focused Then
            If e.Form.Controls("TextBox8").Value = "" Then
                MessageBox.Show("为保证管理有序, 请给当前的统计项目设置一个不重复的名称! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim tv As Foxtable.WinForm.TreeNode = Forms("输出").Controls("TreeView1").SelectedNode
            ' When editing, the selected node is the item itself, so its parent is used to check
            ' the sibling names; for a new item the selected node is already the group.
            If tag <> "新增" Then tv = tv.ParentNode
            For Each tn As Foxtable.WinForm.TreeNode In tv.Nodes
                ' A matching sibling name is rejected, except when editing and the match is the
                ' node being edited itself, so an item can be saved again under its own name.
                If tn.Text = e.Form.Controls("TextBox8").Value AndAlso (tag = "新增" Or Forms("输出").Controls("TreeView1").SelectedNode.Text <> tn.Text) Then
                    MessageBox.Show("保存的项目名称不能与现有的重复, 请重新设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Next
            ' The settings are stored under the item name in "XltjList.Txt" through "MailEdit",
            ' and also kept in config so the form can reload them next time.
            Functions.Execute("MailEdit", "XltjList.Txt", str, e.Form.Controls("TextBox8").Value)
            ProjectConfig.SaveConfigValue("tjly", str)
            MessageBox.Show("当前设置保存成功! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Public Sub Click_d15d6192(ByVal e As Foxtable.ControlEventArgs)
        Dim dtl As DataTable = CurrentTable.DataTable
        Dim ColumnsName As String
        ' For "候选值_Table1" the column comes from "ColName", with "区域" mapped to "地区或类别".
        If dtl.name = "候选值_Table1" Then
            If Vars.Var("ColName") = "区域" Then
                ColumnsName = "地区或类别"
            Else
                ColumnsName = Vars.Var("ColName")
            End If
        End If
        If dtl.name = "候选值2_Table1" Then
            ' The check is a substring test on the comma-joined list of names, so it passes for
            ' "商品名称", "关联信息" or "人员".
            If ("商品名称,关联信息,人员").Contains(Vars.Var("YN1")) = True Then ColumnsName = Vars.Var("YN1")
        End If
        ' The TextBox1 value is written into the chosen column of the row in variable "r", and the
        ' form then closes.
        Vars.Var("r")(ColumnsName) = e.Form.Controls("TextBox1").Value
        e.Form.Close()
    End Sub

    Public Sub Click_d19956c7(ByVal e As Foxtable.ControlEventArgs)
        ' RadioButton1 chooses the "行业权限" mode and anything else chooses "部门权限", stored in row 0,
        ' column J of "_查询" before the list opens.
        If e.Form.Controls("RadioButton1").Checked = True Then
            Tables("_查询")(0, "J") = "行业权限"
        Else
            Tables("_查询")(0, "J") = "部门权限"
        End If
        Forms("权限列表").Open()
    End Sub

End Module
