Option Compare Text
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Runs the detail query. It checks the condition text, adds the four Var clauses, counts the
    ''' matches, and loads them into 查询窗口_Table1, offering paged loading above 5000 rows.
    ''' </summary>
    Public Sub Click_e08b4b3a(ByVal e As Foxtable.ControlEventArgs)

        Dim dt As Foxtable.DataTable
        Dim Tx As String = e.Form.Controls("TextBox3").Value
        If Tx = "" Then
            MessageBox.Show("请先设置查询条件! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        Else
            ' When the SQL check returns "NO", nothing else happens.
            If Functions.Execute("SQL", Tx) = "NO" Then
            Else
                ' The user's condition is wrapped in parentheses before the Var clauses are ANDed
                ' on, so an OR inside it cannot bypass them.
                Tx = "(" & Tx & ") and " & Var("Rqqx") & " and " & Var("Mtqx") & " and " & Var("Hyqx") & " and " & Var("Bmqx")
                RibbonMenu.StatusBar.Message2 = "正在执行查询, 请稍候...".PadLeft(30)
                Application.DoEvents()
                ' Counting first lets an empty result be reported without loading anything, and
                ' the count decides whether paging is offered.
                dt = Functions.Execute("Data", "select count(*) as A from ys_广告数据 where " & Tx)
                If dt.DataRows(0)("A") = 0 Then
                    RibbonMenu.StatusBar.Reset()
                    MessageBox.Show("系统没有查询到符合条件的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    e.Form.Controls("TabControl1").TabPages(0).Enabled = True
                    ' Panel17 holds the paging controls. It starts disabled and is enabled only if
                    ' the user accepts paging; its Enabled state is then read back to choose how
                    ' to load.
                    e.Form.Controls("Panel17").Enabled = False
                    If dt.DataRows(0)("A") > 5000 Then
                        If MessageBox.Show("您查询的明细数据已经超过了5000条! 为提高处理速度, 建议分页加载. 确认吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                            e.Form.Controls("Panel17").Enabled = True
                        Else
                            MessageBox.Show("友情提示: 由于数据量比较大, 使用完毕请点击右上角的【启动界面】, 以释放内存空间! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If

                    e.Form.Controls("Label3").Text = "全部共 " & dt.DataRows(0)("A") & " 条记录"

                    Dim t As Foxtable.Table = Tables("查询窗口_Table1")
                    t.Cols("备注").Visible = False
                    t.Cols("ID").Visible = False
                    t.DataTable.LoadFilter = Tx
                    ' Clearing LoadTop keeps an earlier paged load from limiting a full load.
                    t.DataTable.LoadTop = ""
                    If e.Form.Controls("Panel17").Enabled = True Then
                        t.DataTable.LoadTop = e.Form.Controls("NumericComboBox1").Value
                        ' The page box counts from 1 and LoadPage counts from 0. For example,
                        ' LoadTop 1000 with page 3 gives LoadPage 2, which is the third block of
                        ' 1000 rows.
                        t.DataTable.LoadPage = e.Form.Controls("NumericComboBox2").Value - 1
                    End If

                    t.DataTable.Load(True)
                    ' Clears any leftover display filter so every loaded row is shown.
                    t.Filter = ""

                    Functions.Execute("Format", t)
                    t.Focus()
                    e.Form.Controls("TabControl1").SelectedIndex = 0
                    e.Form.Controls("TabControl1").Visible = True

                    Functions.Execute("Menu_CX")
                    Functions.Execute("Menu_PT")
                    RibbonMenu.StatusBar.Reset()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves one chart data series as a comma-joined line in a text file. The file name comes from
    ''' column N of the first _查询 row, and any header part already in the file is kept.
    ''' </summary>
    Public Sub Click_e0e35565(ByVal e As Foxtable.ControlEventArgs)

        Dim Tb_path As String
        Dim YsName As String = e.Form.Controls("TextBox1").Value
        If YsName = "" Then
            MessageBox.Show("数据系列名称不能为空! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' A comma in the name would shift every later field of the comma-joined definition.
            If YsName.Contains(",") Then
                MessageBox.Show("数据系列名称中不能包含半角逗号! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Dim ChartType As Integer = Functions.Execute("App_ChartType", e.Form.Controls("ComboBox1").Value, e.Form.Controls("ComboBox2").Value)

                Dim Sl_xq As Boolean = e.Form.Controls("CheckBox1").Checked
                Dim Pjx As Boolean = e.Form.Controls("CheckBox2").Checked
                Dim Sy As Boolean = e.Form.Controls("CheckBox3").Checked
                Dim DivideRate As String = e.Form.Controls("TextBox2").Value
                Dim bl As Boolean = e.Form.Controls("NumericComboBox1").Enabled
                Dim blbfbValue As Integer = e.Form.Controls("NumericComboBox1").Value
                Dim blbfb As Boolean = e.Form.Controls("CheckBox4").Checked

                ' Field order is: name, chart type code, three checkbox flags, divide rate,
                ' enabled state and value of NumericComboBox1, then CheckBox4. Any reader of the
                ' file depends on this order.
                Dim Tstr As String = YsName & "," & ChartType & "," & Sl_xq & "," & Pjx & "," & Sy & "," & DivideRate & "," & bl & "," & blbfbValue & "," & blbfb

                ' SubString(1) drops the first character of N. For example, N = "绘图区" gives the
                ' file "图区.txt".
                Tb_path = ProjectPath & "Net\Chart\" & Tables("_查询")(0, "N", False).SubString(1) & ".txt"
                ' For a new file, the folder is created if needed, and a fixed default header is
                ' written before the ㄉ separator.
                If FileSys.FileExists(Tb_path) = False Then
                    If FileSys.DirectoryExists(ProjectPath & "Net\Chart") = False Then
                        FileSys.CreateDirectory(ProjectPath & "Net\Chart")
                    End If

                    Tstr = "宋体,0,9,0,0,0,0,0,0,0,3,255,255,255,False,False,True,4,False,13,False,,,靠右ㄉ" & Tstr
                Else
                    ' For an existing file, only the text before the first ㄉ is kept. Anything
                    ' that followed it is replaced by this series.
                    Dim bstr As String() = FileSys.ReadAllText(Tb_path).Split("ㄉ")
                    Dim Hs As String = bstr(0)
                    Tstr = Hs & "ㄉ" & Tstr
                End If

                '写入文件
                FileSys.WriteAllText(Tb_path, Tstr, False)

                e.Form.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the second-level industry list from the chosen first-level values. For example,
    ''' "A,B" becomes (一级行业='A' or 一级行业='B'), ANDed with Var("Hyqx"). The result is read from
    ''' Var("List").
    ''' </summary>
    Public Sub TextChanged_e13e85b8(ByVal e As Foxtable.ControlEventArgs)

        Dim hyqx As String = "", strarr As String(), Bf As String
        strarr = e.Sender.Value.Split(",")

        For Each Bf In strarr
            hyqx = hyqx & " or 一级行业='" & QuoteText(Bf) & "'"
        Next
        ' Remove(0, 4) drops the leading " or ". An empty value still yields one test, 一级行业=''.
        hyqx = hyqx.Remove(0, 4)
        Functions.Execute("Query", "Select Distinct 二级行业 from 采集_行业列表 where (" & hyqx & ") and " & Var("Hyqx"), "二级行业")

        e.Form.Controls("CheckedComboBox2").ComboList = Var("List")
    End Sub

    Public Sub AfterLoad_e1cba8bc(ByVal e As Foxtable.FormEventArgs)

        e.Form.Controls("TextBox1").Value = Var("Dwmc")

    End Sub

    ''' <summary>
    ''' Adds a row and lets KeyToDb fill it from TextBox1. The row is stored in Var("r") so the form
    ''' named by Var("ColName") can write its fields into it.
    ''' </summary>
    Public Sub Click_e26e4a9f(ByVal e As Foxtable.ControlEventArgs)

        Tables("选择维护窗口_Table1").AddNew()
        Functions.Execute("KeyToDb", Tables("选择维护窗口_Table1"), e.Form.Controls("TextBox1").Text)
        Var("r") = Tables("选择维护窗口_Table1").Current
        Forms(Var("ColName")).Open()
        e.Form.Controls("Table1").Select()

    End Sub

    Public Sub Click_e26f9324(ByVal e As Foxtable.ControlEventArgs)

        With Tables("_录入")
            .Position = 0
        End With

    End Sub

    Public Sub Click_e2c2499c(ByVal e As Foxtable.ControlEventArgs)

        ' Var("YN1") tells the shared management window which list it serves. The delete handler
        ' below maps the same text to a file name.
        Var("YN1") = "【版面查询】视图管理"
        Forms("交流管理窗口").Open()

    End Sub

    ''' <summary>
    ''' Runs report code kept in ReportCode.txt. The text after the first § is compiled as the
    ''' temporary function Zdy, executed, and removed again, so a later click can add it once more.
    ''' Both dates are required.
    ''' </summary>
    Public Sub Click_e2e4050f(ByVal e As Foxtable.ControlEventArgs)

        Dim startDate As String = e.Form.Controls("DateTimePicker1").Value
        Dim endDate As String = e.Form.Controls("DateTimePicker2").Value
        If startDate = "" Or endDate = "" Then
            MessageBox.Show("明细报表必须输入起止日期! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            RibbonMenu.StatusBar.Message1 = "系统正在编译代码...".PadLeft(30)
            Application.DoEvents()

            Dim Gs As String()
            Dim Fn As String = ProjectPath + "ReportCode.txt"
            Dim ScriptCode As String = FileSys.ReadAllText(Fn, System.Text.Encoding.Default)

            ' The file must contain a §. Gs(1) is the text between the first and the second §.
            Gs = ScriptCode.Split("§")
            Functions.Add("Zdy", Gs(1))
            Functions.Complie()
            Functions.Execute("Zdy")
            Functions.Remove("Zdy")

            RibbonMenu.StatusBar.Reset()
        End If
    End Sub

    Public Sub KeyDown_e2ec1167(ByVal e As Foxtable.ControlKeyEventArgs)

        If e.KeyCode = System.Windows.Forms.Keys.Up Then
            e.Form.Controls("TextBox11").Select()
        End If
    End Sub

    Public Sub ValueChanged_e348b93b(ByVal e As Foxtable.ControlEventArgs)

        ' The selected value is used as a column name, and that column's distinct values fill
        ' CheckedComboBox2 through Var("List").
        Functions.Execute("Query", "select distinct " & e.Sender.Value & " from ys_广告数据 where 1=1", e.Sender.Value)
        e.Form.Controls("CheckedComboBox2").ComboList = Var("List")

    End Sub

    Public Sub Click_e378b789(ByVal e As Foxtable.ControlEventArgs)

        ' Reuses whatever Button1's click handler does.
        e.Form.Controls("Button1").PerformClick()

    End Sub

    ''' <summary>
    ''' Removes the selected entry from the list file chosen by Var("YN1"). The file is decrypted,
    ''' the entry is cut out, the text is encrypted again and written back, and the list box is
    ''' refilled from the file.
    ''' </summary>
    Public Sub Click_e3f1de96(ByVal e As Foxtable.ControlEventArgs)

        Dim Fn As String
        Dim Fscontent As String
        If e.Form.Controls("ListBox1").Value <> "" Then
            Select Case Var("YN1")
                Case "收件人员目录"
                    Fn = "ToMailList.Txt"
                Case "邮箱帐户管理"
                    Fn = "MailList.Txt"
                Case "网址目录"
                    Fn = "WebList.Txt"
                Case "远程文件管理"
                    Fn = "FtpList.Txt"
                Case "【数据录入】视图管理"
                    Fn = "SjlrList.Txt"
                Case "【编辑审核】视图管理"
                    Fn = "BjxgList.Txt"
                Case "【广告查询】视图管理"
                    Fn = "GgcxList.Txt"
                Case "【版面查询】视图管理"
                    Fn = "BmcxList.Txt"
                Case "【客户查询】视图管理"
                    Fn = "KhcxList.Txt"
                Case "【图表查询】视图管理"
                    Fn = "TbcxList.Txt"
            End Select

            Fscontent = FileSys.ReadAllText(ProjectPath + "Net\" & Fn)
            Fscontent = EncryptFunction.DecryptText(Fscontent, "YOUR_KEY_1", "YOUR_KEY_2")
            ' MailStr supplies the text of the entry at the selected index. The leading carriage
            ' return is removed with it, so no empty line remains.
            Fscontent = Fscontent.Replace(ControlChars.Cr & Functions.Execute("MailStr", e.Form.Controls("ListBox1").SelectedIndex, Fn), "")
            Fscontent = EncryptFunction.EncryptText(Fscontent, "YOUR_KEY_1", "YOUR_KEY_2")
            FileSys.WriteAllText(ProjectPath + "Net\" & Fn, Fscontent, False)

            e.Form.Controls("ListBox1").Combolist = Functions.Execute("MailList", Fn)
        End If
    End Sub

    Public Sub CheckedChanged_e403124d(ByVal e As Foxtable.ControlEventArgs)

        Dim F1 As Foxtable.Row
        ' Checking disables both group boxes and moves focus to TextBox1. Unchecking re-enables
        ' them and moves focus to TextBox7.
        If e.Sender.Checked Then
            e.Form.Controls("GroupBox2").Enabled = False
            e.Form.Controls("GroupBox3").Enabled = False
            F1 = Tables("_录入").Current
            e.Form.Controls("TextBox1").Select()
        Else
            e.Form.Controls("GroupBox2").Enabled = True
            e.Form.Controls("GroupBox3").Enabled = True
            e.Form.Controls("TextBox7").Select()
        End If

    End Sub

    ''' <summary>
    ''' Makes sure 主窗口_Table2 has a row for the current entry's section, identified by 版面叠次, 叠次名称
    ''' and 版别. It copies the section fields into that row, saves it, and moves the table to it.
    ''' </summary>
    Public Sub Enter_e403124d(ByVal e As Foxtable.ControlEventArgs)
        Dim S As String
        Dim DR As Foxtable.DataRow
        Dim R As Foxtable.Row = Tables("_录入").Current

        S = "版面叠次,叠次名称,版别"
        Dim Ft As String = Nothing

        For Each N As String In S.Split(",")
            ' An empty key value matches both '' and NULL, so a section stored either way is
            ' found.
            If R(N) = "" Then
                Ft = Ft & " and (" & N & "='' or " & N & " is null)"
            Else
                Ft = Ft & " and " & N & "='" & QuoteText(Convert.ToString(R(N))) & "'"
            End If
        Next

        ' Remove(0, 5) drops the leading " and ". If no row is found, a new one is added and
        ' filled.
        DR = DataTables("主窗口_Table2").Find(Ft.Remove(0, 5), "", 0)
        If DR Is Nothing Then DR = DataTables("主窗口_Table2").AddNew(1)
        S = "版面叠次,叠次名称,报型,版面名称,版面通称,是否地区版,纸质,版别"
        For Each N As String In S.Split(",")
            DR(N) = R(N)
        Next N

        ' The row is saved right away so it exists in the database before the grid is positioned
        ' on it.
        DR.DataTable.Save()
        Dim Nn As Integer = Tables("主窗口_Table2").FindRow(DR)
        ' FindRow gives a negative number when the row is not among the table's visible rows, and
        ' the position is then left as it was.
        If Nn >= 0 Then
            Tables("主窗口_Table2").Position = Nn
        End If

    End Sub

    ''' <summary>
    ''' Doubles single quotes for use inside SQL literals, e.g. "a'b" becomes "a''b". Nothing
    ''' becomes "".
    ''' </summary>
    Private Function QuoteText(ByVal v As String) As String
        If v Is Nothing Then Return ""
        Return v.Replace("'", "''")
    End Function

End Module
