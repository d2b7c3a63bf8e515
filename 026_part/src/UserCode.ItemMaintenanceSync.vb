' Event handlers for Foxtable forms that maintain lookup values and push edits on to related
' database tables; with Option Compare Text, string comparisons such as the ColName check are
' case-insensitive. The main path starts in Click_b2c6eda8, which stores the current row in
' Vars("r") and opens the edit form named by Vars("ColName"). If the row comes back modified, it
' can rewrite matching rows in other tables with SQL updates built from the RowUpdate and
' RowFilter functions. The edit form reads and discards edits through the same Vars("r"). Other
' handlers delete or check rows, reset the output grid and move focus.
Option Compare Text
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Sync and save only run when the row is in the Modified state after the edit form is opened,
    ''' so an untouched or reverted row skips both.
    ''' </summary>
    Public Sub Click_b2c6eda8(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("选择维护窗口_Table1")
        Dim r As Row = t.Current
        If r IsNot Nothing Then
            ' Single quotes are doubled so values stay inside the SQL literals, e.g. O'Neil
            ' becomes 'O''Neil'.
            Dim RowFilter As String = "区域='" & System.Convert.ToString(r("区域")).Replace("'", "''") & "' and 媒体名称='" & System.Convert.ToString(r("媒体名称")).Replace("'", "''") & "'"
            ' s is a conjunction of conditions joined by " and ", which the 规格 and 价格体系 cases
            ' split apart.
            Dim s As String = Functions.Execute("RowFilter", t)
            Vars.Var("r") = r
            Forms(Vars("ColName")).Open()
            If r.DataRow.RowState = Foxtable.DataRowState.Modified Then
                If e.Form.Controls("CheckBox1").Checked = True Then
                    RibbonMenu.StatusBar.Message2 = "正在同步更新关联数据, 请稍候...".PadLeft(30)
                    ' Lets the status bar repaint before the blocking update statements run.
                    Application.DoEvents()
                    ' u is a SET-clause text whose assignments are comma-separated.
                    Dim u As String = Functions.Execute("RowUpdate", t, r.DataRow)

                    Select Case Vars("ColName")
                        Case "版面叠次"
                            ' The same clause and filter are applied unchanged to each listed
                            ' table.
                            Dim sql As String = " set " & u & " where " & RowFilter & " and " & s
                            Functions.Execute("Command", "update ys_叠版数据" & sql)
                            Functions.Execute("Command", "update ys_版面数据" & sql)
                            Functions.Execute("Command", "update ys_广告数据" & sql)
                        Case "版面名称"
                            Dim sql As String = " set " & u & " where " & RowFilter & " and " & s
                            Functions.Execute("Command", "update ys_叠版数据" & sql)
                            Functions.Execute("Command", "update ys_广告数据" & sql)
                        Case "规格"
                            ' Indexes 0 to 3 are used, so u and s must each yield at least four
                            ' parts, or an index error is thrown.
                            Dim p1() As String = u.Split(",")
                            Dim RowFilter1() As String = s.Replace(" and ", ",").Split(",")
                            ' The price table gets only the first and fourth assignments and
                            ' conditions.
                            Dim sql As String = "update 采集_刊例价格 set " & p1(0) & "," & p1(3) & " where " & RowFilter1(0) & " and " & RowFilter1(3) & " and " & RowFilter
                            Functions.Execute("Command", sql)

                            ' Area is recomputed per record from its ad count and the row's 面积,
                            ' e.g. 3 × 1.234 = 3.702, rounded to 3.70.
                            sql = "update ys_广告数据 set " & p1(0) & "," & p1(1) & "," & p1(2) & "," & p1(3) & _
                            ",面积=round(广告条数*" & r("面积") & ",2) where " & RowFilter & " and " & RowFilter1(0) & " and " & RowFilter1(1) & " and " & RowFilter1(2) & " and " & RowFilter1(3)
                            Functions.Execute("Command", sql)

                        Case "广告类型"
                            Dim sql As String = " set " & u & " where " & RowFilter & " and " & s
                            Functions.Execute("Command", "update 采集_计价版位" & sql)
                            Functions.Execute("Command", "update 采集_刊例价格" & sql)
                            Functions.Execute("Command", "update ys_广告数据" & sql)
                        Case "价格体系"
                            'CheckedComboBox中逗号是分隔符，如果将分隔符" and "改为逗号,便可分开各部分行筛选条件
                            Dim p() As String = u.Split(",")
                            Dim RowFilter1() As String = s.Replace(" and ", ",").Split(",")
                            ' Only the first assignment and first condition are used here.
                            Dim sql As String = " set " & p(0) & " where " & RowFilter & " and " & RowFilter1(0)
                            Functions.Execute("Command", "update 采集_计价版位" & sql)
                            Functions.Execute("Command", "update 采集_刊例价格" & sql)
                            Functions.Execute("Command", "update 采集_行业设置" & sql)
                    End Select

                    RibbonMenu.StatusBar.Reset()
                    MessageBox.Show("与当前行相关联的全部数据已经同步更新完毕! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
                ' The save follows any modification, whether or not CheckBox1 asked for the sync.
                DataTables("选择维护窗口_Table1").Save()
            End If
            e.Form.Controls("Table1").Select()
        End If
    End Sub

    Public Sub AfterLoad_b41a6fa6(ByVal e As FormEventArgs)
        ' Depends on Vars("r") being set before this form loads, as Click_b2c6eda8 does.
        e.Form.Controls("TextBox1").Value = Vars("r")("备注")
    End Sub

    Public Sub Click_b42f3b9e(ByVal e As Foxtable.ControlEventArgs)
        Dim rs As List(Of Row) = Tables("候选值_Table1").GetCheckedRows()
        ' Nothing happens when no rows are checked or the user cancels.
        If rs.Count > 0 AndAlso MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            Dim dt As Foxtable.DataTable
            For Each r As Row In rs
                ' Rows are deleted directly unless the column is 品牌, which gets a check against
                ' existing ad records first.
                If Vars("ColName") <> "品牌" Then
                    r.Delete()
                Else
                    ' A brand row counts as used only when all five fields match an ad record.
                    Dim q As String = "Select * from ys_广告数据 where 品牌='" & System.Convert.ToString(r("品牌")).Replace("'", "''") & "' and 广告主='" & System.Convert.ToString(r("广告主")).Replace("'", "''") & "' and 一级行业='" & System.Convert.ToString(r("一级行业")).Replace("'", "''") & "' and 二级行业='" & System.Convert.ToString(r("二级行业")).Replace("'", "''") & "' and 三级行业='" & System.Convert.ToString(r("三级行业")).Replace("'", "''") & "'"
                    dt = Functions.Execute("Data", q)
                    ' OrElse skips the second prompt when no matching ad record exists.
                    If dt.DataRows.Count = 0 OrElse MessageBox.Show("【" & r("品牌") & "】在数据库中存在对应的广告记录, 还要继续删除吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                        r.Delete()
                    End If
                End If
            Next
            Tables("候选值_Table1").Focus()
        End If
    End Sub

    Public Sub Click_b4b9d956(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("选择维护窗口_Table1")
        ' Checks every row currently shown in the table, not just the selected one.
        For i As Integer = 0 To t.Rows.Count - 1
            t.Rows(i).Checked = True
        Next
        t.Focus()
    End Sub

    Public Sub AfterLoad_b4bc01d9(ByVal e As FormEventArgs)
        Dim t As Table = Tables("输出_Table1")
        t.DataTable.SysStyles("EmptyArea").BackColor = Color.White

        ' The 1=2 condition matches nothing, so the grid gets its columns but no rows.
        t.Fill("select * from {_查询} where 1=2", True)

        e.Form.Controls("TabControl1").Visible = False
    End Sub

    Public Sub Click_b6216c4a(ByVal e As Foxtable.ControlEventArgs)
        ' Discards edits to the shared row, so the caller's Modified check skips sync and save.
        Vars("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub ValueChanged_b67532e7(ByVal e As Foxtable.ControlEventArgs)
        ' The chosen column name is placed straight into the query, and the next line reads
        ' Vars("List") right after this call.
        Functions.Execute("Query", "select distinct " & e.Sender.Value & " from ys_广告数据 where 1=1", e.Sender.Value)
        e.Form.Controls("CheckedComboBox1").ComboList = Vars("List")
    End Sub

    Public Sub Validating_b6e73d5a(ByVal e As Foxtable.ControlEventArgs)
        ' An empty value cancels validation, so focus stays on the control.
        If e.Sender.Value Is Nothing Then e.Cancel = True
    End Sub

    Public Sub KeyDown_b727d766(ByVal e As ControlKeyEventArgs)
        ' The Up arrow moves focus to NumericComboBox4.
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("NumericComboBox4").Select()
        End If
    End Sub

    Public Sub Click_b732065e(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("候选值2_Table1")
        Dim rs As List(Of Row) = t.GetCheckedRows()
        If rs.Count > 0 AndAlso MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            ' Unlike the 候选值 delete, no check against ad records is made.
            For Each r As Row In rs
                r.Delete()
            Next
            t.Focus()
        End If
    End Sub

    Public Sub CheckedChanged_b741ab05(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("ComboBox2").Enabled = e.Sender.Checked
        ' The chart is rebuilt only when the output grid has rows.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    Public Sub Click_b79f7f67(ByVal e As Foxtable.ControlEventArgs)
        ' Vars("YN1") is set before the form opens.
        Vars("YN1") = "【客户查询】视图管理"
        Forms("交流管理窗口").Open()
    End Sub

    Public Sub Click_b7fdc091(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_b8364ce3(ByVal e As Foxtable.ControlEventArgs)
        ' Adds one new row to the _录入 table.
        Tables("_录入").AddNew()
    End Sub
End Module
