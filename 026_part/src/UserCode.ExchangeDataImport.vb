' Event handlers for several Foxtable forms: saving FTP site settings, filling edit forms from
' shared values, filtering and paging query tables, building chart column lists, checking an Excel
' workbook before import, and writing an encrypted image settings file. Handlers share state
' through Vars entries ("r", "Date", "YN1", "List", "Value"), named tables and project functions
' run with Functions.Execute. In the import check, Button1 is enabled only after every sheet and
' column test passes and the workbook has dated rows. Option Compare Text makes the string
' comparisons below ignore case.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties


Partial Public Module UserCode
    Public Sub Click_2ae11b71(ByVal e As Foxtable.ControlEventArgs)
        ' All five boxes must be filled. The values are joined with "ㄉ" as the separator and
        ' handed to MailEdit to be stored against FtpList.Txt.
        If e.Form.Controls("TextBox1").Value <> "" And e.Form.Controls("TextBox2").Value <> "" And e.Form.Controls("TextBox3").Value <> "" And e.Form.Controls("TextBox4").Value <> "" And e.Form.Controls("TextBox5").Value <> "" Then
            Dim Str As String
            Str = e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("TextBox2").Value & "ㄉ" & e.Form.Controls("TextBox3").Value & "ㄉ" & e.Form.Controls("TextBox4").Value & "ㄉ" & e.Form.Controls("TextBox5").Value

            Functions.Execute("MailEdit", "FtpList.Txt", Str)

            e.Form.Close
        Else
            MessageBox.Show("Ftp站点信息不完整, 请重新设置! ", "信息提示", MessageBoxButtons.OK)
        End If
    End Sub

    Public Sub Click_2ca661f9(ByVal e As Foxtable.ControlEventArgs)
        Tables("_录入").AddNew

        e.Form.Controls("TextBox1").Select
    End Sub

    Public Sub AfterLoad_2cd03e4d(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("TextBox1").Value = Vars.Var("r")("价格体系")

        e.Form.Controls("DateTimePicker1").Value = Vars.Var("r")("起")

        e.Form.Controls("DateTimePicker2").Value = Vars.Var("r")("止")
        Dim tn As Foxtable.DataTable = CurrentTable.DataTable
        ' Limits typing to the width of the 价格体系 column in the current table, so the entered text
        ' fits the column.
        e.Form.Controls("TextBox1").MaxLength = tn.DataCols("价格体系").MaxLength
    End Sub

    Public Sub Click_2d30a439(ByVal e As Foxtable.ControlEventArgs)
        Tables("_查询")(0, "J") = "媒体权限"
        Forms("权限列表").Open
    End Sub

    Public Sub Click_2f6ecb5f(ByVal e As Foxtable.ControlEventArgs)
        Dim Str, Tag As String
        If e.Form.Controls("RadioButton1").Checked Then
            Tag = e.Form.Controls("RadioButton1").Text
        Else
            Tag = e.Form.Controls("RadioButton2").Text
        End If
        For Each n As Foxtable.WinForm.TreeNode In e.Form.Controls("TreeView1").Nodes
            If n.Checked Then
                ' Each checked node adds " or Tag='name'". For example, with nodes A and B checked
                ' and Tag X, Str becomes " or X='A' or X='B'".
                Str = Str + " or " + Tag + "='" + n.Name + "'"
            End If
        Next
        If Str <> "" Then
            Dim dt As Foxtable.Table = Tables("查询窗口_Table4")
            ' Remove(0, 4) drops the leading " or ", giving "X='A' or X='B'". This is then ANDed
            ' with the khtj config filter, which defaults to 1=1.
            dt.DataTable.LoadFilter = ProjectConfig.GetConfigValue("khtj", "1=1") & " and (" & Str.Remove(0, 4) & ")"
            dt.DataTable.Load(True)
            Functions.Execute("Format", dt)
            dt.Focus()
        End If
    End Sub

    Public Sub SelectedIndexChanged_2f7a382c(ByVal e As Foxtable.ControlEventArgs)
        ' Column lists are rebuilt only when the selected index becomes 1.
        If e.Sender.SelectedIndex = 1 Then
            Dim ValueCols As String = "", CategoryCols As String = ""
            For Each n As Foxtable.Col In Tables("输出_Table1").Cols
                If n.Visible Then
                    If n.DataCol.IsNumeric Then
                        ValueCols = ValueCols & "|(" & n.Index & ")" & n.Caption
                    End If
                    ' An Int32 column also passes IsNumeric, so it appears in both lists. For
                    ' example, a visible Int32 column at index 3 with caption Qty adds "|(3)Qty"
                    ' to each list.
                    If n.DataCol.IsString Or n.DataCol.IsDate Or n.DataCol.DataType.Name = "Int32" Then
                        CategoryCols = CategoryCols & "|(" & n.Index & ")" & n.Caption
                    End If
                End If
            Next
            CategoryCols = CategoryCols.Trim("|")
            ValueCols = ValueCols.Trim("|")
            ' When the visible column set has changed, the lists are replaced and both selections
            ' are cleared, so the chart is not redrawn with stale columns. Otherwise the chart is
            ' redrawn if there are rows.
            If CategoryCols <> e.Form.Controls("ComboBox1").ComboList Or ValueCols <> e.Form.Controls("CheckedComboBox1").ComboList Then
                e.Form.Controls("ComboBox1").ComboList = CategoryCols
                e.Form.Controls("CheckedComboBox1").ComboList = ValueCols
                e.Form.Controls("ComboBox1").Value = ""
                e.Form.Controls("CheckedComboBox1").Value = ""
            ElseIf Tables("输出_Table1").Rows.Count > 0 Then
                Functions.Execute("ToChart")
            End If
        End If
    End Sub

    Public Sub Click_3143c4fc(ByVal e As Foxtable.ControlEventArgs)
        Vars.Var("YN1") = "【图表查询】视图管理"
        Forms("交流管理窗口").Open()
    End Sub

    Public Sub AfterLoad_3143f9e8(ByVal e As Foxtable.FormEventArgs)
        Dim Row As Foxtable.Row
        With Tables("价格体系管理_Table2")
            Row = .Rows(0)
        End With
        e.Form.Controls("TextBox1").Value = Row("区域") & " - " & Row("媒体名称")

        e.Form.Controls("TextBox2").Value = Row("广告类型")

        e.Form.Controls("DateTimePicker1").Value = Vars.Var("Date")

        e.Form.Controls("DateTimePicker2").Value = Date.Today
    End Sub

    Public Sub CheckedChanged_3164f3dc(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("TextBox1").Enabled = e.Sender.Checked
    End Sub

    Public Sub Click_322f6167(ByVal e As Foxtable.ControlEventArgs)
        With Tables("候选值2_Table1")
            .ClearCheckedRows
            .Focus
        End With

    End Sub

    Public Sub CheckedChanged_327e90f5(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Foxtable.Row
        Row = Tables("_录入").Current

        If Not Row Is Nothing Then
            If e.Sender.Checked = False Then
                Row("是否地区版") = "否"
            Else
                Row("是否地区版") = "是"
            End If
        End If
    End Sub

    Public Sub KeyDown_327e90f5(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = System.Windows.Forms.Keys.Up Then
            e.Form.Controls("TextBox6").Select
        End If
    End Sub

    Public Sub Click_32fb50af(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim Sqcm As Foxtable.SQLCommand
            Dim FieldList As String
            Dim Dt As Foxtable.DataTable
            ' The "$" suffix is how Jet names Excel worksheets among a connection's tables.
            Dim tbl() As String = New String() {"YS_叠版数据$", "YS_版面数据$", "YS_广告数据$"}  '准备判断这三个表在Excel文件中是否都存在
            ' Any earlier lssj registration is removed first, so Add can register this file under
            ' the same name.
            If Connections.Contains("lssj") Then
                Connections.Delete("lssj")
            End If
            ' HDR=YES takes the first row as column names. IMEX=1 makes Jet read mixed-type
            ' columns as text.
            Connections.Add("lssj", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dlg.FileName & ";Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")
            For Each tn As String In tbl
                If Not GetTableNamesFromConnection("lssj").Contains(tn) Then
                    Connections.Delete("lssj")
                    MessageBox.Show("该Excel文件不符合数据导入格式! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            Next
            Sqcm = New SQLCommand

            For Each tn As String In tbl
                ' "where 1=2" loads only the table structure from 监测数据库, with no rows, so the
                ' expected field names can be read.
                Tables("交流数据导入_Table1").Fill("select * from " + tn.Trim("$") + " where 1=2", "监测数据库", False)
                ' The Sort result is treated as a comma-separated field list and split on "|".
                FieldList = Functions.Execute("Sort", Tables("交流数据导入_Table1")).Replace(",", "|")
                Sqcm.ConnectionName = "lssj"   '连接到Excel
                Sqcm.CommandText = "select top 1 * from [" + tn + "]"       '取Excel的第一行数据
                Dt = Sqcm.ExecuteReader
                For Each str As String In FieldList.Split("|")
                    ' 备注 and ID are not required in the workbook. Every other field must be a
                    ' header of the sheet, or the connection is dropped and the import stops.
                    If str <> "备注" And str <> "ID" Then
                        If Not Dt.DataCols.Contains(str) Then
                            Connections.Delete("lssj")
                            MessageBox.Show("该Excel文件不符合数据导入格式! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                        End If
                    End If
                Next

            Next
            '到这里都没出错的话说明三个表中至少都是读得出内容的,要有数据,标题要正确

            Sqcm.CommandText = "select min(日期) as A,max(日期) as B from [YS_叠版数据$]"
            ' The date range comes from YS_叠版数据 only. A blank minimum means no usable dated rows.
            Dt = Sqcm.ExecuteReader
            If CStr(Dt.DataRows(0)("A")) <> "" Then     '如果有日期,即有数据的话
                e.Form.Controls("DateTimePicker1").Value = CDate(Dt.DataRows(0)("A"))
                e.Form.Controls("DateTimePicker2").Value = CDate(Dt.DataRows(0)("B"))
                e.Form.Controls("TextBox1").Value = dlg.FileName
                e.Form.Controls("Button1").Enabled = True

            Else
                MessageBox.Show("Excel文件中的关键数据表可能为空, 或者有无效行! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                e.Form.Controls("TextBox1").Value = ""
                e.Form.Controls("Button1").Enabled = False
            End If
            ' The connection is deleted on this path too, so each run works from a fresh
            ' registration.
            Connections.Delete("lssj")
        End If
    End Sub

    Public Sub Click_331a2267(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close
    End Sub

    Public Sub Enter_332a330f(ByVal e As Foxtable.ControlEventArgs)
        Dim sql As String
        ' The "& ''" turns an empty value into an empty string, and doubling apostrophes keeps the
        ' values valid inside the SQL literals.
        sql = "Select distinct 三级行业 from 采集_行业列表 where 一级行业='" & Replace(e.Form.Controls("ComboBox1").Value & "", "'", "''") & "' and 二级行业='" & Replace(e.Form.Controls("ComboBox2").Value & "", "'", "''") & "'"
        Functions.Execute("Query", sql, "三级行业")
        ' The list and default are read from Vars after Query runs. The default is applied only to
        ' an empty box, so a value the user already chose stays.
        e.Sender.ComboList = Vars.Var("List")
        If e.Sender.Value = "" Then
            e.Sender.Value = Vars.Var("Value")
        End If
    End Sub

    Public Sub Click_349ade4f(ByVal e As Foxtable.ControlEventArgs)
        Dim Dt As Foxtable.DataTable = DataTables("编辑审核主窗口_Table1")
        ' NumericComboBox2 holds the displayed page number, and LoadPage is kept one less than it.
        ' For example, from N=3 the display becomes 2 and LoadPage becomes 1.
        Dim N As Integer = e.Form.Controls("NumericComboBox2").Value
        If N = 1 Then
            ' On page 1 the click is cancelled and nothing reloads.
            e.Cancel = True
            MessageBox.Show("已经到了第一页! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            e.Form.Controls("NumericComboBox2").Value = N - 1
            Dt.LoadPage = N - 2
            Dt.Load(True)
        End If

    End Sub

    Public Sub Click_34d311fc(ByVal e As Foxtable.ControlEventArgs)
        Dim Str, Str1 As String
        Dim Chk As Boolean
        Chk = e.Form.Controls("CheckBox1").Checked
        ' When CheckBox1 is checked, three fields are saved instead of one.
        If Chk = True Then
            Str1 = e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("TextBox2").Value & "ㄉ" & e.Form.Controls("TextBox3").Value
        Else
            Str1 = e.Form.Controls("TextBox1").Value
        End If
        ' The Boolean is placed first, before the "ㄉ"-joined fields, so the reader can tell how
        ' many fields follow. The whole string is encrypted.
        Str1 = EncryptFunction.EncryptText(Chk & "ㄉ" & Str1, "<ENCRYPTION_KEY>", "<ENCRYPTION_SALT>")
        Str = ProjectPath + "Net\DefaultJpg.Ini"
        ' False overwrites DefaultJpg.Ini rather than appending. Tpsz then runs for 查询窗口_Table1.
        FileSys.WriteAllText(Str, Str1, False)
        Functions.Execute("Tpsz", "查询窗口_Table1")

        e.Form.Close
    End Sub

End Module
