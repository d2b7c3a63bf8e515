Option Compare Text
Imports System
Imports System.Data
Imports System.Windows.Forms

Imports Foxtable


Partial Public Module UserCode

    ''' <summary>
    ''' Sets the form caption from the part name in _查询 row 0, column N, and enables the group boxes
    ''' that suit that part. If a saved settings file exists for the part, its comma-separated
    ''' fields are loaded into the controls by position.
    ''' </summary>
    Public Sub AfterLoad_4af6fc36(ByVal e As Foxtable.FormEventArgs)
        Dim mypath As String
        Dim ParaGroup() As String
        Dim Fontname As String
        Dim fontstyle As System.Drawing.FontStyle
        Dim Fontsize As Integer
        Dim PartName As String = GlobalProperties.Tables("_查询")(0, "N", False)
        e.Form.Text = "【" + PartName + "】项目设置"

        If PartName.Contains("数据系列") Then
            ' The caption shows the text after the first "_". If there is no "_", IndexOf returns
            ' -1 and the whole name is shown.
            e.Form.Text = "【" + PartName.Substring(PartName.IndexOf("_") + 1) + "】项目设置"
            ' Dropping the first character also changes the file name used below. For example,
            ' "1数据系列_销量" reads "数据系列_销量.txt".
            PartName = PartName.Substring(1)
        End If


        If PartName = "绘图区" Then
            ' GroupBox4 stays enabled only for 标题 and GroupBox5 only for 图例. GroupBox3 is disabled
            ' only for 绘图区.
            e.Form.Controls("GroupBox3").Enabled = False
        End If
        If PartName <> "标题" Then
            e.Form.Controls("GroupBox4").Enabled = False
        End If
        If PartName <> "图例" Then
            e.Form.Controls("GroupBox5").Enabled = False
        End If

        mypath = GlobalProperties.ProjectPath + "Net\Chart\" + PartName + ".txt"
        If GlobalProperties.FileSys.FileExists(mypath) = True Then
            ParaGroup = (GlobalProperties.FileSys.ReadAllText(mypath)).Split(",")
            If PartName.Contains("数据系列") Then
                ' A data-series file holds several ㄉ-separated blocks. Only the first block is
                ' read here, as its own comma list.
                ParaGroup = (GlobalProperties.FileSys.ReadAllText(mypath)).Split("ㄉ")
                ParaGroup = ParaGroup(0).Split(",")
            End If

            ' Fields 0 to 2 are the font name, the style as a number and the size. Late binding
            ' converts the text, so non-numeric text in fields 1 or 2 throws. The file must have
            ' at least 24 fields.
            Fontname = ParaGroup(0)
            fontstyle = ParaGroup(1)
            Fontsize = ParaGroup(2)
            e.Form.Controls("TextBox1").Font = New System.Drawing.Font(Fontname, Fontsize, fontstyle)
            e.Form.Controls("TextBox1").ForeColor = System.Drawing.Color.FromArgb(ParaGroup(3), ParaGroup(4), ParaGroup(5))
            ' Field 6 is a zero-based item index. Fields 10, 17 and 19 below are one-based and
            ' have 1 subtracted.
            e.Form.Controls("ComboBox1").Value = e.Form.Controls("ComboBox1").Items(ParaGroup(6))
            e.Form.Controls("ColorLabel1").BackColor = System.Drawing.Color.FromArgb(ParaGroup(7), ParaGroup(8), ParaGroup(9))
            e.Form.Controls("ComboBox2").Value = e.Form.Controls("ComboBox2").Items(ParaGroup(10) - 1)
            e.Form.Controls("ColorLabel2").BackColor = System.Drawing.Color.FromArgb(ParaGroup(11), ParaGroup(12), ParaGroup(13))
            e.Form.Controls("CheckBox1").Checked = ParaGroup(14)
            e.Form.Controls("CheckBox2").Checked = ParaGroup(15)
            e.Form.Controls("RadioButton1").Checked = ParaGroup(16)
            ' In field 17, the value 7 selects "中心辐射" directly. Any other value is an item number,
            ' so 3 selects Items(2).
            If ParaGroup(17) = 7 Then
                e.Form.Controls("ComboBox3").Value = "中心辐射"
            Else
                e.Form.Controls("ComboBox3").Value = e.Form.Controls("ComboBox3").Items(ParaGroup(17) - 1)
            End If
            e.Form.Controls("RadioButton2").Checked = ParaGroup(18)
            e.Form.Controls("ComboBox4").Value = e.Form.Controls("ComboBox4").Items(ParaGroup(19) - 1)
            e.Form.Controls("RadioButton3").Checked = ParaGroup(20)
            e.Form.Controls("TextBox2").Value = ParaGroup(21)
            e.Form.Controls("TextBox3").Value = ParaGroup(22)
            e.Form.Controls("ComboBox5").Value = ParaGroup(23)


        End If
    End Sub

    ''' <summary>
    ''' Stores the column name in the shared variable ColName before opening 候选值.
    ''' </summary>
    Public Sub Click_4b03220b(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars.Var("ColName") = "品牌"
        GlobalProperties.Forms("候选值").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub


    ''' <summary>
    ''' Advances one page. The box shows the next page number and LoadPage is set to the old one, so
    ''' the load index trails the box by one. With TotalPages 5 and the box at 2, page index 2 is
    ''' loaded and the box shows 3. Once the box reaches 6, paging is refused.
    ''' </summary>
    Public Sub Click_4c98b881(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.DataTable
        t = GlobalProperties.DataTables("编辑审核主窗口_Table1")'Table1代表主窗口上的表格名称
        Dim p As Integer = e.Form.Controls("NumericComboBox2").Value
        If p = t.TotalPages + 1.0 Then
            e.Cancel = True  '取消数据更新
            MessageBox.Show("已经到了最后一页! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            e.Form.Controls("NumericComboBox2").Value = p + 1
            t.LoadPage = p
            t.Load(True)
        End If
    End Sub

    ''' <summary>
    ''' The row must be current. Each entry in Vars("YN2") has the form "column,value", with entries
    ''' separated by |. Each entry becomes " and column='value'" with quotes doubled. For example,
    ''' "区域,北京|报型,A" gives "区域='北京' and 报型='A'". An entry with no comma throws in Substring.
    ''' </summary>
    Public Sub Click_4cb2507b(ByVal e As Foxtable.ControlEventArgs)
        Dim Table As Foxtable.Table = GlobalProperties.Tables("候选值2_Table1")
        Dim CurrentRow As Foxtable.Row = Table.Current
        If CurrentRow Is Nothing = False Then
            Dim mysql, mywhere, RowWhere, SetWhere, DateWhere As String
            Dim SetParts() As String

            Dim YN2() As String = GlobalProperties.Vars.Var("YN2").Split("|")
            For i As Integer = 0 To YN2.Length - 1
                mywhere += " and " + YN2(i).Substring(0, YN2(i).IndexOf(",")) + "='" + YN2(i).Substring(YN2(i).IndexOf(",") + 1).Replace("'", "''") + "'"
            Next
            ' Removes the leading " and " left by the loop.
            mywhere = mywhere.Remove(0, 5)
            ' RowWhere is taken before the edit form opens, while RowState is checked after it.
            ' The filter therefore reflects the row as it stood before any edit made through that
            ' form.
            RowWhere = GlobalProperties.Functions.Execute("RowFilter", Table)
            GlobalProperties.Vars.Var("r") = CurrentRow
            ' YN1 picks which edit form opens for the row shared through Vars("r").
            If GlobalProperties.Vars.Var("YN1") = "报型" Then
                GlobalProperties.Forms("媒体报型").Open(Integer.MaxValue, Integer.MaxValue)
            ElseIf GlobalProperties.Vars.Var("YN1") = "关联部门" Then
                GlobalProperties.Forms("部门关联").Open(Integer.MaxValue, Integer.MaxValue)
            Else
                GlobalProperties.Forms("单值").Open(Integer.MaxValue, Integer.MaxValue)
            End If

            ' An unmodified row skips both the sync and the save.
            If CurrentRow.DataRow.RowState = Foxtable.DataRowState.Modified Then
                If e.Form.Controls("CheckBox1").Checked = True Then
                    Foxtable.RibbonMenu.StatusBar.Message2 = "正在同步更新关联数据, 请稍候...".PadLeft(30)
                    ' Lets the status bar repaint before the updates start.
                    System.Windows.Forms.Application.DoEvents()
                    SetWhere = GlobalProperties.Functions.Execute("RowUpdate", Table, CurrentRow.DataRow)
                    Dim StartDate As String = e.Form.Controls("DateTimePicker1").Value
                    Dim EndDate As String = e.Form.Controls("DateTimePicker2").Value
                    ' Each date bound is optional. If neither is given, "1=1" keeps the later "
                    ' and " join valid. Otherwise the leading " and " is stripped and the rest is
                    ' wrapped. A start date alone gives "(日期>='…')".
                    If StartDate <> "" Then
                        DateWhere = " and 日期>='" & StartDate & "'"
                    End If

                    If EndDate <> "" Then
                        DateWhere += " and 日期<='" & EndDate & "'"
                    End If
                    If DateWhere = "" Then
                        DateWhere = "1=1"
                    Else
                        DateWhere = "(" + DateWhere.Remove(0, 5) + ")"
                    End If
                    If GlobalProperties.Vars.Var("YN1") = "报型" Then
                        SetParts = SetWhere.Split(",")
                        ' Turning " and " into commas lets the first condition be taken alone.
                        ' "A='1' and B='2'" yields "A='1'". Only SetParts(0) is used from the SET
                        ' list.
                        Dim strWhere As String() = RowWhere.Replace(" and ", ",").Split(",")

                        mysql = "update 采集_媒体列表 set " & SetParts(0) & ",整版面积=" & CurrentRow("面积") & " where " & mywhere & " and " & strWhere(0)
                        GlobalProperties.Functions.Execute("Command", mysql)
                        mysql = "update 采集_叠类 set " & SetParts(0) & " where " & mywhere & " and " & strWhere(0)
                        GlobalProperties.Functions.Execute("Command", mysql)
                        mysql = "update ys_叠版数据 set " & SetParts(0) & ",面积=" & CurrentRow("面积") & " where " & mywhere & " and " & strWhere(0) & " and " & DateWhere
                        GlobalProperties.Functions.Execute("Command", mysql)
                        ' Page area is the page count times the row's area, rounded to 2 places.
                        ' For example, 2 × 0.35 gives 0.7. The date filter applies only to the ys_
                        ' tables.
                        mysql = "update ys_版面数据 set " & SetParts(0) & ",面积=round(版数*" & CurrentRow("面积") & ",2) where " & mywhere & " and " & strWhere(0) & " and " & DateWhere
                        GlobalProperties.Functions.Execute("Command", mysql)

                    Else
                        ' Other candidate types update ys_广告数据 with the full SET list and the full
                        ' row filter.
                        mysql = "update ys_广告数据 set " & SetWhere & " where " & mywhere & " and " & RowWhere & " and " & DateWhere
                        GlobalProperties.Functions.Execute("Command", mysql)
                    End If
                    Foxtable.RibbonMenu.StatusBar.Reset()
                    MessageBox.Show("与当前行相关联的全部数据已经同步更新完毕! 如果您正在录入数据, 请保存后重新进入! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Saving happens for any modified row, even when CheckBox1 is clear.
                GlobalProperties.DataTables("候选值2_Table1").Save()
            End If
            e.Form.Controls("Table1").Select()
        End If
        
    End Sub

    Public Sub Click_4d78cf0e(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Foxtable.Table = GlobalProperties.Tables("价格体系管理_Table2")'Table2代表主窗口上的表格名称
        For i As Integer= 0 To t.Rows.Count -1
            t.Rows(i).Checked = True
        Next
        t.Focus()
    End Sub


    Public Sub ValueChanged_4dc629e9(ByVal e As Foxtable.ControlEventArgs)
        ' Redraws the chart only when the output table has rows.
        If GlobalProperties.Tables("输出_Table1").Rows.Count > 0 Then
            GlobalProperties.Functions.Execute("ToChart")
        End If
    End Sub

    Public Sub Click_4dc66a5b(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.Syscmd.Project.Exit()
    End Sub

    Public Sub Click_4dd84755(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Foxtable.Row = GlobalProperties.Tables("_录入").Current '获取窗体上表格当前选定行
        If (Not r Is Nothing) Then  '判断当前行是否存在
            ' Only the current row is deleted. Focus then returns to TextBox1 for further entry.
            If MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                r.Delete() '删除当前行
                e.Form.Controls("TextBox1").Select()
            End If
        End If
    End Sub


    Public Sub CheckedChanged_4e123063(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button4").Enabled = e.Sender.Checked
    End Sub

    Public Sub ValueChanged_4ed8aec7(ByVal e As Foxtable.ControlEventArgs)
        ' The & "" turns a null into an empty string before quotes are doubled. If no 报型 row
        ' matches, NumericComboBox2 keeps its value.
        Dim mysql As String = "Select top 1 * from 采集_报型 where 区域='" & CStr(GlobalProperties.Vars.Var("r")("区域") & "").Replace("'", "''") & "' and 媒体名称='" & CStr(GlobalProperties.Vars.Var("r")("媒体名称") & "").Replace("'", "''") & "' and 报型 = '" & CStr(e.Form.Controls("ComboBox2").Value & "").Replace("'", "''") & "'"
        Dim t As Foxtable.DataTable = GlobalProperties.Functions.Execute("Data", mysql)
        If t.DataRows.Count > 0 Then
            e.Form.Controls("NumericComboBox2").Value = t.DataRows(0)("面积")
        End If
    End Sub

    Public Sub Click_4f637279(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("用户管理_Table1").AddNew()
    End Sub

    Public Sub AfterLoad_4f8b0ac0(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("DateTimePicker1").Value = Date.Today
        e.Form.Controls("DateTimePicker2").Value = Date.Today
    End Sub

End Module
