' Handles the ribbon, context-menu, table and idle events of a Foxtable project. Most handlers
' pass straight to one built-in Syscmd command, open a form after placing a value in Vars, or
' switch MainTable and run a named function through Functions.Execute. A group of checkbox
' handlers rewrites one numbered line of Net\PageSetup.Txt, and three style buttons rewrite the
' second line of Net\Config.Ini. The filter menus are relabelled and shown or hidden from the type
' and value of the current cell whenever they pop up or the pointer enters them.
' AfterSelRangeChange_c38fdfa4, and the change handlers that raise it, set the flag
' Vars.Var("SysUpdateAggregate"); SystemIdle_c38fdfa4 reads and clears that flag to write
' selection statistics to the status bar, and also keeps the sort/filter toggle and the Filter
' menu in step with the current table. Option Compare Text makes the VB string operators such as
' =, <> and > ignore case, but it does not change .NET methods such as String.Contains.
Option Compare Text
Imports Foxtable
Imports Foxtable.RibbonMenu

Public Module UserCode

    ''' <summary>
    ''' Cached Filter menu button of group SortAndFilter on tab Cxtj. It is looked up together with
    ''' ThisToggle on the first idle pass that has a current table, and every later pass reuses it.
    ''' </summary>
    Private ThisFilter As MenuButton
    ''' <summary>
    ''' Cached toggle button of the same group. SystemIdle_c38fdfa4 takes Nothing here as the sign
    ''' that neither field has been looked up yet, so the two fields are always filled together.
    ''' </summary>
    Private ThisToggle As ToggleButton

