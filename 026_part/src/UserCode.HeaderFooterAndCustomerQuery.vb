Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_0d696a4a(ByVal e As Foxtable.ControlEventArgs)
        '页面设置
        Dim PsPath As String = GlobalProperties.ProjectPath & "Net\PageSetup.Txt"
        ' The text is split on carriage returns only, so each piece after the first still begins
        ' with its line feed. That is why each replacement starts with vbLf and the join uses
        ' vbCr, which keeps the CR LF line endings intact.
        Dim allText As String = GlobalProperties.FileSys.ReadAllText(PsPath)
        Dim ss As String() = allText.Split(New Char() {vbCr})

        ' Entries 19 to 32 are overwritten by position, so the file must have at least 33 lines in
        ' this order. All other lines are written back as they were read.
        ss(19) = vbLf & "页眉标题左=" & e.Form.Controls("TextBox1").Value
        ss(20) = vbLf & "页眉标题中=" & e.Form.Controls("TextBox2").Value
        ss(21) = vbLf & "页眉标题右=" & e.Form.Controls("TextBox3").Value
        ' The font is stored as name, size and style joined by commas, taken from the title text
        ' box's own font.
        ss(22) = vbLf & "页眉字体=" & e.Form.Controls("TextBox1").Font.Name & "," & e.Form.Controls("TextBox1").Font.Size & "," & e.Form.Controls("TextBox1").Font.Style
        ss(23) = vbLf & "页眉后间距=" & CDbl(e.Form.Controls("NumericComboBox1").Value)
        ss(24) = vbLf & "页眉分割线=" & e.Form.Controls("CheckBox1").Checked
        ss(25) = vbLf & "页脚标题左=" & e.Form.Controls("TextBox4").Value
        ss(26) = vbLf & "页脚标题中=" & e.Form.Controls("TextBox5").Value
        ss(27) = vbLf & "页脚标题右=" & e.Form.Controls("TextBox6").Value
        ss(28) = vbLf & "页脚字体=" & e.Form.Controls("TextBox4").Font.Name & "," & e.Form.Controls("TextBox4").Font.Size & "," & e.Form.Controls("TextBox4").Font.Style
        ss(29) = vbLf & "页脚前间距=" & CDbl(e.Form.Controls("NumericComboBox2").Value)
        ss(30) = vbLf & "页脚分割线=" & e.Form.Controls("CheckBox2").Checked
        ss(31) = vbLf & "打印页眉=" & e.Form.Controls("CheckBox3").Checked
        ss(32) = vbLf & "打印页脚=" & e.Form.Controls("CheckBox4").Checked

        GlobalProperties.FileSys.WriteAllText(PsPath, String.Join(vbCr, ss), False)
        e.Form.Close()
    End Sub

    ''' <summary>
    ''' Each link name opens its own form. The help entry starts the .Chm file only when it exists,
    ''' and the feedback entry starts a mailto link through the system's mail handler.
    ''' </summary>
    Public Sub TopicLinkClick_0e274cf9(ByVal e As Foxtable.TopicLinkEventArgs)
        Select Case e.Link.Name
            Case "Sydw"
                GlobalProperties.Forms.Item("单位设置").Open()
            Case "Tbrq"
                GlobalProperties.Forms.Item("同步日期").Open()
            Case "Xgmm"
                GlobalProperties.Forms.Item("用户密码").Open()
            Case "Rjzc"
            Case "About"
                GlobalProperties.Forms.Item("关于").Open()
            Case "Yhsc"
                Dim process As New Foxtable.Process
                process.File = GlobalProperties.ProjectPath & "AdSys.Chm"
                If GlobalProperties.FileSys.FileExists(process.File) Then
                    process.Start()
                Else
                    MessageBox.Show("系统没有发现帮助文件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Case "Wtfk"
                Dim process As New Foxtable.Process
                process.File = "mailto:feedback@mail.example"
                process.Start()
        End Select
    End Sub

    Public Sub Click_0e385870(ByVal e As Foxtable.ControlEventArgs)
        ' Each checked row of the 编辑审核 table is locked, and unchecked rows are left unchanged.
        Dim rows As List(Of Foxtable.Row) = GlobalProperties.Tables.Item("编辑审核主窗口_Table1").GetCheckedRows()
        For Each row As Foxtable.Row In rows
            row.Locked = True
        Next
    End Sub

    Public Sub Click_0eaf884f(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables.Item("Web用户管理_Table1").AddNew()
    End Sub

    Public Sub Click_0f0ed91d(ByVal e As Foxtable.ControlEventArgs)
        Dim Str As String
        Dim ValueList, ColName As String
        ' Each of the six passes pairs one column with its control's text, and a pass whose text
        ' is empty adds no condition.
        For Curr As Integer = 1 To 6
            Select Case Curr
                Case 1 : ColName = "一级行业" : ValueList = e.Form.Controls("CheckedComboBox1").Value
                Case 2 : ColName = "二级行业" : ValueList = e.Form.Controls("CheckedComboBox2").Value
                Case 3 : ColName = "来源地" : ValueList = e.Form.Controls("CheckedComboBox3").Value
                Case 4 : ColName = "一级部门" : ValueList = e.Form.Controls("CheckedComboBox4").Value
                Case 5 : ColName = "品牌" : ValueList = e.Form.Controls("TextBox1").Value
                Case 6 : ColName = "广告主" : ValueList = e.Form.Controls("TextBox2").Value
            End Select
            ' Opening brackets are removed, "*" is wrapped in brackets, and single quotes are
            ' doubled so each value stays inside its SQL literal.
            If ValueList <> "" Then ValueList = ValueList.Replace("[", "").Replace("'", "''").Replace("*", "[*]") Else Continue For
            Dim Values As String() = ValueList.Split(New Char() {","c})
            Dim Andstr As String : Andstr = ""
            For Each item As String In Values
                ' 品牌 and 广告主 match as substrings with LIKE '%item%', while the other columns
                ' require exact equality.
                If "品牌,广告主".Contains(ColName) Then
                    Andstr = Andstr & " or" & " " & ColName & " like " & "'%" & item & "%'"
                Else
                    Andstr = Andstr & " or" & " " & ColName & "=" & "'" & item & "'"
                End If
            Next
            ' Every term starts with " or ", so Remove(0, 4) drops the first one. For example,
            ' 一级行业 "A,B" adds " and (一级行业='A' or 一级行业='B')".
            Str = Str & " and (" & Andstr.Remove(0, 4) & ")"
        Next
        Dim TreeCol As String = ""
        If Str = "" Then
            MessageBox.Show("请先设置查询条件! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Remove(0, 5) drops the leading " and ". The date, media, industry and department
        ' conditions from Vars are then prefixed, and the full clause is saved under khtj.
        Str = GlobalProperties.Vars.Var("Rqqx") & " and " & GlobalProperties.Vars.Var("Mtqx") & " and " & GlobalProperties.Vars.Var("Hyqx") & " and " & GlobalProperties.Vars.Var("Bmqx") & " and (" & Str.Remove(0, 5) & ")"
        ProjectConfig.SaveConfigValue("khtj", Str)
        ' The checked radio button's text serves as the column name, both for the distinct query
        ' and for building the tree.
        If e.Form.Controls("RadioButton1").Checked Then
            TreeCol = e.Form.Controls("RadioButton1").Text
        Else
            TreeCol = e.Form.Controls("RadioButton2").Text
        End If
        ' The status message is set and DoEvents lets it paint before the query blocks the
        ' interface.
        RibbonMenu.StatusBar.Message2 = "正在查询, 请稍候...".PadLeft(30)
        Application.DoEvents()
        Dim dtab As Foxtable.DataTable = GlobalProperties.Functions.Execute("Data", "Select distinct " & TreeCol & " from YS_广告数据 where " & Str)
        RibbonMenu.StatusBar.Reset()
        ' When rows are found, the third tab is enabled and shown and the tree is built from the
        ' distinct values. Otherwise only a message appears.
        If dtab.DataRows.Count > 0 Then
            e.Form.Controls("TabControl1").TabPages(2).Enabled = True
            e.Form.Controls("TabControl1").SelectedIndex = 2
            e.Form.Controls("TabControl1").Visible = True
            GlobalProperties.Functions.Execute("Menu_CX")
            GlobalProperties.Functions.Execute("Menu_PT")
            e.Form.Controls("TreeView1").BuildTree(dtab, TreeCol)
        Else
            MessageBox.Show("系统没有发现符合条件的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Public Sub Click_0f2fd444(ByVal e As Foxtable.ControlEventArgs)
        ' The candidate form opens only while SplitContainer2 is visible. ColName is the variable
        ' the candidate add handler reads to choose its editor form.
        If e.Form.Controls("SplitContainer2").Visible = True Then
            GlobalProperties.Vars.Var("ColName") = "版面名称"
            GlobalProperties.Forms.Item("候选值").Open()
        Else
            MessageBox.Show("请先进入数据录入状态! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Public Sub CheckedChanged_0f5016b1(ByVal e As Foxtable.ControlEventArgs)
        ' All three controls follow the sender's checked state.
        e.Form.Controls("TextBox2").Enabled = e.Sender.Checked
        e.Form.Controls("Button4").Enabled = e.Sender.Checked
        e.Form.Controls("Label2").Enabled = e.Sender.Checked
    End Sub

    Public Sub AfterLoad_0f536c7d(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = GlobalProperties.Vars.Var("Date")
    End Sub

    Public Sub Click_109180ef(ByVal e As Foxtable.ControlEventArgs)
        ' Pending edits on the current candidate row are rejected before the form closes.
        GlobalProperties.Tables.Item("候选值_Table1").Current.DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub Click_109bb6f3(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms.Item("占版调整").Open()
    End Sub
    Public Sub Click_11184df4(ByVal e As Foxtable.ControlEventArgs)
        ' J in the first _查询 row is set to "部门权限" before 权限列表 opens, as the 行业权限 handler does with
        ' its own value.
        GlobalProperties.Tables.Item("_查询").Item(0, "J", False) = "部门权限"
        GlobalProperties.Forms.Item("权限列表").Open()
    End Sub

    Public Sub Click_11249185(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("SplitContainer2").Visible = True Then
            GlobalProperties.Vars.Var("ColName") = "计价版位"
            GlobalProperties.Forms.Item("候选值").Open()
        Else
            MessageBox.Show("请先进入数据录入状态! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    Public Sub Enter_11405a86(ByVal e As Foxtable.ControlEventArgs)
        ' When TextBox4 holds "中缝", entering this box copies "中缝" into it as well.
        If e.Form.Controls("TextBox4").Value = "中缝" Then e.Sender.Value = "中缝"
    End Sub

    Public Sub KeyDown_11405a86(ByVal e As Foxtable.ControlKeyEventArgs)
        ' The Up arrow moves focus back to TextBox4.
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("TextBox4").Select()
        End If
        ' Ctrl with a digit from 1 to 9 inserts Ⅰ to Ⅸ at the selection, and Ctrl+0 inserts Ⅹ.
        ' Setting e.Cancel stops the key's normal handling, while other Ctrl keys exit without
        ' cancelling.
        If e.Control = True Then
            Select Case e.KeyCode
                Case Keys.D1 : e.Sender.SelectedText = "Ⅰ"
                Case Keys.D2 : e.Sender.SelectedText = "Ⅱ"
                Case Keys.D3 : e.Sender.SelectedText = "Ⅲ"
                Case Keys.D4 : e.Sender.SelectedText = "Ⅳ"
                Case Keys.D5 : e.Sender.SelectedText = "Ⅴ"
                Case Keys.D6 : e.Sender.SelectedText = "Ⅵ"
                Case Keys.D7 : e.Sender.SelectedText = "Ⅶ"
                Case Keys.D8 : e.Sender.SelectedText = "Ⅷ"
                Case Keys.D9 : e.Sender.SelectedText = "Ⅸ"
                Case Keys.D0 : e.Sender.SelectedText = "Ⅹ"
                Case Else : Exit Sub
            End Select
            e.Cancel = True
        End If
    End Sub
    Public Sub Click_11a65a3f(ByVal e As Foxtable.ControlEventArgs)
        ' Pending changes are reverted on the row held in Vars("r"), such as the row the candidate
        ' add handler stored there.
        GlobalProperties.Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub AfterLoad_127fd66b(ByVal e As Foxtable.FormEventArgs)
        ' The visible columns and widths are given as name|width pairs.
        GlobalProperties.Tables.Item("部门关联_Table1").SetColVisibleWidth("来源地|78|一级部门|110|二级部门|110|三级部门|110")
        e.Form.Controls("Table1").Select()
    End Sub
End Module
