' Event handlers for several Foxtable forms: key handling on the data-entry form, a batch-adjust
' launcher, an Excel import of 叠版 data, saving a system setting and sending mail. They share state
' through Vars: ColName holds the entry field being edited, and YN1 and YN2 pass a mode and a
' filter or settings string to the form opened next (候选值, 候选值2, 批量调整). Option Compare Text makes
' the = and <> string comparisons below case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub KeyDown_93461995(ByVal e As Foxtable.ControlKeyEventArgs)
        '录入页面控件
        If Not Tables("_录入").Current.Locked And "版面叠次,版面名称,广告类型,计价版位,发布形式,套色,规格,品牌,商品名称,关联信息,来源地,人员,代理机构".Contains(Vars.Var("ColName")) Then
            ' Commits the typed text to the bound field first, so the grid focus or the popup
            ' opened below sees the current value.
            e.Sender.WriteValue()
            Dim tbl As Table = GlobalProperties.Tables("录入窗口_Table1")
            ' Down arrow moves into the candidate grid only when it has rows; e.Cancel stops the
            ' input control from also handling the key.
            If e.KeyCode = Keys.Down And tbl.Rows.Count > 0 Then
                e.Cancel = True
                tbl.Focus()
            End If
            '当输入控件按下ctrl+tab时，弹出候选值菜单
            If e.Control And e.KeyCode = Keys.Tab Then
                If "版面叠次,版面名称,广告类型,计价版位,规格,品牌,来源地,商品名称,关联信息".Contains(Vars.Var("ColName")) Then
                    ' Each field opens its popup only when the ribbon button that maintains that
                    ' field's list is enabled, so the popup follows the same permission.
                    Select Case Vars.Var("ColName")
                        Case "版面叠次"
                            If RibbonTabs("Sjlr")("Lrsz")("Dcsz").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "版面名称"
                            If RibbonTabs("Sjlr")("Lrsz")("Bmsz").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "广告类型", "计价版位"
                            If RibbonTabs("Sjlr")("Lrsz")("Jgtx").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "规格"
                            If RibbonTabs("Sjlr")("Lrsz")("Gggg").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "品牌"
                            If RibbonTabs("Sjlr")("Khzl")("Khzl").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "来源地"
                            If RibbonTabs("Sjlr")("Khzl")("Lyd").Enabled Then
                                Forms("候选值").Open()
                            End If
                        Case "商品名称", "关联信息"
                            ' YN1 tells 候选值2 which field to fill, and YN2 carries "column,value"
                            ' pairs joined by "|". For example, brand X and industry Y give
                            ' "品牌,X|一级行业,Y", and 关联信息 adds a third 二级行业 pair from TextBox18.
                            Vars.Var("YN1") = Vars.Var("ColName")
                            Dim Ppmc As String = e.Form.Controls("TextBox16").Value
                            ' A brand must be entered before 候选值2 opens.
                            If Ppmc <> "" And RibbonTabs("Sjlr")("Khzl")("Khzl").Enabled = True Then
                                If Vars.Var("ColName") = "商品名称" Then
                                    Vars.Var("YN2") = "品牌," & Ppmc & "|一级行业," & e.Form.Controls("TextBox17").Value
                                Else
                                    Vars.Var("YN2") = "品牌," & Ppmc & "|一级行业," & e.Form.Controls("TextBox17").Value & "|二级行业," & e.Form.Controls("TextBox18").Value
                                End If
                                Forms("候选值2").Open()
                            End If
                    End Select
                    ' This runs after the popup returns, and refocuses only when the field now
                    ' holds a value.
                    If e.Sender.Value <> "" Then
                        Functions.Execute("Focus")
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub Click_942a926d(ByVal e As Foxtable.ControlEventArgs)

        ' Only checked rows count. YN1 = "调整行业" tells the 批量调整 form which adjustment mode to use.
        Dim ret As List(Of Row) = GlobalProperties.Tables("品牌管理_Table1").GetCheckedRows()
        If ret.Count > 0 Then
            If MessageBox.Show("确定要对选中的所有记录进行批量调整吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                Vars.Var("YN1") = "调整行业"
                Forms("批量调整").Open()
            End If
        Else
            MessageBox.Show("请先勾选需要调整的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    Public Sub Click_95a308a6(ByVal e As Foxtable.ControlEventArgs)

        ' Date, media and at least one region must all be set. VB's Or evaluates every operand,
        ' not just the first true one.
        If e.Form.Controls("DateTimePicker1").Value Is Nothing Or e.Form.Controls("ComboBox1").Value = "" Or e.Form.Controls("CheckedComboBox1").Value = "" Then
            MessageBox.Show("请设置完整的导入信息! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
            Return
        End If
        Dim frmOFD As New System.Windows.Forms.OpenFileDialog()
        frmOFD.Filter = "Excel文件|*.xls"
        If frmOFD.ShowDialog() <> DialogResult.OK Then
            Return
        Else

            ' Drops any earlier lssj connection so the name points at the file just chosen.
            ' HDR=YES reads the first row as column names, and IMEX=1 reads mixed-type columns as
            ' text.
            If Connections.Contains("lssj") Then
                Connections.Delete("lssj")
            End If
            Connections.Add("lssj", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & frmOFD.FileName & ";Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")
            ' Jet lists each worksheet with a trailing "$", so this checks that the 叠版数据 sheet
            ' exists.
            If Not GetTableNamesFromConnection("lssj").Contains("叠版数据$") Then
                Connections.Delete("lssj")
                MessageBox.Show("该Excel文件不符合数据导入格式! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim cmd As SQLCommand = New SQLCommand()
            cmd.ConnectionName = "lssj"
            ' A single row is enough here, because only the column names are checked.
            cmd.CommandText = "select top 1 * from [叠版数据$]"

            Dim dt As Foxtable.DataTable = cmd.ExecuteReader()
            Dim needCols As String = "版面叠次,叠次名称,报型,版别,版面通称,版面名称,纸质,是否地区版"
            Dim ar1() As String = needCols.Split(",")
            For Each item In ar1
                ' Every exit path deletes lssj, so the temporary connection does not outlive this
                ' check.
                If Not dt.DataCols.Contains(item) Then
                    Connections.Delete("lssj")
                    MessageBox.Show("该Excel文件不符合数据导入格式! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            Next
            Connections.Delete("lssj")
            Dim arrq() As String = e.Form.Controls("CheckedComboBox1").Value.Split(",")
            ' The whole sheet is imported once for each checked region. The "where 1=2" fill
            ' returns the target table's columns with no rows, and the import then adds the
            ' sheet's rows. With two regions selected, the same rows are saved twice, each batch
            ' stamped with its own region, and DieBan runs once for each region.
            For Each item In arrq
                Tables("导入叠版数据_Table1").Fill("select * from YS_叠版数据 where 1=2", "监测数据库", False)
                Functions.Execute("FromExcel", frmOFD.FileName, "叠版数据", DataTables("导入叠版数据_Table1"), needCols)
                DataTables("导入叠版数据_Table1").ReplaceFor("日期", e.Form.Controls("DateTimePicker1").Value, "")
                DataTables("导入叠版数据_Table1").ReplaceFor("媒体名称", e.Form.Controls("ComboBox1").Value, "")
                DataTables("导入叠版数据_Table1").ReplaceFor("区域", item, "")
                DataTables("导入叠版数据_Table1").Save()
                Functions.Execute("DieBan", e.Form.Controls("DateTimePicker1").Value, item, e.Form.Controls("ComboBox1").Value)
            Next
        End If
    End Sub


    Public Sub Click_96492a52(ByVal e As Foxtable.ControlEventArgs)
        '系统配置
        Dim ConfigPath As String = GlobalProperties.ProjectPath & "Net\Config.Ini"
        Dim configtext(1) As String
        configtext(0) = "暂未设置"
        configtext(1) = "0"
        ' The two defaults apply only when Config.Ini is missing. Otherwise the file's lines,
        ' split on vbCr, are used.
        Dim s() As String = configtext
        Dim list As New List(Of String)
        If GlobalProperties.FileSys.FileExists(ConfigPath) Then
            s = GlobalProperties.FileSys.ReadAllText(ConfigPath).Split(vbCr)
        End If
        list.AddRange(s)
        ' Only the first line, the unit name, is replaced, and all later lines are written back
        ' unchanged. For example, "A"+vbCr+"1" with TextBox1 = "B" becomes "B"+vbCr+"1".
        list(0) = e.Form.Controls("TextBox1").Value
        s = list.ToArray
        GlobalProperties.FileSys.WriteAllText(ConfigPath, String.Join(vbCr, s), False)
        Vars.Var("Dwmc") = list(0)
        ' The status bar drops the unit part when the name is empty but always shows the current
        ' user.
        RibbonMenu.StatusBar.DefaultMessage = IIf(Vars.Var("Dwmc") <> "", "【使用单位】" & Vars.Var("Dwmc"), "") & ";     【当前用户】" & User.Name
        e.Form.Close()

    End Sub

    Public Sub AfterLoad_9659a311(ByVal e As Foxtable.FormEventArgs)
        '载入数据表的时候加载分类
        Forms("数据表").Controls("ListBox1").ComboList = GlobalProperties.Tables("_查询")(0, "L", False)
    End Sub

    Public Sub CheckedChanged_9797de01(ByVal e As Foxtable.ControlEventArgs)
        ' Returns focus to the entry grid after the checkbox toggles, so typing can continue
        ' there.
        GlobalProperties.Tables("_录入").Focus()
    End Sub

    Public Sub TextChanged_979d274d(ByVal e As Foxtable.ControlEventArgs)
        '规格
        Dim cb As Foxtable.WinForm.CheckBox = e.Form.Controls("CheckBox5")
        ' Resetting first means CheckBox5 ends up enabled and checked only while 规格 has text.
        cb.Enabled = False
        cb.Checked = False
        Dim v As String = e.Sender.Value
        If v <> "" Then
            cb.Enabled = True
            cb.Checked = True
        End If
    End Sub

    Public Sub Click_9860c711(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_9915efdb(ByVal e As Foxtable.ControlEventArgs)
        Dim Table As Table = GlobalProperties.Tables("候选值_Table1")
        Dim i As Integer
        ' Checks every row of the candidate grid, then focuses it for confirmation.
        For i = 0 To Table.Rows.Count - 1
            Table.Rows(i).Checked = True
        Next
        Table.Focus()

    End Sub

    Public Sub Click_9947ea40(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub Click_9ab115a4(ByVal e As Foxtable.ControlEventArgs)
        Dim i As Integer
        Dim mailTo As String
        mailTo = e.Form.Controls("CheckedComboBox1").Value

        If mailTo <> "" Then
            Dim sender As New Foxtable.MailSender
            ' YN2 holds the mail settings joined by "ㄉ". Entries 1 to 5 are host, port, account,
            ' password and sender, and entry 0 is not read here.
            Dim mailSettings() As String = Vars.Var("YN2").Split("ㄉ")
            sender.Host = mailSettings(1)
            sender.Port = mailSettings(2)
            sender.Account = mailSettings(3)
            sender.Password = mailSettings(4)
            sender.From = mailSettings(5)
            sender.Title = e.Form.Controls("TextBox1").Value
            sender.Content = e.Form.Controls("TextBox2").Value
            ' Split returns at least one element, so each part separated by ";" is added through
            ' AddReceiver.
            Dim receivers() As String = mailTo.Split(";")
            If receivers.Length = 0 Then
                sender.To = mailTo
            Else
                For i = 0 To receivers.Length - 1
                    sender.AddReceiver(receivers(i))
                Next
            End If
            Dim lbx As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")

            If lbx.Items.Count > 0 Then
                For i = 0 To lbx.Items.Count - 1
                    ' Empty list entries are skipped, so only real attachment paths are added.
                    If lbx.Items(i).Length > 0 Then
                        sender.AddAttachments(lbx.Items(i))
                    End If
                Next
            End If
            ' SendAsync returns before delivery, so the message box only reports that sending has
            ' started.
            sender.SendAsync()
            MessageBox.Show("邮件发送完毕! ", "信息提示", MessageBoxButtons.OK)
        Else
            MessageBox.Show("收件人信息不完整, 请重新设置! ", "信息提示", MessageBoxButtons.OK)
        End If
    End Sub


End Module
