' Event handlers for Foxtable forms, which pass context through the shared Vars collection.
' Candidate-value buttons write a field name to Vars("YN1") and "field,value|field,value" pairs to
' Vars("YN2") before opening 候选值2, and the ListBox double-click handler branches on YN1. Each
' entry field uses three handlers in order: Enter loads lookup rows into 录入窗口_Table1, TextChanged
' filters them by the typed text, and KeyDown with Enter copies the single remaining match into
' the current cell of _录入. Option Compare Text makes the = and Select Case string comparisons
' case-insensitive.
Option Compare Text
Imports System.Drawing
Imports System.Windows.Forms
Imports Foxtable

Partial Public Module UserCode

    '【生成筛选条件】_TextChanged
    Public Sub TextChanged_00d37e5d(ByVal e As Foxtable.ControlEventArgs)
        Dim s As String
        ' Each comma-separated selection becomes one clause. s starts as Nothing, and
        ' concatenating Nothing gives an empty string.
        Dim code As String() = e.Sender.Value.Split(",")
        Dim STR As String
        For Each STR In code
            ' Single quotes are doubled so a value cannot end the SQL literal.
            s = s & " or 来源地='" & STR.Replace("'", "''") & "'"
        Next
        ' Removing the first 4 characters drops the leading " or ". For "A,B" the result is
        ' 来源地='A' or 来源地='B'.
        s = s.Remove(0, 4)
        Functions.Execute("Query", "Select Distinct 一级部门 from 采集_部门 where (" & s & ") and " & Vars("Bmqx"), "一级部门")
        ' The combo list is read from Vars("List") only after the Query call above has run.
        e.Form.Controls("CheckedComboBox4").ComboList = Vars("List")
    End Sub

    '【新增品牌】_候选值按钮
    Public Sub Click_00d99f23(ByVal e As Foxtable.ControlEventArgs)
        ' YN1 names the field that 候选值2 should offer values for.
        GlobalProperties.Vars("YN1") = "商品名称"
        ' YN2 holds the filter context as pipe-separated "field,value" pairs.
        GlobalProperties.Vars("YN2") = "品牌," & e.Form.Controls("TextBox1").Value & "|一级行业," & e.Form.Controls("ComboBox1").Value
        Forms("候选值2").Open()
    End Sub

    '【最大时间距离】_CheckedChanged
    Public Sub CheckedChanged_01098412(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Checked Then
            ' Checked puts a date pattern in TextBox3; unchecked resets it to "0".
            e.Form.Controls("TextBox3").Value = "YY-MM-dd"
        Else
            e.Form.Controls("TextBox3").Value = "0"
        End If
    End Sub

    '【取消】_Click
    Public Sub Click_01620b52(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    '【主窗口_Table2】_AfterLoad
    Public Sub AfterLoad_018b3b15(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("SplitContainer2").Visible = False
        ' The argument alternates column name and width, so 版别 gets 36.
        Tables("主窗口_Table2").SetColVisibleWidth("版别|36|版面叠次|58|叠次名称|60|报型|38|版面名称|80|纸质|46|是否地区版|70")
        Tables("主窗口_Table2").Sort = "[_Identify]"
        DataTables("主窗口_Table2").SysStyles("EmptyArea").BackColor = Color.White
    End Sub

    '【确定】_Click
    Public Sub Click_01aa9edf(ByVal e As Foxtable.ControlEventArgs)
        If e.Form.Controls("ListBox1").Value <> "" Then
            ' An empty selection leaves the form open and writes nothing.
            Tables("_查询")(0, "L", False) = e.Form.Controls("ListBox1").Value
            e.Form.Close()
        End If
    End Sub

    '【在线帮助】_Click
    Public Sub Click_01fb7a7e(ByVal e As Foxtable.ControlEventArgs)
        Dim mProcess As New Foxtable.Process
        mProcess.File = "http://www.onlinehelp.example"
        mProcess.Start()
    End Sub

    '【全选取消】_CheckedChanged
    Public Sub CheckedChanged_02c574cd(ByVal e As Foxtable.ControlEventArgs)
        ' The row checkboxes are shown only while this box is unchecked.
        Tables("编辑审核主窗口_Table1").ShowCheckBox = Not e.Sender.Checked
    End Sub

    '【取消】_Click
    Public Sub Click_03b039b3(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    '【ListBox1】_DoubleClick
    Public Sub DoubleClick_03b98fec(ByVal e As Foxtable.ControlEventArgs)

        If e.Form.Controls("ListBox1").Value <> "" Then
            Dim Index As Integer = e.Form.Controls("ListBox1").SelectedIndex
            ' YN1 is set by whoever opened this list, and the selected index picks the entry from
            ' the matching list file.
            Select Case Vars("YN1")
                Case "邮箱帐户管理"
                    Vars("YN2") = Functions.Execute("MailStr", Index, "MailList.Txt")
                    Forms("邮件发送窗口").Open()
                Case "网址目录"
                    Dim str As String = Functions.Execute("MailStr", Index, "WebList.Txt")
                    ' The stored entry uses ㄉ as a separator and the address follows the first
                    ' one. If there is no ㄉ, IndexOf returns -1 and the whole string is kept.
                    Dim index1 As Integer = str.IndexOf("ㄉ")
                    str = str.Substring(index1 + 1)
                    GlobalProperties.MainTable = Tables("_Start")
                    Forms("Start").Open()
                    Forms("Start").Controls("SplitContainer2").Visible = True
                    Forms("Start").Controls("WebBrowser1").Address = str
                    e.Form.Close()
                Case "远程文件管理"
                    ' ConnStr fields 1 to 4 supply host, account, password and timeout, and field
                    ' 0 is not used.
                    Dim ConnStr() As String = Functions.Execute("MailStr", Index, "FtpList.Txt").Split("ㄉ")
                    Dim cli As New FTPClient
                    cli.Host = ConnStr(1)
                    cli.Account = ConnStr(2)
                    cli.Password = ConnStr(3)
                    cli.TimeOut = ConnStr(4)      '设置超时时间(秒)
                    cli.OpenManager()
                Case "【数据录入】视图管理", "【编辑审核】视图管理", "【广告查询】视图管理", "【版面查询】视图管理", "【客户查询】视图管理", "【流向查询】视图管理", "【图表查询】视图管理"
                    Dim Var As Object = Vars("YN1")
                    Dim TB As Table
                    If Var = "【数据录入】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "SjlrList.Txt")
                        TB = Tables("_录入")
                    ElseIf Var = "【编辑审核】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "BjxgList.Txt")
                        TB = Tables("编辑审核主窗口_Table1")
                    ElseIf Var = "【广告查询】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "GgcxList.Txt")
                        TB = Tables("查询窗口_Table1")
                    ElseIf Var = "【版面查询】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "BmcxList.Txt")
                        TB = Tables("查询窗口_Table2")
                    ElseIf Var = "【客户查询】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "KhcxList.Txt")
                        TB = Tables("查询窗口_Table4")
                    ElseIf Var = "【图表查询】视图管理" Then
                        Vars("YN2") = Functions.Execute("MailStr", Index, "TbcxList.Txt")
                        TB = Tables("输出_Table1")
                    End If
                    ' Each column name is followed by "|", which marks where the name ends in the
                    ' later Contains check.
                    Dim s As String
                    For Each col As Col In TB.Cols
                        s = s & col.Name & "|"
                    Next
                    ' Records are separated by ㄉ. Each record is
                    ' name|column|caption|width|visible, and record 0 is skipped below.
                    Dim array As String() = Vars("YN2").Split("ㄉ")
                    Dim YesNo As Integer = 0
                    ' This counts the scheme's columns that do not exist in TB. One missing column
                    ' rejects the whole scheme.
                    For i As Integer = 1 To array.Length - 1    '0条是第一条用户帐后
                        Dim values As String() = array(i).Split("|")
                        If Not s.Contains(values(1) & "|") Then
                            YesNo = YesNo + 1
                        End If
                    Next
                    If YesNo = 0 Then
                        For i As Integer = 1 To array.Length - 1    '0条是第一条用户帐后
                            Dim values As String() = array(i).Split("|")
                            ' The text in field 4 is converted to Boolean for the comparison.
                            If values(4) = True Then
                                TB.Cols(values(1)).Visible = True
                                TB.Cols(values(1)).Caption = values(2)
                                TB.Cols(values(1)).PrintWidth = values(3)
                                ' Visible columns are placed in record order, so record 1 goes to
                                ' position 0.
                                TB.Cols(values(1)).Move(i - 1)
                            Else
                                TB.Cols(values(1)).Visible = False
                            End If
                            ' The header is rebuilt after every column change, not once at the
                            ' end.
                            TB.BuildHeader()
                        Next
                        e.Form.Close()
                    Else
                        ' No column is changed when the scheme does not fit the table.
                        MessageBox.Show("您刚才选择的视图方案不适合当前表, 请重新选择! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
                    End If
            End Select
        End If
    End Sub

    '【发布部门】_TextChanged
    Public Sub TextChanged_03c6e828(ByVal e As Foxtable.ControlEventArgs)
        ' Each keystroke narrows the lookup rows loaded by the Enter handler.
        Functions.Execute("Filter", Tables("录入窗口_Table1"), e.Sender.Text)
    End Sub

    '【发布部门】_Enter
    Public Sub Enter_03c6e828(ByVal e As Foxtable.ControlEventArgs)
        With Tables("录入窗口_Table1")
            .Sort = ""
            ' The people list is limited by the four department fields already entered. Appending
            ' "" turns an empty control value into text before the quotes are doubled.
            .Fill("Select * From 采集_部门人员 where 来源地='" & Replace(e.Form.Controls("TextBox21").Value & "", "'", "''") & "' and 一级部门='" & Replace(e.Form.Controls("TextBox13").Value & "", "'", "''") & "' and 二级部门='" & Replace(e.Form.Controls("TextBox20").Value & "", "'", "''") & "' and 三级部门='" & Replace(e.Form.Controls("TextBox26").Value & "", "'", "''") & "'", "监测数据库", True)
            .SetColVisibleWidth("人员|846")
        End With
    End Sub

    '【发布部门】_KeyDown
    Public Sub KeyDown_03c6e828(ByVal e As Foxtable.ControlKeyEventArgs)
        ' The Up arrow moves focus back to the previous entry field.
        If e.KeyCode = Keys.Up Then e.Form.Controls("TextBox21").Select()
        If e.KeyCode = Keys.Enter Then
            With Tables("_录入")
                ' A value is copied only when the filter has left exactly one candidate, so an
                ' ambiguous entry copies nothing.
                If Tables("录入窗口_Table1").Rows.Count = 1 Then
                    .Value = Tables("录入窗口_Table1").Rows(0)!人员
                End If
            End With
        End If
    End Sub

    '【页码】_Validating
    Public Sub Validating_04d13862(ByVal e As Foxtable.ControlEventArgs)
        With DataTables("查询窗口_Table1")
            ' Valid input runs from 1 to TotalPages+1, and LoadPage is zero-based. With TotalPages
            ' 4, input 1 to 5 maps to LoadPage 0 to 4.
            If e.Sender.Value < 1 Or e.Sender.Value > .TotalPages + 1 Then
                ' Cancel keeps focus in the box until a valid page is entered.
                e.Cancel = True
                MessageBox.Show("您刚才输入的页码已经超出数据范围! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            .LoadPage = e.Sender.Value - 1
            .Load(True)
        End With
    End Sub

    '【图表分析】_CheckedChanged
    Public Sub CheckedChanged_0517b6a7(ByVal e As Foxtable.ControlEventArgs)
        ' The chart is rebuilt only when the output table has rows.
        If Tables("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

    '【发布形式】_TextChanged
    Public Sub TextChanged_05b28428(ByVal e As Foxtable.ControlEventArgs)
        Functions.Execute("Filter", Tables("录入窗口_Table1"), e.Sender.Text)
    End Sub

    '【发布形式】_Enter
    Public Sub Enter_05b28428(ByVal e As Foxtable.ControlEventArgs)
        With Tables("录入窗口_Table1")
            .Sort = ""
            ' Unlike the department lookup, this loads every 发布形式 row with no condition.
            .Fill("Select * From 采集_发布形式", "监测数据库", True)
            .SetColVisibleWidth("发布形式|846")
        End With
    End Sub

    '【发布形式】_KeyDown
    Public Sub KeyDown_05b28428(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Up Then e.Form.Controls("ComboBox1").Select()
        If e.KeyCode = Keys.Enter Then
            With Tables("_录入")
                If Tables("录入窗口_Table1").Rows.Count = 1 Then
                    ' Copied only when exactly one 发布形式 row is left after filtering.
                    .Value = Tables("录入窗口_Table1").Rows(0)!发布形式
                End If
            End With
        End If
    End Sub

    '【确定】_CheckedChanged
    Public Sub CheckedChanged_05c6c291(ByVal e As Foxtable.ControlEventArgs)
        ' Panel1 is visible only while this box is checked.
        e.Form.Controls("Panel1").Visible = e.Sender.Checked
    End Sub

    '【关联部门】_候选值按钮
    Public Sub Click_070ff2e2(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars("YN1") = "关联部门"
        ' Same as the brand candidate button, plus a third pair for 二级行业.
        GlobalProperties.Vars("YN2") = "品牌," & e.Form.Controls("TextBox1").Value & "|一级行业," & e.Form.Controls("ComboBox1").Value & "|二级行业," & e.Form.Controls("ComboBox2").Value
        Forms("候选值2").Open()
    End Sub

    '【图表数据系列】_AfterLoad
    Public Sub AfterLoad_07b1f7c7(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("TextBox2").Value = Forms("图表数据系列").Controls("TextBox2").Value
    End Sub

End Module