#Region "命令事件"
    ''' <summary>
    ''' Many handlers below only call one Syscmd command. A ribbon version and a context-menu
    ''' version of the same command differ only in their event argument type, so a change to one
    ''' usually has to be repeated in its twin.
    ''' </summary>
    Public Sub Click_007f62f8(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Copy()
    End Sub

    Public Sub Click_02b44901(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameHour()
    End Sub

    ''' <summary>
    ''' Writes the mode text into column M of the first row of _查询 before App_ToExcel runs, so the
    ''' value is already in place when that function starts. Click_9ed5ded6 does the same with the
    ''' direct-print text. The _查询 table must have at least one row.
    ''' </summary>
    Public Sub Click_036ec451(ByVal e As RibbonSplitButtonEventArgs)
        Tables("_查询")(0, "M") = "打印预览"
        Functions.Execute("App_ToExcel")
    End Sub

    ''' <summary>
    ''' Writes the state of the vertical-centre checkbox into index 40 of PageSetup.Txt as key=True
    ''' or key=False. Splitting on vbCr alone leaves every later line starting with its vbLf, so the
    ''' new text gets a leading vbLf, and joining on vbCr rebuilds CR LF endings: "a CR LF b" splits
    ''' into "a" and "LF b". The file must exist and split into at least 41 pieces, or the index
    ''' throws. The whole file is written back each time, because the append argument is False.
    ''' </summary>
    Public Sub Click_06085c1f(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(40) = vbLf & "页面垂直居中=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    ''' <summary>
    ''' Month and quarter filters take the period number itself: 1 to 12 for months and 1 to 4 for
    ''' quarters.
    ''' </summary>
    Public Sub Click_060f377b(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(12)
    End Sub

    Public Sub Click_089b8f19(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.Locked)
    End Sub

    Public Sub Click_09138cbb(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Advanced()
    End Sub

    Public Sub Click_09fdb637(ByVal e As RibbonButtonEventArgs)
        ' ColName is set before Open, so the value is in Vars by the time the 候选值 form loads. The
        ' other handlers that open 候选值 or 选择维护窗口 follow the same order with a different column
        ' name.
        Vars.Var("ColName") = "区域"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_0a762515(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.LessThan(False)
    End Sub

    ''' <summary>
    ''' Saves the current table to an .xls file the user picks, in a sheet named after the table,
    ''' keeping cell styles, merged ranges and fixed cells. OverwritePrompt is off, so the dialog
    ''' asks for no confirmation when an existing file is chosen.
    ''' </summary>
    Public Sub Click_0b02824f(ByVal e As ContextCommandEventArgs)
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        dlg.OverwritePrompt = False
        If dlg.ShowDialog = DialogResult.OK Then
            Dim Flags As SaveExcelFlags
            Dim Tb As Table = CurrentTable
            Flags = New SaveExcelFlags
            Flags.CellStyle = True
            Flags.MergedRanges = True
            Flags.FixedCells = True
            Tb.SaveExcel(dlg.FileName, Tb.Name, Flags)
        End If
    End Sub

    Public Sub Click_0b3bbc3a(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.SerialFill()
    End Sub

    Public Sub Click_0cce390f(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByQuarter(2)
    End Sub

    Public Sub Click_0cda909e(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.HideSameValues()
    End Sub

    Public Sub Click_0d2c7583(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotStartsWith()
    End Sub

    Public Sub Click_0d7a3dda(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByQuarter(4)
    End Sub

    Public Sub Click_0ff25694(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotLessThan(False)
    End Sub

    ''' <summary>
    ''' Makes _录入 the main table, orders it by _Identify, opens its 录入 view, and then selects the
    ''' first NavBar page of 主窗口. A date picker that is empty is set to today; one that already
    ''' holds a date keeps it. Click_97e05322 does the same with page index 3, but it neither
    ''' re-sorts nor opens the view.
    ''' </summary>
    Public Sub Click_100baad0(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_录入")
        Tables("_录入").Sort = "_Identify"
        Tables("_录入").OpenView("录入")
        Forms("主窗口").Controls("NavBar1").SelectedIndex = 0
        If Forms("主窗口").Controls("DateTimePicker1").Value Is Nothing Then
            Forms("主窗口").Controls("DateTimePicker1").Value = Date.Today
        End If
        If Forms("主窗口").Controls("DateTimePicker2").Value Is Nothing Then
            Forms("主窗口").Controls("DateTimePicker2").Value = Date.Today
        End If
    End Sub

    Public Sub Click_103c3d9b(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(3)
    End Sub

    ''' <summary>
    ''' YN1 is set before the 交流管理窗口 form opens. The sibling handlers open the same form with other
    ''' YN1 texts, so this value is the only thing that tells those calls apart.
    ''' </summary>
    Public Sub Click_11860ec9(ByVal e As RibbonButtonEventArgs)
        Vars.Var("YN1") = "收件人员目录"
        Forms("交流管理窗口").Open()
    End Sub

    Public Sub Click_119d58f8(ByVal e As RibbonButtonEventArgs)
        Forms("交流数据导入").Open()
    End Sub

    Public Sub Click_1601bd05(ByVal e As ContextCommandEventArgs)
        Syscmd.Table.ToggleSortAndFilter()
    End Sub

    Public Sub Click_160cc328(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Delete()
    End Sub

    Public Sub Click_1644eb02(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(2)
    End Sub

    Public Sub Click_16685f57(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameMinute()
    End Sub

    ''' <summary>
    ''' Only a user whose name equals 管理员 (case ignored under Option Compare Text) keeps the User
    ''' item of group Guanli enabled. This handler never enables the item again.
    ''' </summary>
    Public Sub SelectTab_1709d291(ByVal e As RibbonTabEventArgs)
        If Vars.Var("User") <> "管理员" Then
            e.Tab("Guanli")("User").Enabled = False
        End If
    End Sub

    Public Sub Click_17fbfc98(ByVal e As ContextCommandEventArgs)
        Syscmd.Column.Freeze()
    End Sub

    ''' <summary>
    ''' Raises AfterSelRangeChange on the current table, so AfterSelRangeChange_c38fdfa4 re-checks
    ''' the selection. If the selection qualifies, it sets the flag that makes SystemIdle_c38fdfa4
    ''' rebuild the statistics text from the options as they now stand. Every other PressedChanged
    ''' or CheckedChanged handler that only raises this event works the same way.
    ''' </summary>
    Public Sub PressedChanged_17fef5a4(ByVal e As RibbonToggleButtonEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Stores a style code in the second line of Net\Config.Ini and switches the visual style to
    ''' match. This handler writes 2 with Office2007Black, Click_8c75fba1 writes 0 with Blue, and
    ''' Click_ce97b24b writes 1 with Silver. When the file is missing, the two-entry default is
    ''' written, so a new file holds 暂未设置, then CR, then 2. An existing file must split on vbCr into
    ''' at least two pieces, or Lst(1) throws; all its other pieces are written back as read.
    ''' </summary>
    Public Sub Click_18ba3c21(ByVal e As RibbonButtonEventArgs)
        Dim Lst As List(Of String)
        Dim ConfigFile As String = ProjectPath & "Net\Config.Ini"
        Dim Values() As String = {"暂未设置", "0"}
        Lst = New List(Of String)
        If FileSys.FileExists(ConfigFile) Then
            Values = FileSys.ReadAllText(ConfigFile).Split(vbCr)
        End If
        Lst.AddRange(Values)
        Lst(1) = "2"
        Values = Lst.ToArray()
        FileSys.WriteAllText(ConfigFile, String.Join(vbCr, Values), False)
        VisualStyle = VisualStyleEnum.Office2007Black
    End Sub

    ''' <summary>
    ''' Relabels the four comparison items of a ribbon menu to suit the selected column. Date
    ''' columns get earlier/later wording and numeric columns get less/greater wording; any other
    ''' type keeps whatever text the items already had. Tb.ColSel is used as a column index, so a
    ''' current table with a selected column is required.
    ''' </summary>
    Public Sub MouseEnter_18ebe738(ByVal e As RibbonMenuButtonEventArgs)
        Dim Tb As Table = CurrentTable
        Dim Mnu As MenuButton = e.MenuButton
        Dim Cl As Col = Tb.Cols(Tb.ColSel)
        Dim mLess As RibbonMenu.Button = Mnu.Items("Less")
        Dim mLessOrEqual As RibbonMenu.Button = Mnu.Items("LessOrEqual")
        Dim mMore As RibbonMenu.Button = Mnu.Items("More")
        Dim mMoreOrEqual As RibbonMenu.Button = Mnu.Items("MoreOrEqual")
        If Cl.IsDate Then
            mLess.Text = "早于..."
            mMore.Text = "晚于..."
            mLessOrEqual.Text = "不晚于..."
            mMoreOrEqual.Text = "不早于..."
        ElseIf Cl.IsNumeric Then
            mLess.Text = "小于..."
            mMore.Text = "大于..."
            mLessOrEqual.Text = "不大于..."
            mMoreOrEqual.Text = "不小于..."
        End If
    End Sub

    Public Sub Click_1962eb5b(ByVal e As RibbonSplitButtonEventArgs)
        Vars.Var("ColName") = "价格体系"
        Forms("选择维护窗口").Open()
    End Sub

    Public Sub Click_1a78cb61(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Cut()
    End Sub

    Public Sub Click_1a870a18(ByVal e As RibbonButtonEventArgs)
        Syscmd.Sort.Ascending()
    End Sub

    Public Sub Click_1ae40807(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.NewSubtotalMode()
    End Sub

    Public Sub Click_1af88962(ByVal e As RibbonButtonEventArgs)
        Forms("交流数据导出").Open()
    End Sub

    Public Sub Click_1c0f18be(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Between()
    End Sub

    Public Sub Click_1d416219(ByVal e As ContextCommandEventArgs)
        Syscmd.Sort.Descending()
    End Sub

    Public Sub Click_1d60d521(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "代理"
        Forms("候选值").Open()
    End Sub

    ''' <summary>
    ''' Compacts the project first and saves it afterwards, then shows the completion message.
    ''' </summary>
    Public Sub Click_1db0c6fe(ByVal e As RibbonButtonEventArgs)
        Syscmd.Project.Compact(False)
        Syscmd.Project.Save()
        MessageBox.Show("系统清理完成! 建议定期执行此命令! ", "系统提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    ''' <summary>
    ''' Print_Table runs first, and the table is printed only afterwards. Nothing happens when there
    ''' is no current table; Click_661545db follows the same order with the other pair of Print
    ''' arguments.
    ''' </summary>
    Public Sub Click_1e92f323(ByVal e As RibbonButtonEventArgs)
        If CurrentTable IsNot Nothing Then
            Functions.Execute("Print_Table")
            CurrentTable.Print(False, True)
        End If
    End Sub

    Public Sub Click_1eecec45(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterBoolean(False)
    End Sub

    Public Sub Click_1fd88627(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameWeek()
    End Sub

    Public Sub Click_20235568(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.ReSubtotal()
    End Sub

    ''' <summary>
    ''' Selecting this tab runs Menu_PT. SelectTab_5869114d and SelectTab_ad7776e0 run Menu_SH and
    ''' Menu_CX in the same way, so those functions run again on every tab selection.
    ''' </summary>
    Public Sub SelectTab_20c52114(ByVal e As RibbonTabEventArgs)
        Functions.Execute("Menu_PT")
    End Sub

    Public Sub Click_21008e5c(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Unequal(True)
    End Sub

    Public Sub Click_21e9e0ac(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameDay()
    End Sub

    Public Sub Click_25d0903d(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.Modified)
    End Sub

    Public Sub Click_262d1cf0(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Equal(True)
    End Sub

    Public Sub Click_26febdb8(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.ShowSameValues()
    End Sub

    Public Sub Click_2723caa9(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterBoolean(True)
    End Sub

    Public Sub Click_27cc8a92(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "版块种类"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_288cd614(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "价格体系"
        Forms("选择维护窗口").Open()
    End Sub

    Public Sub Click_2b0a82a4(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.RepeatFill()
    End Sub

    Public Sub Click_2ca975f1(ByVal e As ContextCommandEventArgs)
        Syscmd.Column.Hide()
    End Sub

    Public Sub Click_2d02d038(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.All)
    End Sub

    ''' <summary>
    ''' Builds the department tree on the 品牌管理 form. BuildTree groups the rows returned by the Data
    ''' function, which are distinct 来源地 values with three department levels, into four levels in
    ''' the order of the |-separated list. Rows with a blank or null 来源地 are excluded, so the top
    ''' level has no empty node. Click_f5c81b25 reuses the same form for a three-level industry
    ''' tree, also rewriting Label1, hiding SplitContainer3 and making _品牌 the main table.
    ''' </summary>
    Public Sub Click_2d1d601d(ByVal e As RibbonButtonEventArgs)
        Dim dt As Foxtable.DataTable = Functions.Execute("Data", "select distinct 来源地,一级部门,二级部门,三级部门 from 采集_部门 where 来源地<>'' and 来源地 is not null")
        With Forms("品牌管理")
            .Controls("TreeView1").BuildTree(dt, "来源地|一级部门|二级部门|三级部门", "", "来源地,一级部门,二级部门,三级部门")
            .Controls("Label1").Text = "按部门管理"
            .Controls("SplitContainer3").Visible = False
        End With
        MainTable = Tables("_品牌")
    End Sub

    ''' <summary>
    ''' Three handlers make _查询 the main table, run Menu_CX, and then pick NavBar page 0, 1 or 2 of
    ''' 查询窗口; this one picks page 2. MainTable is switched before Menu_CX runs.
    ''' </summary>
    Public Sub Click_2d8c4c66(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_查询")
        Functions.Execute("Menu_CX")
        Forms("查询窗口").Controls("NavBar1").SelectedIndex = 2
    End Sub

    Public Sub Click_2d8ead50(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotLessThan(False)
    End Sub

    Public Sub Click_2ecd1129(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(34) = vbLf & "重新编号=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    ''' <summary>
    ''' Sets the enabled state of the Hide, UnHide, Freeze and UnFreeze column items before the menu
    ''' shows. A name containing _Table marks a form grid, and the text before the first underscore
    ''' is taken as the form name: 候选值_Table1 gives 候选值, which is in the list, so all four items are
    ''' disabled. For any other table, a non-empty Yjqx hands the decision to Menu_Yj; otherwise all
    ''' four items are enabled.
    ''' </summary>
    Public Sub Popup_2ee227f6(ByVal e As ContextMenuEventArgs)
        Dim Nm As String
        If CurrentTable.Name.Contains("_Table") Then
            Nm = CurrentTable.Name.Substring(0, CurrentTable.Name.IndexOf("_"))
            ' The check searches for a substring in the comma-joined list, so any prefix that
            ' occurs inside that text matches, not only whole entries. A name that starts with an
            ' underscore gives an empty prefix, which Contains always finds.
            If "录入窗口,候选值,候选值2,部门关联,选择维护窗口,价格体系管理".Contains(Nm) Then
                ContextMenus.Items("Column").Items("Hide").Enabled = False
                ContextMenus.Items("Column").Items("UnHide").Enabled = False
                ContextMenus.Items("Column").Items("Freeze").Enabled = False
                ContextMenus.Items("Column").Items("UnFreeze").Enabled = False
            ElseIf Vars.Var("Yjqx") <> "" Then
                Functions.Execute("Menu_Yj")
            Else
                ContextMenus.Items("Column").Items("Hide").Enabled = True
                ContextMenus.Items("Column").Items("UnHide").Enabled = True
                ContextMenus.Items("Column").Items("Freeze").Enabled = True
                ContextMenus.Items("Column").Items("UnFreeze").Enabled = True
            End If
        ElseIf Vars.Var("Yjqx") <> "" Then
            Functions.Execute("Menu_Yj")
        Else
            ContextMenus.Items("Column").Items("Hide").Enabled = True
            ContextMenus.Items("Column").Items("UnHide").Enabled = True
            ContextMenus.Items("Column").Items("Freeze").Enabled = True
            ContextMenus.Items("Column").Items("UnFreeze").Enabled = True
        End If
    End Sub

    Public Sub Click_2fec9e70(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.StartsWith()
    End Sub

    Public Sub Click_30c49b88(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(2)
    End Sub

    Public Sub Click_3184f18a(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.StartsWith()
    End Sub

    Public Sub Click_3294e17a(ByVal e As ContextCommandEventArgs)
        Syscmd.Row.Delete()
    End Sub

    Public Sub Click_34c5a741(ByVal e As RibbonButtonEventArgs)
        Syscmd.Sort.Descending()
    End Sub

    Public Sub Click_367b55ba(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.MoreThan(True)
    End Sub

    Public Sub Click_37e4a7fb(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Contains()
    End Sub

    Public Sub Click_38043c8f(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.[Like]()
    End Sub

    Public Sub Click_398cc8c0(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Cut()
    End Sub

    ''' <summary>
    ''' Same line-replacement scheme as Click_06085c1f, here for the auto-extend setting at index
    ''' 37. Indices 33 to 41 of PageSetup.Txt each hold one checkbox setting, written by its own
    ''' handler.
    ''' </summary>
    Public Sub Click_39c22487(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(37) = vbLf & "自动扩展=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_3b29c574(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "叠次种类"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_3b4c2a05(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Paste()
    End Sub

    ''' <summary>
    ''' MarkModifedCell takes the toggle's new state, and every table is then refreshed so that each
    ''' grid redraws under the new setting.
    ''' </summary>
    Public Sub PressedChanged_3cc919db(ByVal e As RibbonToggleButtonEventArgs)
        MarkModifedCell = e.ToggleButton.Pressed
        For Each t As Table In Tables
            t.Refresh()
        Next
    End Sub

    Public Sub Click_3e253b9e(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Unequal(True)
    End Sub

    Public Sub Click_3f44a499(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_查询")
        Functions.Execute("Menu_CX")
        Forms("查询窗口").Controls("NavBar1").SelectedIndex = 1
    End Sub

    Public Sub Click_3fe7b1f5(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub

    Public Sub Click_4041d594(ByVal e As ContextCommandEventArgs)
        Syscmd.Table.ToggleSortAndFilter()
    End Sub

    ''' <summary>
    ''' Closing first means an already open instance of the chart settings form is closed and opened
    ''' again, not simply brought forward.
    ''' </summary>
    Public Sub Click_428130ac(ByVal e As RibbonButtonEventArgs)
        Forms("图表设置").Close()
        Forms("图表设置").Open()
    End Sub

    Public Sub Click_4499943b(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.EndsWith()
    End Sub

    Public Sub Click_4550b404(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotBetween()
    End Sub

    Public Sub Click_466ddec8(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "版面名称"
        Forms("选择维护窗口").Open()
    End Sub

    Public Sub Click_489e90bc(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(12)
    End Sub

    Public Sub Click_48c2e966(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Replace()
    End Sub

    Public Sub Click_4a01e559(ByVal e As RibbonSplitButtonEventArgs)
        Vars.Var("ColName") = "版块种类"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_4ad2bae9(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Table.ToggleSortAndFilter()
    End Sub

    Public Sub Click_4c4a9a54(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_权限")
        Functions.Execute("Menu_SH")
    End Sub

    Public Sub Click_4ec8fcd3(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.HideSameValues()
    End Sub

    Public Sub Click_4ed28776(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotLike()
    End Sub

    Public Sub Click_5061f6b9(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotLessThan(True)
    End Sub

    Public Sub Click_54838562(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "媒体名称"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_54abf767(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Copy()
    End Sub

    Public Sub SelectTab_5869114d(ByVal e As RibbonTabEventArgs)
        Functions.Execute("Menu_SH")
    End Sub

    Public Sub Click_5c338ac1(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(11)
    End Sub

    Public Sub Click_5c3e5037(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Contains()
    End Sub

    Public Sub Click_5c6bbaf3(ByVal e As RibbonButtonEventArgs)
        Syscmd.Row.HideSelectedRows()
    End Sub

    Public Sub Click_5c849093(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.LessThan(True)
    End Sub

    Public Sub Click_5cddffce(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(3)
    End Sub

    Public Sub Click_5f05bc5f(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(1)
    End Sub

    ''' <summary>
    ''' Shapes the cell filter context menu each time it pops up, from the selected column's type
    ''' and the current cell. Value items appear only for types they fit, and their captions quote
    ''' the current value. Nothing is done when no column is selected. MouseEnter_b57b73b7 applies
    ''' nearly the same rules to the ribbon Filter menu.
    ''' </summary>
    Public Sub Popup_61205057(ByVal e As ContextCommandMenuEventArgs)
        Dim Tb As Table = CurrentTable
        If Tb.ColSel < 0 Then Exit Sub
        Dim Mnu As ContextCommandMenu = e.CommandMenu
        Dim Cl As Col = Tb.Cols(Tb.ColSel)
        Dim mLess As ContextCommand = Mnu.Items("Less")
        Dim mLessOrEqual As ContextCommand = Mnu.Items("LessOrEqual")
        Dim mMore As ContextCommand = Mnu.Items("More")
        Dim mMoreOrEqual As ContextCommand = Mnu.Items("MoreOrEqual")
        Dim mEqual As ContextCommand = Mnu.Items("Equal")
        Dim mNotEqual As ContextCommand = Mnu.Items("NotEqual")
        Dim mTrue As ContextCommand = Mnu.Items("FilterTrue")
        Dim mFalse As ContextCommand = Mnu.Items("FilterFalse")
        Dim mSamePeriod As ContextCommandMenu = Mnu.Items("SamePeriod")
        Dim mPeriod As ContextCommandMenu = Mnu.Items("Period")
        Dim mString As ContextCommandMenu = Mnu.Items("StringFilter")
        Dim mValue As ContextCommandMenu = Mnu.Items("ValueFilter")
        ' The value submenu is titled for dates or for numbers. Other types keep their earlier
        ' title, and the submenu is hidden for them further down whenever a row is current.
        If Cl.IsDate Then
            mValue.Text = "日期筛选"
        ElseIf Cl.IsNumeric Then
            mValue.Text = "数值筛选"
        End If
        ' A Position below zero means there is no current row, so no cell value exists to compare
        ' against. In this branch StringFilter, ValueFilter and the true/false items keep whatever
        ' visibility they had before.
        If Tb.Position < 0 Then
            mLess.Visible = False
            mLessOrEqual.Visible = False
            mMore.Visible = False
            mMoreOrEqual.Visible = False
            mEqual.Visible = False
            mNotEqual.Visible = False
            mSamePeriod.Visible = False
            mPeriod.Visible = Cl.IsDate
        Else
            ' The period submenu needs a date-only column, while the same-period submenu needs any
            ' date column. The same-period Delimiter flag is always the opposite of the period
            ' submenu's visibility.
            mPeriod.Visible = Cl.IsDate AndAlso Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date
            mSamePeriod.Visible = Cl.IsDate
            mSamePeriod.Delimiter = Not mPeriod.Visible
            mString.Visible = Cl.IsString
            mValue.Visible = Cl.IsDate OrElse Cl.IsNumeric
            mValue.Delimiter = Cl.IsNumeric
            ' A date-only column shows the Year, Quarter, Month, Week and Day groupings and hides
            ' Hour and Minute; a date-time column shows only Hour and Minute.
            If Cl.IsDate Then
                mSamePeriod.Items("Year").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Quarter").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Month").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Week").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Day").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Hour").Visible = Not (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Minute").Visible = Not (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
            End If
            ' Boolean columns replace the equal and ordering items with the true/false filters.
            If Cl.IsBoolean Then
                mTrue.Visible = True
                mFalse.Visible = True
                mEqual.Visible = False
                mNotEqual.Visible = False
                mLess.Visible = False
                mMore.Visible = False
                mLessOrEqual.Visible = False
                mMoreOrEqual.Visible = False
            Else
                mTrue.Visible = False
                mFalse.Visible = False
                mEqual.Visible = True
                mNotEqual.Visible = True
                ' Ordering comparisons are offered only for a non-empty cell that is not a string.
                ' A numeric 5 shows all four items, while text or an empty cell shows none.
                If Tb.Current.IsNull(Tb.ColSel) OrElse Cl.IsString Then
                    mLess.Visible = False
                    mMore.Visible = False
                    mLessOrEqual.Visible = False
                    mMoreOrEqual.Visible = False
                Else
                    mLess.Visible = True
                    mMore.Visible = True
                    mLessOrEqual.Visible = True
                    mMoreOrEqual.Visible = True
                End If
            End If
            ' Captions quote the cell's displayed text, Tb.Text: a string abc reads 等于 "abc", and
            ' a numeric 5 reads 等于 5 and 小于 5. An empty cell gets blank wording instead, hides the
            ' same-period submenu and forces the value submenu's Delimiter on. A non-empty cell of
            ' any other type, such as Boolean, keeps its earlier captions.
            If Tb.Current.IsNull(Tb.ColSel) Then
                mEqual.Text = "等于空白"
                mNotEqual.Text = "不等于空白"
                mSamePeriod.Visible = False
                mValue.Delimiter = True
            ElseIf Cl.IsString Then
                mEqual.Text = "等于 """ & Tb.Text & """"
                mNotEqual.Text = "不等于 """ & Tb.Text & """"
            ElseIf Cl.IsNumeric Then
                mEqual.Text = "等于 " & Tb.Text
                mNotEqual.Text = "不等于 " & Tb.Text
                mLess.Text = "小于 " & Tb.Text
                mLessOrEqual.Text = "不大于 " & Tb.Text
                mMore.Text = "大于 " & Tb.Text
                mMoreOrEqual.Text = "不小于 " & Tb.Text
            ElseIf Cl.IsDate Then
                mEqual.Text = "等于 " & Tb.Text
                mNotEqual.Text = "不等于 " & Tb.Text
                mLess.Text = "早于 " & Tb.Text
                mMore.Text = "晚于 " & Tb.Text
                mLessOrEqual.Text = "不晚于 " & Tb.Text
                mMoreOrEqual.Text = "不早于 " & Tb.Text
            End If
        End If
    End Sub

    Public Sub Click_635649b5(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Cut()
    End Sub

    ''' <summary>
    ''' Raises the same event as PressedChanged_17fef5a4, so a ticked or cleared statistics checkbox
    ''' takes effect on the current selection without the selection having to change.
    ''' </summary>
    Public Sub CheckedChanged_656c8a51(ByVal e As RibbonCheckBoxEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Imports an .xls file into the current table through FromExcel, passing the captions of the
    ''' visible columns, in the order Cols returns them, as one comma list. Captions starts as
    ''' Nothing, which concatenates as an empty string, so visible captions A and B build ",A,B" and
    ''' the trim leaves "A,B". When no column is visible the list is empty.
    ''' </summary>
    Public Sub Click_659ba1ea(ByVal e As ContextCommandEventArgs)
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Excel文件|*.xls"
        Dim Captions As String
        Dim dt As Foxtable.DataTable
        If dlg.ShowDialog = DialogResult.OK Then
            dt = CurrentTable.DataTable
            For Each c As Col In CurrentTable.Cols
                If c.Visible Then
                    Captions = Captions & "," & c.Caption
                End If
            Next
            Captions = Captions.Trim(","c)
            Functions.Execute("FromExcel", dlg.FileName, "", dt, Captions)
        End If
    End Sub

    Public Sub Click_661545db(ByVal e As RibbonSplitButtonEventArgs)
        If CurrentTable IsNot Nothing Then
            Functions.Execute("Print_Table")
            CurrentTable.Print(True, False)
        End If
    End Sub

    ''' <summary>
    ''' The Filter submenu is enabled only while the current table has a current row. ExcelDr in the
    ''' Cell menu is disabled for _录入 and for tables that do not allow editing. Otherwise a
    ''' non-empty Yjqx hands the decision to Menu_Yj, and only when Yjqx is empty is ExcelDr enabled
    ''' here.
    ''' </summary>
    Public Sub Popup_673204ad(ByVal e As ContextMenuEventArgs)
        e.ContextMenu.Items("Filter").Enabled = CurrentTable.Current IsNot Nothing
        If CurrentTable.Name = "_录入" Or Not CurrentTable.AllowEdit Then
            ContextMenus.Items("Cell")("ExcelDr").Enabled = False
        ElseIf Vars.Var("Yjqx") <> "" Then
            Functions.Execute("Menu_Yj")
        Else
            ContextMenus.Items("Cell")("ExcelDr").Enabled = True
        End If
    End Sub

    Public Sub Click_67cee004(ByVal e As RibbonButtonEventArgs)
        Vars.Var("YN1") = "网址目录"
        Forms("交流管理窗口").Open()
    End Sub

    Public Sub Click_6905d3b8(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Copy()
    End Sub

    Public Sub Click_698f3b5d(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "部门人员"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_69eac732(ByVal e As RibbonButtonEventArgs)
        Forms("图片设置").Open()
    End Sub

    Public Sub CheckedChanged_6aa1acbb(ByVal e As RibbonCheckBoxEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Fit-to-page-width setting at index 36, using the same split, replace and join steps as
    ''' Click_06085c1f, so the file must reach that index.
    ''' </summary>
    Public Sub Click_6b0b40c5(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(36) = vbLf & "适应页宽=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_6c35db4a(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub

    Public Sub CheckedChanged_6e2eb7d3(ByVal e As RibbonCheckBoxEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    Public Sub Click_72d15b90(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(9)
    End Sub

    Public Sub Click_73ebe9e6(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameMonth()
    End Sub

    Public Sub Click_742343e1(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.RepeatFill()
    End Sub

    Public Sub Click_755fec77(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameYear()
    End Sub

    Public Sub Click_776e1451(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Advanced()
    End Sub

    Public Sub Click_7806de05(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub

    Public Sub Click_7a944156(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Values()
    End Sub

    Public Sub Click_7c6190d2(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "来源地"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_7d4538a5(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(6)
    End Sub

    Public Sub Click_7dabadc4(ByVal e As ContextCommandEventArgs)
        Syscmd.Column.UnHide()
    End Sub

    Public Sub Click_7e0056da(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Between()
    End Sub

    Public Sub Click_81a67f8f(ByVal e As ContextCommandEventArgs)
        CurrentTable.ListMode = Not CurrentTable.ListMode
    End Sub

    Public Sub Click_83dd90ff(ByVal e As RibbonSplitButtonEventArgs)
        MessageBox.Show("本项为扩展功能, 仅向特定用户提供, 谢谢关注! ", "系统说明", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    Public Sub Click_86a34d80(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Paste()
    End Sub

    ''' <summary>
    ''' Closes the working data and returns to the start screen by emptying each grid in turn. _录入
    ''' is reloaded under a filter that is never true. The audit grid is saved before it is
    ''' refilled, so its pending edits are stored first. The five query grids and the output grid
    ''' are refilled from the [_Identify] is null query, and the brand grid is filled from a query
    ''' whose condition is False. Afterwards, rows of ys_广告数据 with an empty 品牌 or 广告主 or a zero or
    ''' null 刊例费用 are deleted, the menus are recomputed, and Start opens.
    ''' </summary>
    Public Sub Click_86d00bf7(ByVal e As RibbonButtonEventArgs)
        ' The padded message is set and DoEvents lets the status bar repaint before the steps
        ' below run on the same thread.
        RibbonMenu.StatusBar.Message2 = "正在关闭数据表, 请稍候...".PadLeft(30)
        Application.DoEvents()
        Dim Frm As WinForm.Form
        Dim Sql As String = "select * from ys_广告数据 where [_Identify] is null"
        Frm = Forms("主窗口")
        ' LoadFilter 1=2 is never true, so Load(True) brings back no rows for _录入.
        DataTables("_录入").LoadFilter = "1=2"
        DataTables("_录入").Load(True)
        Frm.Controls("SplitContainer2").Visible = False
        Frm.Controls("NavBar1").NavPages(0).Enabled = True
        ' Button1 of 主窗口 and Panel2 of 编辑审核主窗口 take the enabled state of the ribbon buttons Gglr
        ' and Bjsh, so they follow those buttons rather than a fixed value.
        Frm.Controls("Button1").Enabled = RibbonTabs("Sjlr")("Sjlr")("Gglr").Enabled
        Frm = Forms("编辑审核主窗口")
        ' Saving comes before Fill because Fill replaces the grid's rows, and unsaved changes in
        ' them would otherwise not be written first.
        DataTables(Frm.Name & "_Table1").Save()
        Tables(Frm.Name & "_Table1").Fill(Sql, "监测数据库", False)
        Frm.Controls("SplitContainer2").Visible = False
        Frm.Controls("Panel2").Enabled = RibbonTabs("Edit")("Bjsh")("Bjsh").Enabled
        Frm.Controls("Panel2").Visible = True
        Frm.Controls("Panel3").Visible = False
        Functions.Execute("Menu_SH")
        Frm = Forms("查询窗口")
        ' Tables 查询窗口_Table1 to 查询窗口_Table5 must all exist, because each name is built from the
        ' form name and the loop index.
        For i As Integer = 1 To 5
            Tables(Frm.Name & "_Table" & i).Fill(Sql, "监测数据库", False)
        Next
        Frm.Controls("TabControl1").Visible = False
        Frm.Controls("TabControl1").TabPages(0).Enabled = False
        Frm.Controls("TabControl1").TabPages(1).Enabled = False
        Frm.Controls("TabControl1").TabPages(2).Enabled = False
        Frm.Controls("TabControl1").TabPages(3).Enabled = False
        Frm = Forms("品牌管理")
        Tables(Frm.Name & "_Table1").Fill("select * from {_品牌} where False", "", True)
        Frm.Controls("SplitContainer3").Visible = False
        Tables("输出_Table1").Fill(Sql, "监测数据库", True)
        Forms("输出").Controls("TabControl1").Visible = False
        ' Sql is reused for the delete statement only after the last fill that needs the select
        ' text.
        Sql = "delete from ys_广告数据 where 品牌='' or 品牌 is null or 广告主='' or 广告主 is null or 刊例费用 = 0 or 刊例费用 is null"
        Functions.Execute("Command", Sql)
        Functions.Execute("Menu_CX")
        MainTable = Tables("_Start")
        Forms("Start").Open()
        RibbonTabs("Sjlr").Selected = True
        RibbonMenu.StatusBar.Reset()
    End Sub

    Public Sub Click_8a758c32(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.ToggleMergeMode()
    End Sub

    Public Sub Click_8bdcd945(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotMoreThan(False)
    End Sub

    Public Sub Click_8c4316a4(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "广告类型"
        Forms("选择维护窗口").Open()
    End Sub

    ''' <summary>
    ''' Same scheme as Click_18ba3c21, but it writes style code 0 and selects Office2007Blue.
    ''' </summary>
    Public Sub Click_8c75fba1(ByVal e As RibbonButtonEventArgs)
        Dim Lst As List(Of String)
        Dim ConfigFile As String = ProjectPath & "Net\Config.Ini"
        Dim Values() As String = {"暂未设置", "0"}
        Lst = New List(Of String)
        If FileSys.FileExists(ConfigFile) Then
            Values = FileSys.ReadAllText(ConfigFile).Split(vbCr)
        End If
        Lst.AddRange(Values)
        Lst(1) = "0"
        Values = Lst.ToArray()
        FileSys.WriteAllText(ConfigFile, String.Join(vbCr, Values), False)
        VisualStyle = VisualStyleEnum.Office2007Blue
    End Sub

    Public Sub CheckedChanged_8e6fb76b(ByVal e As RibbonCheckBoxEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    Public Sub Click_8ebbcfe8(ByVal e As RibbonButtonEventArgs)
        Vars.Var("YN1") = "邮箱帐户管理"
        Forms("交流管理窗口").Open()
    End Sub

    ''' <summary>
    ''' Row-number-column setting at index 35, written in the same way as Click_06085c1f.
    ''' </summary>
    Public Sub Click_8fc821ac(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(35) = vbLf & "含行号列=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_91c95ede(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Paste()
    End Sub

    Public Sub Click_923aab19(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotEndsWith()
    End Sub

    Public Sub Click_93439319(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "版面叠次"
        Forms("选择维护窗口").Open()
    End Sub

    Public Sub Click_935e48a6(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "报型"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_938e7525(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "行业类别"
        Forms("候选值").Open()
    End Sub

    ''' <summary>
    ''' Runs Menu_CX with _统计 already the main table, and then triggers Button4 of the 输出 form as if
    ''' it were clicked, which runs that button's own handler.
    ''' </summary>
    Public Sub Click_939e7520(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_统计")
        Functions.Execute("Menu_CX")
        Forms("输出").Controls("Button4").PerformClick()
    End Sub

    Public Sub Click_96878e66(ByVal e As ContextCommandEventArgs)
        Syscmd.Sort.Ascending()
    End Sub

    Public Sub Click_96f1bd6c(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByQuarter(1)
    End Sub

    Public Sub Click_96f9a0a0(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.EndsWith()
    End Sub

    Public Sub Click_97e05322(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_录入")
        Forms("主窗口").Controls("NavBar1").SelectedIndex = 3
        If Forms("主窗口").Controls("DateTimePicker1").Value Is Nothing Then
            Forms("主窗口").Controls("DateTimePicker1").Value = Date.Today
        End If
        If Forms("主窗口").Controls("DateTimePicker2").Value Is Nothing Then
            Forms("主窗口").Controls("DateTimePicker2").Value = Date.Today
        End If
    End Sub

    Public Sub Click_991c8ecd(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.ShowSameValues()
    End Sub

    Public Sub Click_9a56b600(ByVal e As RibbonButtonEventArgs)
        Forms("打印设置_页眉页脚").Open()
    End Sub

    Public Sub Click_9a7647bd(ByVal e As ContextCommandEventArgs)
        CurrentTable.AddNew()
    End Sub

    ''' <summary>
    ''' Shrink-to-one-page setting at index 39, using the same scheme as Click_06085c1f.
    ''' </summary>
    Public Sub Click_9ae7e983(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(39) = vbLf & "缩印为单页面=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_9c22be78(ByVal e As RibbonButtonEventArgs)
        Forms("运行环境").Open()
    End Sub

    Public Sub Click_9ed5ded6(ByVal e As RibbonButtonEventArgs)
        Tables("_查询")(0, "M") = "直接打印"
        Functions.Execute("App_ToExcel")
    End Sub

    Public Sub Click_9f0b9861(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(5)
    End Sub

    Public Sub Click_a0198a08(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(8)
    End Sub

    Public Sub Click_a0c38c5f(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Reject()
    End Sub

    ''' <summary>
    ''' Refreshes the three checked-combo lists of 查询窗口 each time the pointer enters this ribbon
    ''' group. After each Query call the list is read from Vars.Var("List"), so every call must stay
    ''' directly before its own assignment, or one combo would receive another's values. Hyqx, Bmqx
    ''' and Mtqx are placed right after the word where, so each must hold a complete SQL condition.
    ''' </summary>
    Public Sub MouseEnter_a1221972(ByVal e As RibbonGroupEventArgs)
        Dim Frm As WinForm.Form = Forms("查询窗口")
        Functions.Execute("Query", "Select Distinct 一级行业 from 采集_行业列表 where " & Vars.Var("Hyqx"), "一级行业")
        Frm.Controls("CheckedComboBox1").ComboList = Vars.Var("List")
        Functions.Execute("Query", "Select Distinct 来源地 from 采集_部门 where " & Vars.Var("Bmqx"), "来源地")
        Frm.Controls("CheckedComboBox3").ComboList = Vars.Var("List")
        Functions.Execute("Query", "Select distinct 区域 from 采集_媒体列表 where " & Vars.Var("Mtqx"), "区域")
        Frm.Controls("CheckedComboBox5").ComboList = Vars.Var("List")
    End Sub

    Public Sub Click_a209d451(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(4)
    End Sub

    Public Sub Click_a2270303(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(11)
    End Sub

    Public Sub Click_a3f8f39a(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(8)
    End Sub

    Public Sub Click_a488c376(ByVal e As RibbonButtonEventArgs)
        Syscmd.Row.HideSelectedRows()
    End Sub

    Public Sub Click_a50e843b(ByVal e As RibbonButtonEventArgs)
        Forms("Web用户管理").Open()
    End Sub

    Public Sub Click_a71fe070(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(9)
    End Sub

    Public Sub Click_a78cad2c(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub

    Public Sub Click_a7a20ebc(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(10)
    End Sub

    Public Sub Click_a833fe00(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.MoreThan(False)
    End Sub

    Public Sub Click_a8481d9d(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(10)
    End Sub

    Public Sub Click_a9c0b101(ByVal e As RibbonButtonEventArgs)
        Syscmd.Sort.UnSort()
    End Sub

    Public Sub Click_aa6750b3(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.MoreThan(True)
    End Sub

    Public Sub Click_aaf87e31(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotMoreThan(True)
    End Sub

    ''' <summary>
    ''' Context-menu counterpart of MouseEnter_18ebe738, with the same date and numeric wording.
    ''' Other types keep their current captions, and a selected column is required because ColSel is
    ''' used as an index.
    ''' </summary>
    Public Sub Popup_ab65ec65(ByVal e As ContextCommandMenuEventArgs)
        Dim Tb As Table = CurrentTable
        Dim Mnu As ContextCommandMenu = e.CommandMenu
        Dim Cl As Col = Tb.Cols(Tb.ColSel)
        Dim mLess As ContextCommand = Mnu.Items("Less")
        Dim mLessOrEqual As ContextCommand = Mnu.Items("LessOrEqual")
        Dim mMore As ContextCommand = Mnu.Items("More")
        Dim mMoreOrEqual As ContextCommand = Mnu.Items("MoreOrEqual")
        If Cl.IsDate Then
            mLess.Text = "早于..."
            mMore.Text = "晚于..."
            mLessOrEqual.Text = "不晚于..."
            mMoreOrEqual.Text = "不早于..."
        ElseIf Cl.IsNumeric Then
            mLess.Text = "小于..."
            mMore.Text = "大于..."
            mLessOrEqual.Text = "不大于..."
            mMoreOrEqual.Text = "不小于..."
        End If
    End Sub

    Public Sub SelectTab_ad7776e0(ByVal e As RibbonTabEventArgs)
        Functions.Execute("Menu_CX")
    End Sub

    Public Sub Click_ae552791(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotContains()
    End Sub

    ''' <summary>
    ''' Font-adjust setting at index 38, written with the same vbLf-prefixed replacement as
    ''' Click_06085c1f.
    ''' </summary>
    Public Sub Click_af4338d5(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(38) = vbLf & "调整字体=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_afd69a8e(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.MoreThan(False)
    End Sub

    Public Sub Click_afdd859d(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.ShowRedundantValues()
    End Sub

    Public Sub Click_b061738f(ByVal e As RibbonButtonEventArgs)
        Forms("打印设置_页面").Open()
    End Sub

    Public Sub Click_b2980f57(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(7)
    End Sub

    Public Sub Click_b3739cdd(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.Added)
    End Sub

    Public Sub CheckedChanged_b404e749(ByVal e As RibbonCheckBoxEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Moves the current row up one place in 序号 order: it lowers its own 序号, steps to the row
    ''' above, raises that row's 序号, and then re-sorts. With rows numbered 3 and 4 and row 4
    ''' current, the current row becomes 3, the one above becomes 4, and sorting by 序号 swaps them on
    ''' screen. This relies on the rows being shown in 序号 order with consecutive numbers.
    ''' </summary>
    Public Sub Click_b47c0790(ByVal e As ContextCommandEventArgs)
        Dim r As Row = CurrentTable.Current
        If r IsNot Nothing Then
            r("序号") = r("序号") - 1
            CurrentTable.Position = CurrentTable.Position - 1
            ' Current is read again after the position change, and the second update is skipped
            ' when no row is current any longer.
            r = CurrentTable.Current
            If r IsNot Nothing Then
                r("序号") = r("序号") + 1
            End If
            CurrentTable.Sort = "序号"
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the mail button on the Sys tab by a simulated click, so both buttons run the
    ''' same handler.
    ''' </summary>
    Public Sub Click_b486b4d9(ByVal e As RibbonSplitButtonEventArgs)
        RibbonTabs("Sys")("Tool")("Mail")("mail").PerformClick()
    End Sub

    Public Sub Click_b4a51983(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotContains()
    End Sub

    ''' <summary>
    ''' Ribbon counterpart of Popup_61205057, run when the pointer enters the Filter menu button.
    ''' With no current row it also hides the true/false items and the Separator item. It sets no
    ''' Delimiter flags, and the empty-cell case only hides SamePeriod. ColSel is used here without
    ''' the negative check, so a selected column is required.
    ''' </summary>
    Public Sub MouseEnter_b57b73b7(ByVal e As RibbonMenuButtonEventArgs)
        Dim Tb As Table = CurrentTable
        Dim Mnu As MenuButton = e.MenuButton
        Dim Cl As Col = Tb.Cols(Tb.ColSel)
        Dim mLess As RibbonMenu.Button = Mnu.Items("Less")
        Dim mLessOrEqual As RibbonMenu.Button = Mnu.Items("LessOrEqual")
        Dim mMore As RibbonMenu.Button = Mnu.Items("More")
        Dim mMoreOrEqual As RibbonMenu.Button = Mnu.Items("MoreOrEqual")
        Dim mEqual As RibbonMenu.Button = Mnu.Items("Equal")
        Dim mNotEqual As RibbonMenu.Button = Mnu.Items("NotEqual")
        Dim mSamePeriod As MenuButton = Mnu.Items("SamePeriod")
        Dim mPeriod As MenuButton = Mnu.Items("Period")
        Dim mSeparator As RibbonMenu.Separator = Mnu.Items("Separator")
        Dim mString As MenuButton = Mnu.Items("StringFilter")
        Dim mValue As MenuButton = Mnu.Items("ValueFilter")
        Dim mTrue As RibbonMenu.Button = Mnu.Items("FilterTrue")
        Dim mFalse As RibbonMenu.Button = Mnu.Items("FilterFalse")
        If Cl.IsDate Then
            mValue.Text = "日期筛选"
        ElseIf Cl.IsNumeric Then
            mValue.Text = "数值筛选"
        End If
        ' With no current row, only the date period submenu can stay visible, because every other
        ' value item needs a cell to compare against.
        If Tb.Position < 0 Then
            mTrue.Visible = False
            mFalse.Visible = False
            mLess.Visible = False
            mLessOrEqual.Visible = False
            mMore.Visible = False
            mMoreOrEqual.Visible = False
            mEqual.Visible = False
            mNotEqual.Visible = False
            mSamePeriod.Visible = False
            mSeparator.Visible = False
            mPeriod.Visible = Cl.IsDate
        Else
            mPeriod.Visible = Cl.IsDate AndAlso Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date
            mSamePeriod.Visible = Cl.IsDate
            mString.Visible = Cl.IsString
            mValue.Visible = Cl.IsDate Or Cl.IsNumeric
            If Cl.IsDate Then
                mSamePeriod.Items("Year").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Quarter").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Month").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Week").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Day").Visible = (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Hour").Visible = Not (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
                mSamePeriod.Items("Minute").Visible = Not (Cl.DataCol.DateTimeFormat = DateTimeFormatEnum.Date)
            End If
            If Cl.IsBoolean Then
                mTrue.Visible = True
                mFalse.Visible = True
                mEqual.Visible = False
                mNotEqual.Visible = False
                mLess.Visible = False
                mMore.Visible = False
                mLessOrEqual.Visible = False
                mMoreOrEqual.Visible = False
            Else
                mTrue.Visible = False
                mFalse.Visible = False
                mEqual.Visible = True
                mNotEqual.Visible = True
                ' Same rule as in the context menu: the four ordering items appear only for a
                ' non-empty, non-string, non-Boolean cell.
                If Tb.Current.IsNull(Tb.ColSel) OrElse Cl.IsString Then
                    mLess.Visible = False
                    mMore.Visible = False
                    mLessOrEqual.Visible = False
                    mMoreOrEqual.Visible = False
                Else
                    mLess.Visible = True
                    mMore.Visible = True
                    mLessOrEqual.Visible = True
                    mMoreOrEqual.Visible = True
                End If
            End If
            If Tb.Current.IsNull(Tb.ColSel) Then
                mEqual.Text = "等于空白"
                mNotEqual.Text = "不等于空白"
                Mnu.Items("SamePeriod").Visible = False
            ElseIf Cl.IsString Then
                mEqual.Text = "等于 """ & Tb.Text & """"
                mNotEqual.Text = "不等于 """ & Tb.Text & """"
            ElseIf Cl.IsNumeric Then
                mEqual.Text = "等于 " & Tb.Text
                mNotEqual.Text = "不等于 " & Tb.Text
                mLess.Text = "小于 " & Tb.Text
                mLessOrEqual.Text = "不大于 " & Tb.Text
                mMore.Text = "大于 " & Tb.Text
                mMoreOrEqual.Text = "不小于 " & Tb.Text
            ElseIf Cl.IsDate Then
                mEqual.Text = "等于 " & Tb.Text
                mNotEqual.Text = "不等于 " & Tb.Text
                mLess.Text = "早于 " & Tb.Text
                mMore.Text = "晚于 " & Tb.Text
                mLessOrEqual.Text = "不晚于 " & Tb.Text
                mMoreOrEqual.Text = "不早于 " & Tb.Text
            End If
        End If
    End Sub

    Public Sub Click_b65f9406(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.ShowSameValues()
    End Sub

    Public Sub Click_b73843d2(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.UnFilter()
    End Sub

    Public Sub Click_b783df64(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(1)
    End Sub

    ''' <summary>
    ''' Opens the export form only when the current table has at least one row; an empty table gets
    ''' a message instead.
    ''' </summary>
    Public Sub Click_b7bf6feb(ByVal e As ContextCommandEventArgs)
        If CurrentTable.Rows.Count = 0 Then
            MessageBox.Show("没有需要导出的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            Forms("导出数据").Open()
        End If
    End Sub

    Public Sub Click_b7d96806(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Find()
    End Sub

    Public Sub Click_b8d91813(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(7)
    End Sub

    Public Sub Click_ba122b13(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotMoreThan(True)
    End Sub

    Public Sub Click_ba36ca27(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotBetween()
    End Sub

    Public Sub Click_baa48dbc(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Paste()
    End Sub

    Public Sub Click_bb48b6cf(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotStartsWith()
    End Sub

    Public Sub Click_bcb984c7(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotLessThan(True)
    End Sub

    Public Sub Click_bcd3c984(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameMinute()
    End Sub

    Public Sub Click_befc3e63(ByVal e As RibbonSplitButtonEventArgs)
        Syscmd.Table.SetMergeMode()
    End Sub

    Public Sub Click_bfbb28b5(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub

    Public Sub Click_c15f061c(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotLike()
    End Sub

    Public Sub Click_c2c9073b(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub

    ''' <summary>
    ''' Logs the use of a ribbon item through UserRZ, with the sender's Text inside 【】. A button
    ''' captioned X, for example, logs 使用了【X】功能.
    ''' </summary>
    Public Sub Click_c38fdfa4(ByVal e As RibbonEventArgs)
        Functions.Execute("UserRZ", "使用了【" & e.Sender.Text & "】功能")
    End Sub

    Public Sub Click_c5b6830a(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.SetMergeMode()
    End Sub

    Public Sub Click_c5fa19f9(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.HideSameValues()
    End Sub

    Public Sub PressedChanged_c6bda8e2(ByVal e As RibbonToggleButtonEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Selected-rows-only setting at index 33, the lowest index these handlers write, using the
    ''' same scheme as Click_06085c1f.
    ''' </summary>
    Public Sub Click_ca8a3e31(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(33) = vbLf & "仅选定行=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    ''' <summary>
    ''' Horizontal-centre setting at index 41, the highest index written, so the file must split
    ''' into at least 42 pieces.
    ''' </summary>
    Public Sub Click_caf3f0bc(ByVal e As RibbonCheckBoxEventArgs)
        Dim SetupFile As String = ProjectPath & "Net\PageSetup.Txt"
        Dim Txt As String = FileSys.ReadAllText(SetupFile)
        Dim Lines() As String
        Lines = Txt.Split(vbCr)
        Lines(41) = vbLf & "页面水平居中=" & e.CheckBox.Checked
        FileSys.WriteAllText(SetupFile, String.Join(vbCr, Lines), False)
    End Sub

    Public Sub Click_cb60ec5d(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Copy()
    End Sub

    Public Sub PressedChanged_cb9aad26(ByVal e As RibbonToggleButtonEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    ''' <summary>
    ''' Copies the toggle's pressed state into the current table's tree visibility. With no current
    ''' table the toggle still changes, but nothing else does.
    ''' </summary>
    Public Sub Click_cba8b018(ByVal e As RibbonToggleButtonEventArgs)
        If CurrentTable Is Nothing Then Exit Sub
        If e.ToggleButton.Pressed Then
            CurrentTable.TreeVisible = True
        Else
            CurrentTable.TreeVisible = False
        End If
    End Sub

    Public Sub Click_cd4efd88(ByVal e As RibbonSplitButtonEventArgs)
        Vars.Var("ColName") = "品牌"
        Forms("候选值").Open()
    End Sub

    ''' <summary>
    ''' Same scheme as Click_18ba3c21, but it writes style code 1 and selects Office2007Silver.
    ''' </summary>
    Public Sub Click_ce97b24b(ByVal e As RibbonButtonEventArgs)
        Dim Lst As List(Of String)
        Dim ConfigFile As String = ProjectPath & "Net\Config.Ini"
        Dim Values() As String = {"暂未设置", "0"}
        Lst = New List(Of String)
        If FileSys.FileExists(ConfigFile) Then
            Values = FileSys.ReadAllText(ConfigFile).Split(vbCr)
        End If
        Lst.AddRange(Values)
        Lst(1) = "1"
        Values = Lst.ToArray()
        FileSys.WriteAllText(ConfigFile, String.Join(vbCr, Values), False)
        VisualStyle = VisualStyleEnum.Office2007Silver
    End Sub

    Public Sub PressedChanged_ceadf566(ByVal e As RibbonToggleButtonEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    Public Sub Click_cf9dc9cd(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(4)
    End Sub

    Public Sub Click_cff840ff(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.ToggleSubtotalMode()
    End Sub

    Public Sub Click_d0d877fd(ByVal e As RibbonButtonEventArgs)
        Forms("打印设置_标题").Open()
    End Sub

    Public Sub Click_d23ca3fb(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.LessThan(False)
    End Sub

    Public Sub Click_d2fa9caf(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterBoolean(True)
    End Sub

    Public Sub Click_d319757a(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Values()
    End Sub

    ''' <summary>
    ''' Mirror of Click_b47c0790 that moves the row down: it raises the current 序号, steps to the row
    ''' below and lowers that row's number. Rows 3 and 4 with 3 current become 4 and 3 before the
    ''' re-sort.
    ''' </summary>
    Public Sub Click_d476e255(ByVal e As ContextCommandEventArgs)
        Dim r As Row = CurrentTable.Current
        If r IsNot Nothing Then
            r("序号") = r("序号") + 1
            CurrentTable.Position = CurrentTable.Position + 1
            r = CurrentTable.Current
            If r IsNot Nothing Then
                r("序号") = r("序号") - 1
            End If
            CurrentTable.Sort = "序号"
        End If
    End Sub

    Public Sub Click_d4f273fc(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "发布形式"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_d8e5b317(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub

    Public Sub Click_d9237724(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameWeek()
    End Sub

    Public Sub Click_d9e920e7(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Equal(True)
    End Sub

    Public Sub Click_da2f797d(ByVal e As RibbonSplitButtonEventArgs)
        Forms("用户管理").Open()
    End Sub

    Public Sub Click_daca2173(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameHour()
    End Sub

    ''' <summary>
    ''' All three report files must exist in ProjectPath before the custom report form opens; if any
    ''' one is missing, a message is shown instead.
    ''' </summary>
    Public Sub Click_dad4e4b4(ByVal e As RibbonButtonEventArgs)
        Dim CodeFile As String = ProjectPath & "ReportCode.txt"
        Dim DetailFile As String = ProjectPath & "广告明细.xls"
        Dim StatFile As String = ProjectPath & "广告统计.xls"
        If Not FileSys.FileExists(CodeFile) Or Not FileSys.FileExists(DetailFile) Or Not FileSys.FileExists(StatFile) Then
            MessageBox.Show("当前安装目录中缺少必要的定制报表文件, 无法输出报表! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
        Else
            Forms("定制报表").Open()
        End If
    End Sub

    Public Sub Click_dbc764f3(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Symbol()
    End Sub

    Public Sub Click_dd1b021a(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameDay()
    End Sub

    Public Sub Click_dd417b08(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.ShowRedundantValues()
    End Sub

    Public Sub Click_ddce973e(ByVal e As RibbonSplitButtonEventArgs)
        Syscmd.Table.SetSubtotalMode()
    End Sub

    Public Sub Click_deb3cc2d(ByVal e As ContextCommandEventArgs)
        Syscmd.Column.UnFreeze()
    End Sub

    Public Sub Click_e213e8d9(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.UnLocked)
    End Sub

    Public Sub Click_e28c6372(ByVal e As RibbonButtonEventArgs)
        Vars.Var("ColName") = "规格"
        Forms("选择维护窗口").Open()
    End Sub

    Public Sub Click_e3fb129b(ByVal e As RibbonButtonEventArgs)
        Syscmd.Edit.Replace()
    End Sub

    Public Sub Click_e4ab8b61(ByVal e As RibbonSplitButtonEventArgs)
        Vars.Var("ColName") = "叠次种类"
        Forms("候选值").Open()
    End Sub

    Public Sub Click_e5b6932d(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(5)
    End Sub

    ''' <summary>
    ''' Writes a default Excel report template for the current table. The template holds the grid
    ''' header, then one row of [field] placeholders with number, percent or date formats, plus
    ''' marker texts in column 0 and after the last field. The target can be a new file, an existing
    ''' file that gains a sheet named after the table, or an existing sheet that is emptied after
    ''' confirmation. It stops early if the file is open, the dialog is cancelled, the overwrite is
    ''' refused, or there are more than 256 fields.
    ''' </summary>
    Public Sub Click_e6ebef31(ByVal e As ContextCommandEventArgs)
        Dim SheetNames As String
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        dlg.OverwritePrompt = False
        If dlg.ShowDialog = DialogResult.Cancel Then Exit Sub
        ' The open-file check comes before any loading, so a file held by another program is
        ' neither read nor saved.
        If FileIsOpened(dlg.FileName) Then
            MessageBox.Show("目标文件处于打开状态, 系统无法保存! 请将其关闭后重新导出本表数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim Book As XLS.Book
        Dim Fields() As String
        Dim Styles() As XLS.Style
        Dim Sheet As XLS.Sheet
        Dim Tb As Table = CurrentTable
        ' The field list comes from the Sort function as one comma-separated string, and its order
        ' sets the column order of the placeholders.
        Fields = Functions.Execute("Sort", Tb).Split(",")
        ' The .xls format allows 256 columns, so a longer field list is refused with a message.
        If Fields.Length > 256 Then
            MessageBox.Show("Excel表最多只能有256列! 当前表的数据列已经大于此数目, 系统无法导出! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Book = New XLS.Book
        ' For an existing file the book is loaded from disk, and its sheet names are collected
        ' with a leading comma: sheets A and 订单 give ",A,订单".
        If FileSys.FileExists(dlg.FileName) Then
            Book = New XLS.Book(dlg.FileName)
            For i As Integer = 0 To Book.Sheets.Count - 1
                SheetNames = SheetNames & "," & Book.Sheets(i).Name
            Next
        End If
        If Not FileSys.FileExists(dlg.FileName) Then
            ' A new book's first sheet is renamed after the table instead of a second sheet being
            ' added.
            Sheet = Book.Sheets(0)
            Sheet.Name = Tb.DataTable.Name
        ElseIf Not (SheetNames & ",").Contains("," & Tb.DataTable.Name & ",") Then
            Sheet = Book.Sheets.Add(Tb.DataTable.Name)
        Else
            Sheet = Book.Sheets(Tb.DataTable.Name)
            If MessageBox.Show("目标文件中存在和当前表名完全相同的工作表, 确定覆盖吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                ' Rows are removed from the last index down, so each RemoveAt leaves the lower
                ' indices still to be removed unchanged.
                For i As Integer = Sheet.Rows.Count - 1 To 0 Step -1
                    Sheet.Rows.RemoveAt(i)
                Next
            Else
                Exit Sub
            End If
        End If
        Book.DefaultFont = New Font("宋体", 9)
        Sheet.ShowGridLines = False
        ' Four styles share thin grey borders: style 0 is plain, 1 has two decimals and right
        ' alignment, 2 is a right-aligned percentage, and 3 is a yyyy-MM-dd date.
        Styles = New XLS.Style(3) {}
        For i As Integer = 0 To 3
            Styles(i) = Book.NewStyle()
            Styles(i).BorderTop = XLS.LineStyleEnum.Thin
            Styles(i).BorderBottom = XLS.LineStyleEnum.Thin
            Styles(i).BorderLeft = XLS.LineStyleEnum.Thin
            Styles(i).BorderRight = XLS.LineStyleEnum.Thin
            Styles(i).BorderColorTop = Color.Gray
            Styles(i).BorderColorBottom = Color.Gray
            Styles(i).BorderColorLeft = Color.Gray
            Styles(i).BorderColorRight = Color.Gray
        Next
        Styles(1).Format = Format("0.00")
        Styles(1).AlignHorz = XLS.AlignHorzEnum.Right
        Styles(2).Format = Format("0.00%")
        Styles(2).AlignHorz = XLS.AlignHorzEnum.Right
        Styles(3).Format = Format("yyyy-MM-dd")
        ' CreateSheetHeader gets row and column arguments 1, 1, which leave row 0 and column 0
        ' free for markers. Every header cell then receives the plain bordered style.
        Tb.CreateSheetHeader(Sheet, 1, 1, True)
        For i As Integer = 0 To Fields.Length - 1
            For r As Integer = 1 To Tb.HeaderRows
                Sheet(r, i + 1).Style = Styles(0)
            Next
            Sheet(Tb.HeaderRows + 1, i + 1).Value = "[" & Fields(i) & "]"
            Sheet(Tb.HeaderRows + 1, i + 1).Style = Styles(0)
            ' Date columns get the date style. Numeric columns get the percent style when the
            ' field name contains one of the listed fragments, two decimals otherwise, and keep
            ' the plain style when the type name contains Int. And binds tighter than Or, so 率
            ' with Not 扣率 forms one term: 利率 is percent, while 扣率 is not unless another fragment
            ' matches.
            If Tb.Cols(Fields(i)).DataCol.IsDate Then
                Sheet(Tb.HeaderRows + 1, i + 1).Style = Styles(3)
            ElseIf Tb.Cols(Fields(i)).DataCol.IsNumeric Then
                If Fields(i).Contains("stp") Or Fields(i).Contains("cle") Or Fields(i).Contains("gpr") Or Fields(i).Contains("gdr") Or Fields(i).Contains("hp") Or Fields(i).Contains("vp") Or Fields(i).Contains("率") And Not Fields(i).Contains("扣率") Or Fields(i).Contains("jgbl") Or Fields(i).Contains("febl") Then
                    Sheet(Tb.HeaderRows + 1, i + 1).Style = Styles(2)
                ElseIf Not Tb.Cols(Fields(i)).DataCol.DataType.Name.Contains("Int") Then
                    Sheet(Tb.HeaderRows + 1, i + 1).Style = Styles(1)
                End If
            End If
        Next
        ' Marker layout for HeaderRows = 1 and 3 fields: <End> at (0,4), <HeaderRow> at (1,0),
        ' <table,50> at (2,0) beside the placeholders, <ALL> at (2,4), <FooterRow> at (3,0) and
        ' <End> at (4,0). With two header rows, a second <HeaderRow> goes at (2,0) and everything
        ' below moves down one row.
        Sheet(0, Fields.Length + 1).Value = "<End>"
        Sheet(1, 0).Value = "<HeaderRow>"
        If Tb.HeaderRows > 1 Then
            Sheet(Tb.HeaderRows, 0).Value = "<HeaderRow>"
        End If
        Sheet(Tb.HeaderRows + 1, 0).Value = "<" & Tb.DataTable.Name & ",50>"
        Sheet(Tb.HeaderRows + 1, Fields.Length + 1).Value = "<ALL>"
        Sheet(Tb.HeaderRows + 2, 0).Value = "<FooterRow>"
        Sheet(Tb.HeaderRows + 3, 0).Value = "<End>"
        Sheet.Cols(0).Width = 118
        ' The whole book is saved, so the other sheets of an existing file are written back along
        ' with this one.
        Book.Save(dlg.FileName)
        MessageBox.Show("当前表的默认Excel报表模板已经生成! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>
    ''' Opens an .xls template, runs Book.Build on it, and saves the result under a second chosen
    ''' name, so the template file stays as it was unless the same name is picked.
    ''' </summary>
    Public Sub Click_e70f7555(ByVal e As ContextCommandEventArgs)
        Dim dlgOpen As New OpenFileDialog
        dlgOpen.Filter = "Excel文件|*.xls"
        If dlgOpen.ShowDialog = DialogResult.OK Then
            Dim dlgSave As New SaveFileDialog
            dlgSave.Filter = "Excel文件|*.xls"
            dlgSave.OverwritePrompt = False
            If dlgSave.ShowDialog = DialogResult.OK Then
                Dim Book As New XLS.Book(dlgOpen.FileName)
                Book.Build()
                Book.Save(dlgSave.FileName)
            End If
        End If
    End Sub

    Public Sub PressedChanged_e723bd69(ByVal e As RibbonToggleButtonEventArgs)
        RaiseSystemEvent(CurrentTable, SystemEventTypeEnum.AfterSelRangeChange)
    End Sub

    Public Sub Click_e784a6bc(ByVal e As RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.Unchanged)
    End Sub

    Public Sub Click_e8608bed(ByVal e As RibbonButtonEventArgs)
        Syscmd.Table.Recyle()
    End Sub

    Public Sub Click_e8bf3e5e(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.NotEndsWith()
    End Sub

    Public Sub Click_e93dcf07(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(2)
    End Sub

    ''' <summary>
    ''' Page 0 of the three 查询窗口 entry handlers; MainTable is switched and Menu_CX is run before the
    ''' page is selected.
    ''' </summary>
    Public Sub Click_ea1e5887(ByVal e As RibbonButtonEventArgs)
        MainTable = Tables("_查询")
        Functions.Execute("Menu_CX")
        Forms("查询窗口").Controls("NavBar1").SelectedIndex = 0
    End Sub

    Public Sub Click_eb458678(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameQuarter()
    End Sub

    Public Sub Click_ebf8929b(ByVal e As RibbonButtonEventArgs)
        Forms("价格体系管理").Open()
    End Sub

    Public Sub Click_ec72c440(ByVal e As RibbonButtonEventArgs)
        Vars.Var("YN1") = "远程文件管理"
        Forms("交流管理窗口").Open()
    End Sub

    Public Sub Click_ed083262(ByVal e As RibbonButtonEventArgs)
        Syscmd.Row.HideUnSelectedRows()
    End Sub

    Public Sub Click_eea94408(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Find()
    End Sub

    Public Sub Click_eed156ff(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.ShowRedundantValues()
    End Sub

    Public Sub Click_ef1dcd41(ByVal e As RibbonButtonEventArgs)
        Syscmd.Row.HideUnSelectedRows()
    End Sub

    Public Sub Click_efdabd11(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(4)
    End Sub

    Public Sub Click_f174c5ec(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.NotMoreThan(False)
    End Sub

    Public Sub Click_f22b1ab3(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(6)
    End Sub

    Public Sub Click_f3978d60(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterByQuarter(3)
    End Sub

    Public Sub Click_f48f87b5(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameQuarter()
    End Sub

    Public Sub Click_f5c81b25(ByVal e As RibbonButtonEventArgs)
        Dim dt As Foxtable.DataTable = Functions.Execute("Data", "select distinct 一级行业,二级行业,三级行业 from 采集_行业列表 where 一级行业<>'' and 一级行业 is not null")
        With Forms("品牌管理")
            .Controls("TreeView1").BuildTree(dt, "一级行业|二级行业|三级行业", "", "一级行业,二级行业,三级行业")
            .Controls("Label1").Text = "按行业管理"
            .Controls("SplitContainer3").Visible = False
        End With
        MainTable = Tables("_品牌")
    End Sub

    Public Sub Click_f5ed7ee0(ByVal e As RibbonButtonEventArgs)
        Forms("日志查询").Open()
    End Sub

    ''' <summary>
    ''' Deletes only the current row, and does nothing when there is none.
    ''' </summary>
    Public Sub Click_f6437bf3(ByVal e As ContextCommandEventArgs)
        Dim r As Row = CurrentTable.Current
        If r IsNot Nothing Then
            r.Delete()
        End If
    End Sub

    Public Sub Click_f6fa67eb(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub

    Public Sub Click_f7cda9b9(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(1)
    End Sub

    Public Sub Click_f987d34e(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.[Like]()
    End Sub

    Public Sub Click_fac6df43(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(3)
    End Sub

    Public Sub Click_fbbb4e90(ByVal e As ContextCommandEventArgs)
        Syscmd.Edit.Cut()
    End Sub

    Public Sub Click_fbbc4bf1(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.LessThan(True)
    End Sub

    Public Sub Click_fbfd2d4b(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.SameMonth()
    End Sub

    Public Sub Click_fce69aee(ByVal e As ContextCommandEventArgs)
        Syscmd.Filter.FilterBoolean(False)
    End Sub

    Public Sub Click_fd1f98b5(ByVal e As RibbonButtonEventArgs)
        Syscmd.Filter.SameYear()
    End Sub
#End Region

#Region "表格事件"
    ''' <summary>
    ''' 选定的单元格区域发生改变时发生。
    ''' </summary>
    ''' <param name="e">事件参数,其中e.Table是本事件由哪个表格引发的</param>
    Public Sub AfterSelRangeChange_c38fdfa4(ByVal e As TableEventArgs)
        ' Each selection change first clears the statistics text and the flag, so old figures
        ' disappear even when the new selection does not qualify.
        RibbonMenu.StatusBar.Message3 = ""
        Vars.Var("SysUpdateAggregate") = False

        ' Events raised by tables other than the current one are ignored, and so is the case with
        ' no current table.
        If e.Table IsNot CurrentTable OrElse CurrentTable Is Nothing Then Exit Sub
        With CurrentTable
            ' A single cell never qualifies. The flag is set only for a multi-cell range whose
            ' columns are all numeric, such as rows 2 to 5 of one numeric column; any non-numeric
            ' column in the range leaves it False.
            If .TopRow = .BottomRow AndAlso .LeftCol = .RightCol Then Exit Sub
            For i As Integer = .LeftCol To .RightCol
                If Not .Cols(i).IsNumeric Then Exit Sub
            Next
            ' SystemIdle_c38fdfa4 picks up this flag, so the aggregate work runs on an idle pass
            ' rather than inside the selection event.
            Vars.Var("SysUpdateAggregate") = True
        End With
    End Sub
#End Region

#Region "其他事件"
    ''' <summary>
    ''' 在本事件内执行一些需要不断检测的状态监控操作,比如筛选,排序等等, 和状态栏统计、按钮及菜单显示隐藏等UI协调相关
    ''' </summary>
    Public Sub SystemIdle_c38fdfa4()

        ' Each idle pass returns at once when there is no current table, leaving the toggles and
        ' the status bar as they were.
        If CurrentTable Is Nothing Then
            Exit Sub
        End If

        '支持低版本用户体验更高的功能
        '包括显示排序筛选状态，筛选命令显示及可用性、状态统计
        If ThisToggle Is Nothing Then
            ' Looked up once by tab, group and item name, and kept in the module fields for every
            ' later pass.
            ThisToggle = RibbonTabs("Cxtj").Groups("SortAndFilter").Items("Toggle")
            ThisFilter = RibbonTabs("Cxtj").Groups("SortAndFilter").Items("Filter")
        End If

        ' The toggle shows pressed while a non-empty filter or sort is applied; > "" is true for
        ' any non-empty string. Pressed is written only when it differs, so a pass with nothing
        ' new changes nothing.
        If (CurrentTable.Filter > "" AndAlso CurrentTable.ApplyFilter) OrElse (CurrentTable.Sort > "" AndAlso CurrentTable.ApplySort) Then
            If Not ThisToggle.Pressed Then
                ThisToggle.Pressed = True
            End If
        Else
            If ThisToggle.Pressed Then
                ThisToggle.Pressed = False
            End If
        End If

        ' The Filter item is usable only with a current row, which matches the popup handlers
        ' hiding value items when Position is below zero.
        If CurrentTable.Position < 0 Then
            If ThisFilter.Enabled Then ThisFilter.Enabled = False
        Else
            If ThisFilter.Enabled = False Then ThisFilter.Enabled = True
        End If

        Dim Tb As Table = CurrentTable
        If Tb Is Nothing Then Exit Sub
        With Tb
            If Vars.Var("SysUpdateAggregate") Then
                ' While a mouse button or a modifier key is down, the pass leaves the flag set and
                ' tries again on a later idle pass. Only after that is the flag cleared, so the
                ' figures are computed once per qualifying selection.
                If Control.MouseButtons <> MouseButtons.None OrElse Control.ModifierKeys <> Keys.None Then Exit Sub
                Vars.Var("SysUpdateAggregate") = False

                Dim strValue As String = ""

                Dim AggregateGroup As RibbonMenu.Group = RibbonTabs("Cxtj").Groups("Aggregate")
                Dim AggregateToggle As RibbonMenu.ToggleButton = AggregateGroup.Items("Aggregate")

                ' The flag is already cleared at this point, so with the Aggregate toggle off the
                ' request is dropped, and Message3 stays empty as the selection event left it.
                If AggregateToggle.Pressed = False Then Exit Sub

                ' Each checked statistic over the selected range is appended as label:value
                ' followed by a space. With Count and Sum checked over 1, 2 and 3, the text is
                ' 计数:3 累计:6 with a trailing space.
                If CType(AggregateGroup.Items("Count"), RibbonMenu.CheckBox).Checked Then
                    strValue &= "计数:" & .Aggregate(AggregateEnum.Count, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(AggregateGroup.Items("Sum"), RibbonMenu.CheckBox).Checked Then
                    strValue &= "累计:" & .Aggregate(AggregateEnum.Sum, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(AggregateGroup.Items("Average"), RibbonMenu.CheckBox).Checked Then
                    strValue &= "平均:" & .Aggregate(AggregateEnum.Average, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(AggregateGroup.Items("Max"), RibbonMenu.CheckBox).Checked Then
                    strValue &= "最大:" & .Aggregate(AggregateEnum.Max, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(AggregateGroup.Items("Min"), RibbonMenu.CheckBox).Checked Then
                    strValue &= "最小:" & .Aggregate(AggregateEnum.Min, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                ' The extra statistics sit in the Other menu as toggle buttons, so they are tested
                ' by Pressed instead of Checked.
                Dim OtherItems As RibbonMenu.MenuButton = AggregateGroup.Items("Other")

                If CType(OtherItems.Items("Std"), RibbonMenu.ToggleButton).Pressed Then
                    strValue &= "标准差:" & .Aggregate(AggregateEnum.Std, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(OtherItems.Items("StdPop"), RibbonMenu.ToggleButton).Pressed Then
                    strValue &= "总体标准差:" & .Aggregate(AggregateEnum.StdPop, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(OtherItems.Items("Var"), RibbonMenu.ToggleButton).Pressed Then
                    strValue &= "方差:" & .Aggregate(AggregateEnum.Var, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If

                If CType(OtherItems.Items("VarPop"), RibbonMenu.ToggleButton).Pressed Then
                    strValue &= "总体方差:" & .Aggregate(AggregateEnum.VarPop, .TopRow, .LeftCol, .BottomRow, .RightCol) & " "
                End If
                ' Written once after all parts are built; the text is empty when no statistic
                ' option is on.
                RibbonMenu.StatusBar.Message3 = strValue
            End If
        End With

    End Sub
#End Region
End Module
