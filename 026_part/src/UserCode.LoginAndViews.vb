' Event handlers for Foxtable forms cover saving a view layout, logging in, choosing a folder,
' checking every tree node or table row, cloning a row, editing a row and setting up a log query.
' The handlers share state through Vars. Login fills User and the permission variables. The clone
' handler leaves a row in Vars("r"), and the banner handler writes to that row. After each Query
' call, its result is read from Vars("List"). Option Compare Text makes every string comparison
' here case-insensitive, including the empty-value and user-name checks.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode
    Public Sub Click_8acac327(ByVal e As Foxtable.ControlEventArgs)


        ' A view name is required. Exiting here leaves the form open, so the user can fill in the
        ' name.
        If e.Form.Controls.Item("TextBox1").Value = "" Then
            MessageBox.Show("为保证管理有序, 视图名称必须设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Exit Sub
        End If

        ' Select runs on the DataTable, so any row with 显示 set passes, whatever the table view
        ' shows.
        Dim rowss As List(Of Foxtable.DataRow) = DataTables("视图_Table1").Select("[显示] = 1")
        If rowss.Count = 0 Then
            MessageBox.Show("视图中的显示列必须有 1 个或以上! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Exit Sub
        End If


        Dim strmc As String
        Dim row As Foxtable.Row
        For Each row In Tables("视图_Table1").Rows
            ' Each row adds a record that starts with ㄉ and has five |-separated fields: order
            ' number, field name, display name (the field name when empty), width and the 显示
            ' value. For example, row 1 with 日期, an empty display name and width 80 gives
            ' "ㄉ1|日期|日期|80|" followed by the 显示 value. strmc starts as Nothing, which concatenates
            ' as empty.
            strmc &= "ㄉ" & row("序号") & "|" & row("字段名称").Trim & "|" & IIf(row("显示名称") = "", row("字段名称"), row("显示名称")).Trim & "|" & row("显示宽度") & "|" & row("显示")
        Next

        ' The leading separator is removed and the view name is put in front, giving "name ㄉ
        ' record ㄉ record…".
        strmc = e.Form.Controls.Item("TextBox1").Value & "ㄉ" & strmc.TrimStart("ㄉ"c)
        ' Vars("YN1") picks the list file that receives the layout. If no case matches, nothing is
        ' written, but the form still closes.
        Select Case Vars.Var("YN1")
            Case "【数据录入】视图管理"
                Functions.Execute("MailEdit", "SjlrList.Txt", strmc)
            Case "【编辑审核】视图管理"
                Functions.Execute("MailEdit", "BjxgList.Txt", strmc)
            Case "【广告查询】视图管理"
                Functions.Execute("MailEdit", "GgcxList.Txt", strmc)
            Case "【版面查询】视图管理"
                Functions.Execute("MailEdit", "BmcxList.Txt", strmc)
            Case "【客户查询】视图管理"
                Functions.Execute("MailEdit", "KhcxList.Txt", strmc)
            Case "【图表查询】视图管理"
                Functions.Execute("MailEdit", "TbcxList.Txt", strmc)
        End Select
        e.Form.Close()
    End Sub

    Public Sub Click_8b6c92c4(ByVal e As Foxtable.ControlEventArgs)
        ' The user is stored before the check. Doubling single quotes keeps the name and password
        ' inside their SQL literals.
        Vars.Var("User") = e.Form.Controls.Item("ComboBox1").Value
        Dim dt As Foxtable.DataTable
        Dim strSql As String = "select Top 1 * from [user_管理] where 用户名='" & Replace(Vars.Var("User") & "", "'", "''") & "' and 密码='" & Replace(e.Form.Controls.Item("TextBox1").Value & "", "'", "''") & "'"
        dt = Functions.Execute("Data", strSql)

        ' Top 1 returns at most one row, so a count of 1 means the name and password matched.
        If dt.DataRows.Count = 1 Then
            '登录日志
            Functions.Execute("UserRZ", "进入系统")
            Vars.Var("Rqqx") = "(日期>='2010-1-1' And 日期<='2011-2-28')"

            Dim dr As Foxtable.DataRow
            dr = dt.DataRows(0)
            ' Each permission field is passed to Menu_MH with the columns it covers. Gnqx and Yjqx
            ' are assigned just before Menu_QX and Menu_Yj run.
            Vars.Var("Mtqx") = Functions.Execute("Menu_MH", dr("媒体权限"), "区域,媒体名称")
            Vars.Var("Hyqx") = Functions.Execute("Menu_MH", dr("行业权限"), "一级行业,二级行业,三级行业")
            Vars.Var("Bmqx") = Functions.Execute("Menu_MH", dr("部门权限"), "来源地,一级部门,二级部门,三级部门")
            Vars.Var("Gnqx") = dr("功能权限")
            Functions.Execute("Menu_QX")
            Vars.Var("Yjqx") = dr("右键权限")
            Functions.Execute("Menu_Yj")
            Functions.Execute("Print_Setup")

            Dim str1 As String = ProjectPath & "Net\Config.Ini"
            ' These defaults apply when Config.Ini is missing: a placeholder unit name, style "0"
            ' and the date 2000-01-01.
            Dim strX() As String = New String() {"暂未设置", "0", CStr(#1/1/2000#)}

            If FileSys.FileExists(str1) Then
                ' The file is split on carriage returns. Entries 0 and 1 are read unconditionally,
                ' so the file needs at least two lines.
                strX = FileSys.ReadAllText(str1).Split(vbCr)
            End If

            Vars.Var("Dwmc") = strX(0)
            ' The unit part of the status bar appears only when a unit name is set.
            RibbonMenu.StatusBar.DefaultMessage = IIf(Vars.Var("Dwmc") <> "", "【使用单位】" & Vars.Var("Dwmc"), "") & "; 【当前用户】" & Vars.Var("User")


            VisualStyle = strX(1)
            ' Only a file with exactly three entries supplies the date. Any other count falls back
            ' to the default.
            If strX.Length = 3 Then
                Vars.Var("Date") = strX(2)
            Else
                Vars.Var("Date") = #1/1/2000#
            End If

            Tables("_录入").Cols.Item("备注").CloseWindow()

            strSql = "Select distinct 发布形式 from 采集_发布形式 where 1=1"

            ' The distinct publication forms become the drop-down list of the 发布形式 column.
            Functions.Execute("Query", strSql, "发布形式")
            Tables("_录入").Cols.Item("发布形式").ComboList = Vars.Var("List")
            Tables("_查询").Cols.Item("G1").CloseWindow()
            Tables("_查询").Cols.Item("G2").CloseWindow()
            For i As Integer = 1 To 9
                Tables("_查询").Cols.Item("I" & i).CloseWindow()
            Next
            Tables("_查询").Cols.Item("L").CloseWindow()
            Tables("查询窗口_Table1").Cols.Item("备注").Visible = False
            Tables("查询窗口_Table1").Cols.Item("ID").Visible = False
            Tables("查询窗口_Table4").Cols.Item("备注").Visible = False
            Tables("查询窗口_Table4").Cols.Item("ID").Visible = False

            ' G1 is cleared first, so a missing Httjsz.Ini leaves it empty instead of keeping an
            ' old value.
            Tables("_查询").Item(0, "G1", False) = Nothing
            str1 = ProjectPath & "Net\Httjsz.Ini"
            If FileSys.FileExists(str1) Then
                Tables("_查询").Item(0, "G1", False) = EncryptFunction.DecryptText(FileSys.ReadAllText(str1), "WZJ69", "EMQ2605")
            End If


            ' tjxm is saved on every login as a |-separated list of field names.
            ProjectConfig.SaveConfigValue("tjxm", "区域|媒体名称|日期|星期|版面叠次|叠次名称|报型|版面名称|版面通称|是否地区版|纸质|版别|广告类型|计价版位|计价周期|发布形式|品牌|一级行业|二级行业|三级行业|广告主|商品名称|关联信息|来源地|套色|规格|高|宽|尺寸|面积|刊例费用|扣率|价格系数|广告条数|推算费用|代理机构|一级部门|二级部门|三级部门|人员")


            '=======检测是否有Date字段，没有则添加=========
            Dim dtX As Foxtable.DataTable = Functions.Execute("Data", "select * from ys_客户资料 where 1=2")
            ' The condition 1=2 returns no rows but does return the column set. The Date column is
            ' added only when it is missing, so repeated logins don't alter the table again.
            If Not dtX.DataCols.Contains("Date") Then
                Functions.Execute("Command", "alter table ys_客户资料 add Date smalldatetime")
            End If

            e.Form.Close()
        Else
            ' The form stays open so the user can try again.
            MessageBox.Show("用户名或密码不正确,请重新输入! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
        End If
    End Sub

    Public Sub Click_8bcdd7a7(ByVal e As Foxtable.ControlEventArgs)
        Dim Fb As New FolderBrowserDialog
        If Fb.ShowDialog = DialogResult.OK Then
            ' If the dialog is cancelled, TextBox1 keeps its value.
            e.Form.Controls.Item("TextBox1").Value = Fb.SelectedPath
        End If
    End Sub

    Public Sub Click_8c60cb54(ByVal e As Foxtable.ControlEventArgs)
        ' Only top-level nodes are checked. Child nodes are not visited.
        For Each tnd As Foxtable.WinForm.TreeNode In e.Form.Controls.Item("TreeView1").Nodes
            tnd.Checked = True
        Next
    End Sub

    Public Sub Click_8c8e985e(ByVal e As Foxtable.ControlEventArgs)
        ' Without a current row there is nothing to clone.
        Vars.Var("r") = Tables("选择维护窗口_Table1").Current
        If Vars.Var("r") Is Nothing Then Exit Sub
        Vars.Var("r").Clone()
        ' Current is read again after Clone. The suffix goes to whatever row is current then,
        ' which the code treats as the copy. For example, "A版" becomes "A版(克隆)". The row stays in
        ' Vars("r") for the form named by Vars("ColName").
        Vars.Var("r") = Tables("选择维护窗口_Table1").Current
        Vars.Var("r")(0) = Vars.Var("r")(0) & "(克隆)"
        Forms.Item(Vars.Var("ColName")).Open()

        e.Form.Controls.Item("Table1").Select()
    End Sub

    Public Sub Enter_8cb4dedd(ByVal e As Foxtable.ControlEventArgs)
        ' The table is in list mode only while the control has focus.
        Tables("录入窗口_Table1").ListMode = True
    End Sub

    Public Sub Leave_8cb4dedd(ByVal e As Foxtable.ControlEventArgs)
        Tables("录入窗口_Table1").ListMode = False
    End Sub

    Public Sub Click_8e597332(ByVal e As Foxtable.ControlEventArgs)
        ' Each group box is enabled only while its radio button is selected.
        e.Form.Controls.Item("GroupBox5").Enabled = e.Form.Controls.Item("RadioButton1").Checked
        e.Form.Controls.Item("GroupBox6").Enabled = e.Form.Controls.Item("RadioButton2").Checked
    End Sub

    Public Sub Click_8eb3b61d(ByVal e As Foxtable.ControlEventArgs)
        ' Vars("r") must already hold a row set by another handler. Otherwise these assignments
        ' have no target.
        Vars.Var("r")("版面名称") = e.Form.Controls.Item("TextBox1").Value
        Vars.Var("r")("版面通称") = e.Form.Controls.Item("ComboBox1").Value
        e.Form.Close()
    End Sub

    Public Sub Click_8efb8d70(ByVal e As Foxtable.ControlEventArgs)
        With Tables("价格体系管理_Table1")
            ' Every row is checked, and then focus returns to the table.
            For i As Integer = 0 To .Rows.Count - 1
                .Rows(i).Checked = True
            Next
            .Focus()
        End With
    End Sub

    Public Sub AfterLoad_8f4f6505(ByVal e As Foxtable.FormEventArgs)
        DataTables("日志查询_Table1").SysStyles("EmptyArea").BackColor = Color.White
        ' The administrator sees every user name. Other users get the list without 管理员.
        If Vars.Var("User") = "管理员" Then
            Functions.Execute("Query", "Select distinct 用户名 from User_管理 where 1=1", "用户名")
        Else
            Functions.Execute("Query", "Select distinct 用户名 from User_管理 where 用户名<>'管理员'", "用户名")
        End If
        e.Form.Controls.Item("CheckedComboBox1").ComboList = Vars.Var("List")
        ' The string is a list of name|width pairs, for example 用户名 at 78.
        Tables("日志查询_Table1").SetColVisibleWidth("用户名|78|日期|166|操作内容|286")

    End Sub

    Public Sub Validating_8f887a43(ByVal e As Foxtable.ControlEventArgs)
        ' Values below 10 cancel validation, which keeps the entry pending. A value of 10 or more
        ' becomes the LoadTop of the table.
        If e.Sender.Value < 10 Then
            e.Cancel = True

            MessageBox.Show("为使数据显示更有意义, 请将数据表的每页加载记录设置在10个以上! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Else
            DataTables("编辑审核主窗口_Table1").LoadTop = e.Sender.Value
        End If
    End Sub

    Public Sub ValueChanged_8fe40cbc(ByVal e As Foxtable.ControlEventArgs)
        ' The chart is rebuilt only when the output table has rows.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    Public Sub Click_8fefd6c9(ByVal e As Foxtable.ControlEventArgs)
        Forms.Item("品牌日期").Open()
    End Sub

    Public Sub Click_906e3aac(ByVal e As Foxtable.ControlEventArgs)
        Dim tvMH As Foxtable.WinForm.TreeView = e.Form.Controls.Item("TreeView1")
        Dim ndWZ As Foxtable.WinForm.TreeNode
        For Each ndWZ In tvMH.Nodes
            ndWZ.Checked = True '选中所有父节点
        Next
    End Sub

    Public Sub Click_916a7498(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
End Module
