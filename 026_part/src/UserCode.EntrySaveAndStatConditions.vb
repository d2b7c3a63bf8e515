' Three form handlers share the first row of _查询 as a store of saved settings. AfterLoad_f88b2b33
' clears column I1 and may refill it, and AfterLoad_fc57cdbc reads I1 through I9 according to the
' mode held in column H. Click_fab022f5 removes incomplete entry rows, empties the entry table and
' 主窗口_Table2, restores the navigation layout and may run the DieBan function. Saved settings are
' plain strings split on "ㄉ", "§", "|" and ";", so field positions must match what the loaders
' index. Option Compare Text makes the string comparisons in this file case-insensitive.
Option Compare Text
Imports Foxtable
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Partial Public Module UserCode

    Public Sub Click_fab022f5(ByVal e As Foxtable.ControlEventArgs)
        RibbonMenu.StatusBar.Message2 = "正在保存数据, 请稍候...".PadLeft(30)
        ' DoEvents lets the status message paint before the steps below block the UI thread.
        Application.DoEvents()
        Dim Dt As DataTable = GlobalProperties.DataTables("_录入")
        ' A row is dropped if it lacks brand or advertiser, or if its rate fee is zero or null.
        ' For example, a row with 刊例费用 = 0 is deleted even when brand and advertiser are filled.
        Dt.DeleteFor("品牌='' or 品牌 is null or 广告主='' or 广告主 is null or 刊例费用 = 0 or 刊例费用 is null")
        ' The condition 1=2 is never true, so the reload leaves the table with no rows.
        Dt.LoadFilter = "1=2"
        Dt.Load(True)
        e.Form.Controls("SplitContainer2").Visible = False
        e.Form.Controls("NavBar1").NavPages(0).Enabled = True
        e.Form.Controls("NavBar1").Visible = True
        e.Form.Controls("SplitContainer1").IsSplitterFixed = True
        e.Form.Controls("SplitContainer1").SplitterDistance = 192
        Dim D As Date
        Dim Dq As String
        Dim Media As String
        Dim Dt1 As DataTable
        Dt = GlobalProperties.DataTables("主窗口_Table2")
        ' Only the row count of Table2 is used here, and its values are never read. The DieBan
        ' check runs only when the table holds at least one row.
        If Dt.DataRows.Count > 0 Then
            D = e.Form.Controls("DateTimePicker1").Value
            Dq = GlobalProperties.Vars.Var("Dq")
            Media = GlobalProperties.Vars.Var("Media")
            ' Single quotes are doubled so that a value such as O'Neil becomes O''Neil inside the
            ' SQL literal. The date is sent as CStr(D), which uses the current culture's date
            ' format.
            Dt1 = GlobalProperties.Functions.Execute("Data", {"select * from YS_版面数据 where 日期='" & CStr(D).Replace("'", "''") & "' and 区域='" & Dq.Replace("'", "''") & "' and 媒体名称='" & Media.Replace("'", "''") & "'"})
            ' Rows for the same date, region and media mean DieBan has already run, so the user
            ' must confirm a rerun. Choosing Cancel skips DieBan, but Table2 is still emptied
            ' below.
            If Dt1.DataRows.Count > 0 Then
                If MessageBox.Show("叠版数据已经刷新过, 是否需要再次刷新? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                    GlobalProperties.Functions.Execute("DieBan", {D, Dq, Media})
                End If
            Else
                GlobalProperties.Functions.Execute("DieBan", {D, Dq, Media})
            End If
        End If
        ' Dt now refers to 主窗口_Table2, so this empties that table rather than the entry table.
        Dt.LoadFilter = "1=2"
        Dt.Load(True)
        RibbonMenu.StatusBar.Reset()

    End Sub

    Public Sub AfterLoad_fc57cdbc(ByVal e As Foxtable.FormEventArgs)
        Dim QueryText As String
        Dim ColText As String = GlobalProperties.Tables("_查询").Rows(0).Item("H")
        ' If H matches none of the nine modes, QueryText stays Nothing. VB's <> treats Nothing as
        ' equal to "", so the restore block below is skipped.
        Select Case ColText
            Case "分组统计"
                QueryText = GlobalProperties.Tables("_查询")(0, "I1", False)
            Case "交叉统计"
                QueryText = GlobalProperties.Tables("_查询")(0, "I2", False)
            Case "序列统计"
                QueryText = GlobalProperties.Tables("_查询")(0, "I3", False)
            Case "部门人员"
                QueryText = GlobalProperties.Tables("_查询")(0, "I4", False)
            Case "编辑审核"
                QueryText = GlobalProperties.Tables("_查询")(0, "I5", False)
            Case "明细查询"
                QueryText = GlobalProperties.Tables("_查询")(0, "I6", False)
            Case "数据合并"
                QueryText = GlobalProperties.Tables("_查询")(0, "I7", False)
            Case "定制报表"
                QueryText = GlobalProperties.Tables("_查询")(0, "I8", False)
            Case "客户统计"
                QueryText = GlobalProperties.Tables("_查询")(0, "I9", False)
        End Select
        Dim Arr() As String
        ' ComboBox2 and ComboBox3 take ComboBox1's list before any restored values are assigned to
        ' them.
        e.Form.Controls("ComboBox2").ComboList = e.Form.Controls("ComboBox1").ComboList
        e.Form.Controls("ComboBox3").ComboList = e.Form.Controls("ComboBox1").ComboList
        If QueryText <> "" Then
            ' A saved string must hold at least 15 "ㄉ" fields, indexed 0 to 14. Fewer fields raise
            ' an index error, and extra fields are ignored. Fields 13 and 14 must convert to
            ' Boolean for the radio buttons.
            Arr = QueryText.Split("ㄉ")
            e.Form.Controls("DateTimePicker1").Value = Arr(0)
            e.Form.Controls("DateTimePicker2").Value = Arr(1)
            e.Form.Controls("TextBox1").Value = Arr(2)
            e.Form.Controls("TextBox2").Value = Arr(3)
            e.Form.Controls("TextBox3").Value = Arr(4)
            e.Form.Controls("TextBox4").Value = Arr(5)
            e.Form.Controls("TextBox5").Value = Arr(6)
            e.Form.Controls("ComboBox1").Value = Arr(7)
            e.Form.Controls("CheckedComboBox1").Value = Arr(8)
            e.Form.Controls("ComboBox2").Value = Arr(9)
            e.Form.Controls("CheckedComboBox2").Value = Arr(10)
            e.Form.Controls("ComboBox3").Value = Arr(11)
            e.Form.Controls("CheckedComboBox3").Value = Arr(12)
            e.Form.Controls("RadioButton1").Checked = Arr(13)
            e.Form.Controls("RadioButton2").Checked = Arr(14)
        End If
        ' This block runs after the restore, so in these modes it overrides restored values with
        ' Nothing and locks the controls. For example, 定制报表 clears both dates and TextBox1–3 and
        ' disables Button2–4. 客户统计 clears the dates and TextBox1 but keeps TextBox2 and TextBox3
        ' editable.
        If ColText = "序列统计" Or ColText = "定制报表" Or ColText = "客户统计" Then
            e.Form.Controls("DateTimePicker1").Value = Nothing
            e.Form.Controls("DateTimePicker2").Value = Nothing
            e.Form.Controls("DateTimePicker1").Enabled = False
            e.Form.Controls("DateTimePicker2").Enabled = False
            If ColText = "定制报表" Or ColText = "客户统计" Then
                e.Form.Controls("TextBox1").Value = Nothing
                e.Form.Controls("TextBox1").Enabled = False
                e.Form.Controls("Button2").Enabled = False
            End If
            If ColText = "定制报表" Then
                e.Form.Controls("TextBox2").Value = Nothing
                e.Form.Controls("TextBox2").Enabled = False
                e.Form.Controls("Button3").Enabled = False
                e.Form.Controls("TextBox3").Value = Nothing
                e.Form.Controls("TextBox3").Enabled = False
                e.Form.Controls("Button4").Enabled = False
            End If
        End If
    End Sub

    Public Sub AfterLoad_f88b2b33(ByVal e As Foxtable.FormEventArgs)
        ' tjxm supplies the field list offered in column A of both grids. tjly is either "明细",
        ' "新增" or a saved specification parsed below.
        Dim ZdList As String = ProjectConfig.GetConfigValue("tjxm", "")
        Dim TjSource As String = ProjectConfig.GetConfigValue("tjly", "")
        Dim Table As Table
        Table = Foxtable.GlobalProperties.Tables("分组统计_Table1")
        Table.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Table.SetColVisibleWidth("A|138|B|138|C|138")
        Table.Cols("A").Caption = "字段名称"
        Table.Cols("B").Caption = "显示名称"
        Table.Cols("C").Caption = "日期分组"
        Table.Cols("A").AllowDirectType = False           '设置列不允许直接输入
        Table.Cols("A").ComboList = ZdList
        Table.Cols("C").AllowDirectType = False           '设置列不允许直接输入
        Table.Cols("C").ComboList = "年|季|月|周|日"
        Table.BuildHeader()                   ' 设置表头
        Table.AutoAddNew = True
        Table = Foxtable.GlobalProperties.Tables("分组统计_Table2")
        Table.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        Table.SetColVisibleWidth("A|138|B|138|C|138")
        Table.Cols("A").Caption = "字段名称"
        Table.Cols("B").Caption = "显示名称"
        Table.Cols("C").Caption = "统计类型"
        Table.BuildHeader()                   ' 设置表头
        Table.Cols("A").AllowDirectType = False           '设置列不允许直接输入
        Table.Cols("A").ComboList = ZdList
        Table.AutoAddNew = True
        ' I1 is cleared first, so a specification without a "§" part leaves it empty instead of
        ' keeping an earlier value.
        Foxtable.GlobalProperties.Tables("_查询")(0, "I1", False) = Nothing
        If TjSource = "明细" Then
            Table = Foxtable.GlobalProperties.Tables("查询窗口_Table1")
            ' The four Vars Rqqx, Mtqx, Hyqx and Bmqx are joined with " and " in that order.
            ' Replace removes this suffix only if the LoadFilter contains exactly that text. For
            ' example, "品牌='A' and R and M and H and B", with R, M, H and B standing for the four
            ' values, becomes "品牌='A'".
            Dim FilterStr As String = " and " & Foxtable.GlobalProperties.Vars.Var("Rqqx") & " and " & Foxtable.GlobalProperties.Vars.Var("Mtqx") & " and " & Foxtable.GlobalProperties.Vars.Var("Hyqx") & " and " & Foxtable.GlobalProperties.Vars.Var("Bmqx")
            FilterStr = Table.DataTable.LoadFilter.Replace(FilterStr, "")
            ' TextBox1 shows the remaining load filter and, if the grid has its own filter,
            ' appends it in parentheses.
            e.Form.Controls("TextBox1").Value = IIf(Table.Filter = "", FilterStr, FilterStr & " and (" & Table.Filter & ")")
            e.Form.Controls("TextBox3").Enabled = False
            e.Form.Controls("Button4").Enabled = False
            Return
        End If
        ' "新增" returns with both grids empty and all controls at their defaults.
        If TjSource = "新增" Then Return
        Dim Arr() As String
        Dim TjArr() As String
        Dim Row As Row
        Dim Str As String
        Dim Item() As String
        Dim I As Integer
        Arr = TjSource.Split("§")
        ' Only a split into exactly two parts stores the second part in I1. With three or more
        ' parts, I1 stays empty, but the first part is still parsed.
        If Arr.Length = 2 Then
            Foxtable.GlobalProperties.Tables("_查询")(0, "I1", False) = Arr(1)
        End If
        ' In the first part, field 0 goes to TextBox3, fields 1 and 2 become grid rows, and fields
        ' 3–11 go to controls. The loop stops at the actual field count, so a shorter
        ' specification leaves later controls untouched, and fields past 11 are ignored.
        TjArr = Arr(0).Split("ㄉ")
        e.Form.Controls("TextBox3").Value = TjArr(0)
        For I = 1 To TjArr.Length - 1
            Select Case I

                Case 1, 2
                    Table = GlobalProperties.Tables("分组统计_Table" & I)
                    ' Rows are separated by "|", and each row is "A;B;C" with at least three ";"
                    ' parts. For example, "x;y;月|z;w;" adds two rows, and the second row gets an
                    ' empty C.
                    Arr = TjArr(I).Split("|")
                    For Each Str In Arr
                        Row = Table.AddNew()
                        Item = Str.Split(";")
                        Row.Item("A") = Item(0)
                        Row.Item("B") = Item(1)
                        Row.Item("C") = Item(2)
                    Next
                Case 3
                    e.Form.Controls("TextBox1").Value = TjArr(3)
                Case 4
                    ' Each checkbox field must convert to Boolean, such as "True" or "False".
                    e.Form.Controls("CheckBox1").Checked = TjArr(4)
                Case 5
                    e.Form.Controls("CheckBox2").Checked = TjArr(5)
                Case 6
                    e.Form.Controls("CheckBox3").Checked = TjArr(6)
                Case 7
                    e.Form.Controls("CheckBox4").Checked = TjArr(7)
                Case 8
                    e.Form.Controls("CheckBox5").Checked = TjArr(8)
                Case 9
                    e.Form.Controls("CheckBox6").Checked = TjArr(9)
                Case 10
                    e.Form.Controls("NumericComboBox1").Value = TjArr(10)
                Case 11
                    e.Form.Controls("TextBox2").Value = TjArr(11)
            End Select
        Next
    End Sub

End Module
