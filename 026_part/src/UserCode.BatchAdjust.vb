' Event handlers for several forms. The largest one copies the industry or department values of
' the current row of 批量调整_Table1 onto every checked row of 品牌管理_Table1. It does this with SQL
' updates against the 客户资料, 广告数据 and 品牌部门 tables, and it shows progress in the ribbon status bar.
' The other handlers open helper forms, move focus, refresh or copy charts, and set up or clean up
' grids. The last handler reloads two overlay tables for the date, region and media chosen on 主窗口.
Option Compare Text
Imports System
Imports System.Data
Imports System.Math
Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_b8a775d9(e As Foxtable.ControlEventArgs)
        ' The current row supplies the target values for every checked row. With no current row,
        ' nothing is touched.
        Dim CurrentRow As Foxtable.Row = GlobalProperties.Tables("批量调整_Table1").Current
        If CurrentRow Is Nothing Then
            Exit Sub
        End If
        ' If no rows are checked, both loops are skipped and the form still reports success and
        ' closes.
        Dim rows As List(Of Row) = GlobalProperties.Tables("品牌管理_Table1").GetCheckedRows
        Dim sql As String
        RibbonMenu.StatusBar.Message1 = "数据调整中"
        Application.DoEvents()
        RibbonMenu.StatusBar.ProgressBar.Visible = True
        RibbonMenu.StatusBar.ProgressBar.Maximum = rows.Count
        Dim dateFilter As String
        Dim ksrq As String
        Dim jsrq As String
        Dim bh As String
        ' Each date part starts with " and ". The first one is cut off below. For example, both
        ' dates give " and 日期>='a' and 日期<='b'", which becomes "日期>='a' and 日期<='b'".
        If e.Form.Controls("CheckBox1").Checked Then
            ksrq = e.Form.Controls("DateTimePicker1").Value
            jsrq = e.Form.Controls("DateTimePicker2").Value
            If ksrq <> "" Then
                dateFilter = " and 日期>='" & ksrq & "'"
            End If
            If jsrq <> "" Then
                dateFilter = dateFilter & " and 日期<='" & jsrq & "'"
            End If
        End If
        ' "1=1" keeps "where ... and" valid when the box is unchecked or both dates are empty. It
        ' is never used for 广告数据 in that case, because those updates also require the box to be
        ' checked.
        If dateFilter = "" Then
            dateFilter = "1=1"
        Else
            ' Remove(0, 5) drops the five characters of the leading " and ".
            dateFilter = dateFilter.Remove(0, 5)
        End If
        ' The two modes are separate If blocks. Any other value of YN1 only resets the status bar,
        ' shows the message and closes the form.
        If Vars.Var("YN1") = "调整行业" Then
            Dim j1 As Integer
            j1 = 0
            For Each row In rows
                ' The condition comes from the checked row's old values. Only 非代理 customers are
                ' changed. 广告数据 is changed only under the date range.
                bh = Functions.Execute("StrFilter", row, "品牌,一级行业,二级行业,三级行业,广告主")
                sql = "update ys_客户资料 set 一级行业='" & (CurrentRow("一级行业") & "").Replace("'", "''") & "',二级行业='" & (CurrentRow("二级行业") & "").Replace("'", "''") & "',三级行业='" & (CurrentRow("三级行业") & "").Replace("'", "''") & "' where 客户类型='非代理' and " & bh
                Functions.Execute("Command", sql)
                If e.Form.Controls("CheckBox1").Checked Then
                    sql = "update ys_广告数据 set 一级行业='" & (CurrentRow("一级行业") & "").Replace("'", "''") & "',二级行业='" & (CurrentRow("二级行业") & "").Replace("'", "''") & "',三级行业='" & (CurrentRow("三级行业") & "").Replace("'", "''") & "' where " & dateFilter & " and " & bh
                    Functions.Execute("Command", sql)
                End If
                ' 品牌部门 is matched on brand and two industry levels only, the same columns its
                ' insert below writes.
                bh = Functions.Execute("StrFilter", row, "品牌,一级行业,二级行业")
                sql = "update ys_品牌部门 set 一级行业='" & (CurrentRow("一级行业") & "").Replace("'", "''") & "',二级行业='" & (CurrentRow("二级行业") & "").Replace("'", "''") & "' where " & bh
                Functions.Execute("Command", sql)
                ' The grid row is updated only after the SQL statements, because each condition is
                ' built from the row's old values. Updating first would make the filters look for
                ' the new values instead.
                row("一级行业") = CurrentRow("一级行业")
                row("二级行业") = CurrentRow("二级行业")
                row("三级行业") = CurrentRow("三级行业")
                j1 = j1 + 1
                ' Progress shows the done count over the total. For example, with 4 rows, after
                ' the first one Message2 shows about 25%.
                RibbonMenu.StatusBar.ProgressBar.Value = j1
                Application.DoEvents()
                RibbonMenu.StatusBar.Message2 = " " & Format(j1 / rows.Count, "Percent")
                Application.DoEvents()
            Next
        End If
        If Vars.Var("YN1") = "调整部门" Then
            Dim j1 As Integer
            j1 = 0
            Dim SQL3 As String
            Dim dt3 As Foxtable.DataTable

            For Each row In rows
                If e.Form.Controls("CheckBox1").Checked Then
                    ' Ad data is filtered on the full industry and department path plus the date
                    ' range.
                    bh = Functions.Execute("StrFilter", row, "品牌,一级行业,二级行业,三级行业,广告主,来源地,一级部门,二级部门,三级部门")
                    sql = "update ys_广告数据 set 来源地='" & (CurrentRow("来源地") & "").Replace("'", "''") & "',一级部门='" & (CurrentRow("一级部门") & "").Replace("'", "''") & "',二级部门='" & (CurrentRow("二级部门") & "").Replace("'", "''") & "',三级部门='" & (CurrentRow("三级部门") & "").Replace("'", "''") & "' where " & dateFilter & " and " & bh
                    Functions.Execute("Command", sql)
                End If
                ' This lookup uses the row's old department, so it finds the link that is about to
                ' move.
                bh = Functions.Execute("StrFilter", row, "品牌,一级行业,二级行业,来源地,一级部门,二级部门,三级部门")
                SQL3 = "select * from ys_品牌部门 where " & bh
                dt3 = Functions.Execute("Data", SQL3)
                ' Update the existing link if there is one; otherwise insert a new one, unless an
                ' earlier checked row of the same brand and industry already moved the link to the
                ' target department. This gives at most one link per brand and industry.
                If dt3.DataRows.Count > 0 Then
                    sql = "update ys_品牌部门 set 来源地='" & (CurrentRow("来源地") & "").Replace("'", "''") & "',一级部门='" & (CurrentRow("一级部门") & "").Replace("'", "''") & "',二级部门='" & (CurrentRow("二级部门") & "").Replace("'", "''") & "',三级部门='" & (CurrentRow("三级部门") & "").Replace("'", "''") & "' where " & bh
                    Functions.Execute("Command", sql)
                ElseIf Functions.Execute("Data", "select * from ys_品牌部门 where " & Functions.Execute("StrFilter", row, "品牌,一级行业,二级行业") & " and " & Functions.Execute("StrFilter", CurrentRow, "来源地,一级部门,二级部门,三级部门")).DataRows.Count = 0 Then
                    sql = "insert into ys_品牌部门(品牌,一级行业,二级行业,来源地,一级部门,二级部门,三级部门) Values('" & (row("品牌") & "").Replace("'", "''") &
                            "','" & (row("一级行业") & "").Replace("'", "''") & "','" & (row("二级行业") & "").Replace("'", "''") & "','" & (CurrentRow("来源地") & "").Replace("'", "''") & "','" & (CurrentRow("一级部门") & "").Replace("'", "''") &
                            "','" & (CurrentRow("二级部门") & "").Replace("'", "''") & "','" & (CurrentRow("三级部门") & "").Replace("'", "''") & "')"
                    Functions.Execute("Command", sql)
                End If
                ' The same ordering holds here: the grid changes only after the old values have
                ' been used in the filters.
                row("来源地") = CurrentRow("来源地")
                row("一级部门") = CurrentRow("一级部门")
                row("二级部门") = CurrentRow("二级部门")
                row("三级部门") = CurrentRow("三级部门")
                j1 = j1 + 1
                RibbonMenu.StatusBar.ProgressBar.Value = j1
                Application.DoEvents()
                RibbonMenu.StatusBar.Message2 = " " & Format(j1 / rows.Count, "Percent")
                Application.DoEvents()
            Next

        End If
        ' The status bar is reset before the modal message, and the form closes once the message
        ' is dismissed.
        RibbonMenu.StatusBar.Reset()
        MessageBox.Show("批量数据已经调整完毕! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        e.Form.Close()

    End Sub

    Public Sub Click_b8bb9dce(e As Foxtable.ControlEventArgs)
        ' The first row of _查询 is written, so that table must have at least one row or Rows(0)
        ' fails.
        GlobalProperties.Tables("_查询").Rows(0)("H") = "数据合并"
        GlobalProperties.Forms("查询条件").Open()
    End Sub

    Public Sub KeyDown_baa8a407(e As Foxtable.ControlKeyEventArgs)
        ' The Up arrow moves focus back to the previous input control.
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("CheckedComboBox1").Select()
        End If

    End Sub

    Public Sub CheckedChanged_bb350301(e As Foxtable.ControlEventArgs)
        ' The chart is redrawn only when there is output to plot.
        If GlobalProperties.Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If

    End Sub


    Public Sub Click_bb427a50(e As Foxtable.ControlEventArgs)
        ' The column name is stored in the shared variable before 候选值 opens.
        Vars.Var("ColName") = "代理"
        GlobalProperties.Forms("候选值").Open()
    End Sub

    Public Sub AfterLoad_bbaccb35(e As Foxtable.FormEventArgs)
        Dim Table1 As Foxtable.Table
        Table1 = GlobalProperties.Tables("编辑审核主窗口_Table1")
        Table1.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        ' The split panel starts hidden when the form loads.
        e.Form.Controls("SplitContainer2").Visible = False
    End Sub

    Public Sub KeyDown_bcd38f03(e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("TextBox8").Select()
        End If
    End Sub

    Public Sub Click_bcfb254c(e As Foxtable.ControlEventArgs)
        Dim cht1 As Foxtable.WinForm.Chart
        ' ToChartWH runs first, so the image copied from Chart2 is taken after that call.
        Functions.Execute("ToChartWH")
        cht1 = e.Form.Controls("Chart2")
        cht1.CopyImage()
        MessageBox.Show("图表已经复制到粘贴板! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
    End Sub

    Public Sub AfterLoad_bdb44398(e As Foxtable.FormEventArgs)
        Dim colItems, checkedCols As String
        Dim column As Foxtable.Col

        ' Each visible column becomes an "(index)caption" item. For example, visible columns 0 品牌
        ' and 2 日期 give the list "(0)品牌|(2)日期" and the value "(0)品牌,(2)日期", so every visible
        ' column starts checked. The index prefix keeps columns with the same caption apart.
        For Each column In GlobalProperties.CurrentTable.Cols
            If column.Visible Then
                colItems = colItems & "|(" & column.Index & ")" & column.Caption
                checkedCols = checkedCols & ",(" & column.Index & ")" & column.Caption
            End If
        Next
        ' Trim removes the leading separator that each loop step adds.
        e.Form.Controls("CheckedListBox1").Combolist = colItems.Trim("|")
        e.Form.Controls("CheckedListBox1").Value = checkedCols.Trim(",")
    End Sub

    Public Sub AfterLoad_be689192(e As Foxtable.FormEventArgs)
        Dim Table1 As Foxtable.Table
        Table1 = GlobalProperties.Tables("Web用户管理_Table1")
        Table1.DataTable.SysStyles("EmptyArea").BackColor = Color.White
        ' The "..." combo list is set on the three permission columns.
        Table1.Cols("mtqx").ComboList = "..."
        Table1.Cols("hyqx").ComboList = "..."
        Table1.Cols("dqqx").ComboList = "..."
        Table1.Cols("username").DataCol.Caption = "用户名称"
        Table1.Cols("password").DataCol.Caption = "密码"
        Table1.Cols("sh").DataCol.Caption = "允许录入数据"
        Table1.Cols("mtqx").DataCol.Caption = "媒体权限"
        Table1.Cols("hyqx").DataCol.Caption = "行业权限"
        Table1.Cols("dqqx").DataCol.Caption = "部门权限"
        ' BuildHeader applies the new captions to the grid header.
        Table1.DataTable.BuildHeader()
    End Sub

    Public Sub BeforeClose_be689192(e As Foxtable.FormEventArgs)
        Dim db1 As Foxtable.DataTable
        db1 = GlobalProperties.DataTables("Web用户管理_Table1")
        ' Rows with an empty or null username or password are deleted before saving, so such rows
        ' are never written to the database.
        db1.DeleteFor("username='' or username Is Null or password='' or password Is Null")
        db1.Save()
    End Sub

    Public Sub TextChanged_bf60e14f(e As Foxtable.ControlEventArgs)
        ' The batch grid is filtered by the text typed so far.
        Functions.Execute("Filter", GlobalProperties.Tables("批量调整_Table1"), e.Sender.Text)

    End Sub

    Public Sub CheckedChanged_bfba4a2b(e As Foxtable.ControlEventArgs)
        ' TextBox2 is editable only while the checkbox is ticked.
        e.Form.Controls("TextBox2").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_c0d4e091(e As Foxtable.ControlEventArgs)
        ' The date, region and media all come from controls on 主窗口, not from this form.
        Dim regionName As String, mediaName As String, entryDate As Date
        Dim rowFilter As String
        Dim mainForm As Foxtable.WinForm.Form
        mainForm = GlobalProperties.Forms("主窗口")
        entryDate = mainForm.Controls("DateTimePicker2").Value
        regionName = mainForm.Controls("ComboBox3").Value
        mediaName = mainForm.Controls("ComboBox4").Value
        ' The same filter is used for both tables. Region and media have their quotes doubled.
        rowFilter = "日期='" & entryDate & "' and 区域='" & (regionName & "").Replace("'", "''") & "' and 媒体名称='" & (mediaName & "").Replace("'", "''") & "'"
        e.Form.Controls("Label1").Text = "【" & Format(entryDate, "yyyy年MM月dd日") & " - " & regionName & " - " & mediaName & "】"
        ' DieBan is called only while Button1 has focus, and before both loads, so the loads
        ' follow it.
        If e.Form.Controls("Button1").Focused Then
            Functions.Execute("DieBan", entryDate, regionName, mediaName)
        End If
        Dim t1 As Foxtable.Table
        t1 = GlobalProperties.Tables("叠版数据窗口_Table1")
        t1.DataTable.LoadFilter = rowFilter
        t1.DataTable.Load()
        ' Each table's sort order comes from the Sort function after loading.
        t1.Sort = Functions.Execute("Sort", GlobalProperties.Tables("叠版数据窗口_Table1"))

        Dim t2 As Foxtable.Table
        t2 = GlobalProperties.Tables("叠版数据窗口_Table2")
        t2.DataTable.LoadFilter = rowFilter
        t2.DataTable.Load()
        t2.Sort = Functions.Execute("Sort", GlobalProperties.Tables("叠版数据窗口_Table2"))
        ' Label2 sums 版数 over the loaded rows. For example, 3 rows with 4, 4 and 8 give
        ' "〖共3叠,16版〗". With no rows, the label is hidden.
        If t2.DataTable.DataRows.Count = 0 Then
            e.Form.Controls("Label2").Visible = False
        Else
            e.Form.Controls("Label2").Visible = True
            e.Form.Controls("Label2").Text = "〖共" & "" & t2.DataTable.DataRows.Count & "叠," & t2.DataTable.Compute("sum(版数)") & "版〗"
        End If
    End Sub

End Module
