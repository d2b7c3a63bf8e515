Option Compare Text
Imports System.Windows.Forms
Imports Foxtable


Partial Public Module UserCode

    ''' <summary>
    ''' Event handlers for Foxtable forms that move data between entry tables, pick-list dialogs and
    ''' the database. They share state through GlobalProperties.Vars: "r" holds the row a dialog
    ''' writes into, and "List" receives the values produced by the "Query" function, which are then
    ''' copied into combo lists. "Filter", "Price" and "Mtqx" are joined into SQL built here.
    ''' Several handlers drive others by calling PerformClick, so their effect depends on the target
    ''' button's own handler. Typed text goes either to the shared "Filter"/"Filter_tj" functions or
    ''' into SQL with single quotes doubled.
    ''' </summary>
    Public Sub Click_a4f62b0e(ByVal e As Foxtable.ControlEventArgs)
        '添加
        Dim M = GlobalProperties.DataTables("_录入")
        ' A row is removed before saving if 品牌 or 广告主 is empty or null, or if 刊例费用 is zero or
        ' null, so such rows never reach the database.
        M.DeleteFor("品牌='' or 品牌 is null or 广告主='' or 广告主 is null or 刊例费用 = 0 or 刊例费用 is null")
        M.Save()

        GlobalProperties.DataTables("主窗口_Table2").Save()

        ' The end date collapses onto the start date, and ComboBox3/4 take defaults from Vars "Dq"
        ' and "Media", which must already be set.
        e.Form.Controls("DateTimePicker2").Value = e.Form.Controls("DateTimePicker1").Value
        e.Form.Controls("ComboBox3").Value = GlobalProperties.Vars("Dq")
        e.Form.Controls("ComboBox4").Value = GlobalProperties.Vars("Media")
        ' This click comes last so that Button13's handler sees the values reset above.
        e.Form.Controls("Button13").PerformClick '追加报型

    End Sub

    Public Sub Click_a5a64287(ByVal e As Foxtable.ControlEventArgs)
        Dim _Row = GlobalProperties.Tables("_录入").Current
        ' After this line _Row is never Nothing, because an empty selection gets a fresh row.
        If _Row Is Nothing Then _Row = GlobalProperties.Tables("_录入").AddNew()
        ' The table stays hidden while the entry window opens, then is shown again and the table
        ' holding _Row gets focus.
        e.Form.Controls("Table1").Visible = False '暂时让表格不可见
        GlobalProperties.Forms("录入窗口").Open()
        e.Form.Controls("Table1").Visible = True
        _Row.Table.Focus()
    End Sub

    Public Sub TextChanged_a5aeb8a9(ByVal e As Foxtable.ControlEventArgs)
        ' Each text change reruns Button6's handler, so the search happens per keystroke.
        e.Form.Controls("Button6").PerformClick
    End Sub

    Public Sub CheckedChanged_a604f9de(ByVal e As Foxtable.ControlEventArgs)
        ' The chart is rebuilt only when the output table has rows; on an empty table the toggle
        ' does nothing.
        If GlobalProperties.Tables("输出_Table1").Rows.Count>0 Then
            GlobalProperties.Functions.Execute("ToChart")
        End If
    End Sub

    Public Sub Click_a6e8f44c(ByVal e As Foxtable.ControlEventArgs)
        Dim _Row = GlobalProperties.Tables("品牌管理_Table1").Current
        If Not _Row Is Nothing Then
            GlobalProperties.Forms("修改资料").Open()
        End If
    End Sub

    Public Sub Click_a81ee2a2(ByVal e As Foxtable.ControlEventArgs)
        '设置字体
        Dim Dialog As New Windows.Forms.FontDialog
        Dialog.ShowColor = True
        ' The dialog starts from the current font and color, so Cancel leaves TextBox1 unchanged
        ' and OK replaces both.
        Dialog.Font = e.Form.Controls("TextBox1").Font
        Dialog.Color = e.Form.Controls("TextBox1").ForeColor
        If Dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            e.Form.Controls("TextBox1").Font = Dialog.Font
            e.Form.Controls("TextBox1").ForeColor = Dialog.Color
        End If
    End Sub

    Public Sub ValueChanged_a826aaa7(ByVal e As Foxtable.ControlEventArgs)
        '更新正确的月份
        Dim D1 As String
        Dim D2 As String
        D1 = e.Form.Controls("DateTimePicker1").Value
        D2 = e.Form.Controls("DateTimePicker2").Value
        Dim M As String
        ' If either date is empty, M stays Nothing and TextBox1 is cleared. Only months are
        ' compared: 3 Mar and 20 Apr give "3-4月", while two March dates give "3月". Dec to Jan
        ' gives "12-1月".
        If D1 <> "" And D2 <> "" Then
            If CDate(D1).Month = CDate(D2).Month Then
                M = CDate(D1).Month & "月"
            Else
                M = CDate(D1).Month & "-" & CDate(D2).Month & "月"
            End If
        End If
        e.Form.Controls("TextBox1").Value = M
    End Sub

    Public Sub ValueChanged_a84972cf(ByVal e As Foxtable.ControlEventArgs)
        ' Vars "s1" and "s2" must hold objects with FillColor, and both take the picker's color.
        GlobalProperties.Vars("s1").FillColor = e.Sender.Color
        GlobalProperties.Vars("s2").FillColor = e.Sender.Color
    End Sub

    Public Sub CheckedChanged_a84c9eee(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("CheckBox4").Enabled = e.Sender.Checked
        e.Form.Controls("TextBox3").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_a96a7835(ByVal e As Foxtable.ControlEventArgs)
        '确定
        GlobalProperties.Vars("r")("广告类型") = e.Form.Controls("TextBox1").Value
        '执行保存
        If e.Form.Controls("CheckBox1").Checked = True And e.Form.Controls("TextBox1").Value <> "" Then
            ' The new 广告类型 is paired with every distinct (区域, 媒体名称) already in 采集_广告类型. The left
            ' join with "B.广告类型 is null" drops pairs that already have it, so a repeat save
            ' inserts nothing. Example: with pairs (A,X) and (B,Y), where (A,X) already has the
            ' type, only (B,Y) is inserted.
            Dim Cmd As String = "insert into 采集_广告类型(区域,媒体名称,广告类型) select A.区域,A.媒体名称,A.广告类型 from (select distinct 区域,媒体名称,'" & Replace(e.Form.Controls("TextBox1").Value & "", "'", "''") & "' as 广告类型 from 采集_广告类型) A left join 采集_广告类型 B on A.区域=B.区域 and A.媒体名称=B.媒体名称 and A.广告类型=B.广告类型 where B.广告类型 is null"
            GlobalProperties.Functions.Execute("Command", Cmd)
        End If
        ' The form closes whether or not the insert ran, because the value was already written to
        ' Vars("r").
        e.Form.Close()
    End Sub


    Public Sub CheckedChanged_aa523fc3(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox3").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_ab0308a8(ByVal e As Foxtable.ControlEventArgs)
        '确定
        GlobalProperties.Vars("r")("报型") = e.Form.Controls("ComboBox1").Value
        ' Values go straight into the row stored in Vars("r"), so they remain after the form
        ' closes.
        GlobalProperties.Vars("r")("高") = e.Form.Controls("NumericComboBox1").Value
        GlobalProperties.Vars("r")("宽") = e.Form.Controls("NumericComboBox2").Value
        e.Form.Close()
    End Sub

    Public Sub Click_ac57bf7a(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars("YN1") = "报型"
        ' YN2 packs 区域 and 媒体名称 as "name,value" pairs joined by "|".
        GlobalProperties.Vars("YN2") = "区域," & e.Form.Controls("ComboBox1").Value & "|媒体名称," & e.Form.Controls("TextBox1").Value
        GlobalProperties.Forms("候选值2").Open()
        ' This query takes 区域 and 媒体名称 from Vars("r"), not from ComboBox1/TextBox1. Its result is
        ' read back from Vars("List").
        GlobalProperties.Functions.Execute("Query", "Select distinct 报型 from 采集_报型 where 区域='" & Replace(GlobalProperties.Vars("r")("区域") & "", "'", "''") & "' and 媒体名称='" & Replace(GlobalProperties.Vars("r")("媒体名称") & "", "'", "''") & "'", "报型")
        e.Form.Controls("ComboBox2").ComboList = GlobalProperties.Vars("List")
    End Sub

    Public Sub Click_acf9f63d(ByVal e As Foxtable.ControlEventArgs)
        Dim M = GlobalProperties.Tables("价格体系管理_Table2")
        M.AddNew()
        M.Focus()
    End Sub

    Public Sub TextChanged_ad0eb9f4(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Functions.Execute("Filter", GlobalProperties.Tables("录入窗口_Table1"), e.Sender.Text)
    End Sub

    Public Sub Enter_ad0eb9f4(ByVal e As Foxtable.ControlEventArgs)
        Dim Tb = GlobalProperties.Tables("录入窗口_Table1")
        ' The sort is cleared before Fill. Vars("Filter") is inserted unquoted as a SQL condition,
        ' while Price and TextBox7 are quoted.
        Tb.Sort = ""
        Tb.Fill("Select * From 采集_计价版位 where " & GlobalProperties.Vars("Filter") & " and 价格体系='" & Replace(GlobalProperties.Vars("Price") & "", "'", "''") & "' and 广告类型='" & Replace(e.Form.Controls("TextBox7").Value & "", "'", "''") & "'", "监测数据库", True)
        '设置列宽
        Tb.SetColVisibleWidth("计价版位|846")
    End Sub

    Public Sub KeyDown_ad0eb9f4(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("TextBox7").Select()
        End If
        ' Enter copies 计价版位 into the current cell of _录入 only when exactly one row matches. Zero
        ' or several matches leave the cell untouched.
        If e.KeyCode = Keys.Return Then
            Dim Tb = GlobalProperties.Tables("_录入")
            Dim Tb1 = GlobalProperties.Tables("录入窗口_Table1")
            If Tb1.Rows.Count = 1 Then
                Tb.Value = Tb1.Rows(0)("计价版位")
            End If
        End If
    End Sub

    Public Sub Click_ad1162b7(ByVal e As Foxtable.ControlEventArgs)
        ' Only the current row's pending edits are discarded before the dialog closes.
        GlobalProperties.Tables("候选值_Table1").Current.DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub ValueChanged_ad23e3c2(ByVal e As Foxtable.ControlEventArgs)
        ' Vars("Mtqx") is appended unquoted as an extra condition.
        GlobalProperties.Functions.Execute("Query", "Select distinct 区域 from 采集_价格体系 where 媒体名称='" & Replace(e.Sender.Value & "", "'", "''") & "' and " & GlobalProperties.Vars("Mtqx"), "区域")
        e.Form.Controls("CheckedComboBox1").ComboList=GlobalProperties.Vars("List")
    End Sub

    Public Sub TextChanged_aeca7f76(ByVal e As Foxtable.ControlEventArgs)
        ' For any column except 品牌, the loaded rows are filtered locally. For 品牌, pending edits
        ' are saved and the table is refilled from the database.
        If GlobalProperties.Vars("ColName") <> "品牌" Then
            GlobalProperties.Functions.Execute("Filter", GlobalProperties.Tables("候选值_Table1"), e.Sender.Text)
        Else
            Dim Tb = GlobalProperties.Tables("候选值_Table1")
            Tb.DataTable.Save()
            Dim Filter As String = e.Sender.Text
            If Filter = "" Then
                ' "1=2" is always false, so empty text, or an empty Filter_tj result, loads no
                ' clients instead of all of them.
                Filter = "1=2"
            Else
                Filter = GlobalProperties.Functions.Execute("Filter_tj", Tb, Filter)
                If Filter = "" Then
                    Filter = "1=2"
                Else
                    Dim arr() As String
                    ' Only the part of Filter_tj's result before "ㄉ" is kept, and '* and *'
                    ' wildcards become SQL %. Example: "品牌 like '*ab*'" becomes "品牌 like '%ab%'".
                    arr = Filter.Split("ㄉ"c)
                    Filter = arr(0).Replace("'*", "'%").Replace("*'", "%'")
                End If
            End If
            Tb.Fill("Select * From YS_客户资料 where 客户类型='非代理' and " & Filter, "监测数据库", False)
            Tb.SetColVisibleWidth("品牌|150|一级行业|70|二级行业|70|三级行业|70|广告主|158")
        End If
    End Sub

    Public Sub KeyDown_aeca7f76(ByVal e As Foxtable.ControlKeyEventArgs)
        ' Down or Enter moves focus into the table only when it has rows.
        If (e.KeyCode = Keys.Down Or e.KeyCode = Keys.Enter) And GlobalProperties.Tables("候选值_Table1").Rows.Count > 0 Then '聚焦到子表
            e.Form.Controls("Table1").Select()
        End If
    End Sub

    Public Sub ValueChanged_aedeb119(ByVal e As Foxtable.ControlEventArgs)
        Dim N As String = GlobalProperties.Functions.Execute("App_Charts", e.Sender.Value)
        e.Form.Controls("ComboBox2").ComboList=N
        Dim arr() As String
        ' App_Charts returns a "|"-separated list that becomes ComboBox2's items, and the first
        ' item is selected. For example, "A|B" selects "A", and an empty result selects "".
        arr = N.Split("|"c)
        e.Form.Controls("ComboBox2").Value=arr(0)
    End Sub

End Module
