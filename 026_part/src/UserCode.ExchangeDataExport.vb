Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    '-------------------------------------------------------------------------------------
    '按钮Click事件，执行导出动作
    Public Sub Click_12d2eb00(ByVal e As Foxtable.ControlEventArgs)

        '参数获取
        Dim StrSQLWhere As String = e.Form.Controls("TextBox1").Value             'SQL WHERE语句
        ' The picker values become strings in the current culture's date format and are placed
        ' as-is inside the SQL date literals below.
        Dim StartDate As String = e.Form.Controls("DateTimePicker1").Value    '检视日期开始
        Dim EndDate As String = e.Form.Controls("DateTimePicker2").Value   '检视截至日期 
        Dim StrXLS As String = e.Form.Controls("TextBox2").Value              '导出文法文件名
        '验证输入数据
        If (StrSQLWhere = "") Or (StrXLS = "") Then
            ' Only the condition and file name are required. The dates are not checked, so an
            ' empty picker gives an empty date literal.
            MessageBox.Show("数据导出设置不完整! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        '补全XLS文件名(加入导出目录)
        StrXLS = GlobalProperties.ProjectPath & "Out\" & IIf(StrXLS.ToLower.EndsWith(".xls"), StrXLS, StrXLS & ".xls")
        'SQL条件完整
        StrSQLWhere = GlobalProperties.Functions.Execute("Menu_MH", StrSQLWhere, "区域,媒体名称") & " and 日期>='" & StartDate & "' and 日期<='" & EndDate & "'"
        ' Each of the three tables is filled in turn into the same grid and passed to ToExcel with
        ' the same output file, so one run writes all three.
        Dim arrYsk(2) As String
        arrYsk(0) = "YS_叠版数据"
        arrYsk(1) = "YS_版面数据"
        arrYsk(2) = "YS_广告数据"
        Dim Ysts, ColsString As String
        For Each Ysts In arrYsk
            ColsString = ""
            GlobalProperties.Tables("交流数据导出_Table1").Fill("select * from " & Ysts & " where " & StrSQLWhere, "监测数据库", True)

            '数据行数选择,暂定所有行
            '列数为字段名位
            For Each dc As Col In GlobalProperties.Tables("交流数据导出_Table1").Cols
                ' Columns whose names contain 备注 or ID are left out. The header list uses
                ' captions, not names, so renamed captions change the export headers.
                If Not dc.Name.Contains("备注") And Not dc.Name.Contains("ID") Then
                    ColsString = ColsString & "," & dc.Caption
                End If
            Next
            ' Every kept column adds a leading comma, so trimming removes the first one. For
            ' example, ",日期,区域" becomes "日期,区域".
            ColsString = ColsString.Trim(",")
            '执行
            GlobalProperties.Functions.Execute("ToExcel", GlobalProperties.Tables("交流数据导出_Table1"), ColsString, Ysts, StrXLS, True)

        Next

    End Sub

    Public Sub Click_13a5ed2c(ByVal e As Foxtable.ControlEventArgs)
        ' With an empty condition, 显示 is set to 1 on every row of 视图_Table1.
        GlobalProperties.DataTables("视图_Table1").ReplaceFor("显示", 1, "")
    End Sub

    Public Sub Click_13ea9a5a(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("编辑审核主窗口_Table1")
            Dim i As Integer
            ' With no rows the loop does not run, so nothing is checked.
            For i = 0 To .Rows.Count - 1
                .Rows(i).Checked = True
            Next
        End With
    End Sub

    Public Sub Click_1426f40a(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("_录入")
            ' On an empty table this sets the position to -1.
            .Position = .Rows.Count - 1
        End With
    End Sub

    Public Sub Click_14f87601(ByVal e As Foxtable.ControlEventArgs)
        ' Edits made to the row held in Var r are discarded before the form closes.
        GlobalProperties.Vars.Var("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

    Public Sub Click_151bfa2c(ByVal e As Foxtable.ControlEventArgs)
        ' All six fields must be filled, or nothing is saved and the form stays open.
        If (e.Form.Controls("TextBox1").Value <> "" _
            And e.Form.Controls("TextBox2").Value <> "" _
            And e.Form.Controls("TextBox3").Value <> "" _
            And e.Form.Controls("TextBox4").Value <> "" _
            And e.Form.Controls("TextBox5").Value <> "" _
            And e.Form.Controls("TextBox6").Value <> "") Then
            ' The six values keep this fixed order, joined with ㄉ, so MailEdit can split them back
            ' into fields.
            Dim StrMail As String = e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("TextBox2").Value & "ㄉ" & e.Form.Controls("TextBox3").Value & "ㄉ" & e.Form.Controls("TextBox4").Value & "ㄉ" & e.Form.Controls("TextBox5").Value & "ㄉ" & e.Form.Controls("TextBox6").Value
            GlobalProperties.Functions.Execute("MailEdit", "MailList.Txt", StrMail)

            e.Form.Close()
        Else
            MessageBox.Show("邮件信息不完整, 请重新设置! ", "信息提示", MessageBoxButtons.OK)
        End If
    End Sub

    Public Sub CheckedChanged_158a4581(ByVal e As Foxtable.ControlEventArgs)
        ' One check box enables or disables all six dependent controls together.
        Dim b As Boolean = e.Sender.Checked
        e.Form.Controls("Label4").Enabled = b
        e.Form.Controls("Label5").Enabled = b
        e.Form.Controls("NumericComboBox1").Enabled = b
        e.Form.Controls("Button3").Enabled = b
        e.Form.Controls("TextBox2").Enabled = b
        e.Form.Controls("Button6").Enabled = b
    End Sub

    Public Sub AfterLoad_159a9f84(ByVal e As Foxtable.FormEventArgs)
        For i As Integer = 1 To 5
            GlobalProperties.DataTables("查询窗口_Table" & i).SysStyles("EmptyArea").BackColor = Color.White
        Next
        ' The tab control starts hidden with its first four pages disabled. Tpsz is then applied
        ' to 查询窗口_Table1.
        e.Form.Controls("TabControl1").Visible = False
        e.Form.Controls("TabControl1").TabPages(0).Enabled = False
        e.Form.Controls("TabControl1").TabPages(1).Enabled = False
        e.Form.Controls("TabControl1").TabPages(2).Enabled = False
        e.Form.Controls("TabControl1").TabPages(3).Enabled = False
        GlobalProperties.Functions.Execute("Tpsz", "查询窗口_Table1")
    End Sub


End Module
