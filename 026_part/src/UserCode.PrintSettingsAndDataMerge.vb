Option Compare Text
Imports Foxtable

Partial Public Module UserCode


#Region "窗口代码区"

#Region "Click_7fb18f8b"

    ''' <summary>
    ''' 按钮["button2"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_7fb18f8b(ByVal e As Foxtable.ControlEventArgs)
        ' Each listed paper name maps to a fixed code. 自定义 maps to 0, and any other value also
        ' leaves 0 as the Integer default.
        Dim iPaperCode As Integer

        Select Case e.Form.Controls("ComboBox1").Value
            Case "A2"
                iPaperCode = 66
            Case "A3"
                iPaperCode = 8
            Case "A4"
                iPaperCode = 9
            Case "A5"
                iPaperCode = 11
            Case "B4"
                iPaperCode = 12
            Case "B5"
                iPaperCode = 13
            Case "自定义"
                iPaperCode = 0
        End Select

        Dim Path As String = ProjectPath + "Net\PageSetup.Txt" '保存参数文件位置
        ' Entries 0–7 are overwritten, so the file must already hold at least eight entries.
        ' Entries 1–7 get a leading vbLf and are joined with vbCr, so each line is written back
        ' ending in CR LF. Entries from 8 on are written back exactly as read.
        Dim str() As String = FileSys.ReadAllText(Path).Split(vbCrLf)
        str(0) = "纸张=" & iPaperCode
        str(1) = vbLf + "宽度=" & CDbl(e.Form.Controls("NumericComboBox1").Value)
        str(2) = vbLf + "高度=" & CDbl(e.Form.Controls("NumericComboBox2").Value)
        ' Written as True or False from the landscape radio button.
        str(3) = vbLf + "横向打印=" & e.Form.Controls("RadioButton2").Checked
        str(4) = vbLf + "左边距=" & CDbl(e.Form.Controls("NumericComboBox3").Value)
        str(5) = vbLf + "右边距=" & CDbl(e.Form.Controls("NumericComboBox4").Value)
        str(6) = vbLf + "上边距=" & CDbl(e.Form.Controls("NumericComboBox5").Value)
        str(7) = vbLf + "下边距=" & CDbl(e.Form.Controls("NumericComboBox6").Value)
        FileSys.WriteAllText(Path, String.Join(vbCr, str), False)
        e.Form.Close()
    End Sub

#End Region

#Region "Click_7fcd5573"

    ''' <summary>
    ''' 按钮["创建审核按钮列"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_7fcd5573(ByVal e As Foxtable.ControlEventArgs)
        ' Pending edits are saved first, because the following fill replaces the grid contents.
        If DataTables.Item("编辑审核主窗口_Table1").HasChanges Then
            DataTables.Item("编辑审核主窗口_Table1").Save()
        End If

        ' The 1=2 condition loads the column layout with no rows, giving an empty grid before the
        ' button column is rebuilt.
        Tables("编辑审核主窗口_Table1").Fill("select * from ys_广告数据 where 1=2", "监测数据库", False)
        Functions.Execute("Menu_SH")   '创建新的审核按钮列
        e.Form.Controls("SplitContainer2").Visible = False
        e.Form.Controls("Panel2").Visible = True
        e.Form.Controls("Panel3").Visible = False
    End Sub

#End Region

#Region "ValueChanged_8011508b"

    ''' <summary>
    ''' 控件["NumericComboBox1"]的ValueChanged事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub ValueChanged_8011508b(ByVal e As Foxtable.ControlEventArgs)

        ' The chart is redrawn only when the output table has rows to plot.
        If Tables.Item("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

#End Region

#Region "TextChanged_80507d5a"

    ''' <summary>
    ''' 控件["TextBox1"]的TextChanged事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub TextChanged_80507d5a(ByVal e As Foxtable.ControlEventArgs)

        Functions.Execute("Filter", Tables.Item("选择维护窗口_Table1"), e.Form.Controls("TextBox1").Text)
    End Sub

#End Region

#Region "KeyDown_80507d5a"

    ''' <summary>
    ''' 控件["TextBox1"]的KeyDown事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub KeyDown_80507d5a(ByVal e As Foxtable.ControlKeyEventArgs)
        If (e.KeyCode = Keys.Down Or e.KeyCode = Keys.Return) And Tables.Item("选择维护窗口_Table1").Rows.Count > 0 Then
            e.Form.Controls.Item("Table1").Select()
        End If
    End Sub

#End Region

#Region "CheckedChanged_81a3c78a"

    ''' <summary>
    ''' 控件["RadioButton2"]的CheckedChanged事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub CheckedChanged_81a3c78a(ByVal e As Foxtable.ControlEventArgs)

        If Tables.Item("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

#End Region

#Region "Click_81c51af9"

    ''' <summary>
    ''' 按钮["Button3"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_81c51af9(ByVal e As Foxtable.ControlEventArgs)
        ' Undoes any edits the form made to the shared row before closing.
        Vars("r").DataRow.RejectChanges()
        e.Form.Close()
    End Sub

#End Region

#Region "Click_83b7bec6"

    ''' <summary>
    ''' 按钮["Button1"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_83b7bec6(ByVal e As Foxtable.ControlEventArgs)
        DataTables.Item("叠版数据窗口_Table1").Save()
        ' Runs Button3's Click handler after the save, as if the user had clicked it.
        e.Form.Controls("Button3").PerformClick()
    End Sub

#End Region

#Region "Click_84906c32"

    ''' <summary>
    ''' 按钮["ImageButton6"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_84906c32(ByVal e As Foxtable.ControlEventArgs)
        Forms.Item("图表数据格式").Open()
    End Sub

#End Region

#Region "ValueChanged_8536257d"

    ''' <summary>
    ''' 控件["查询_下拉框3"]的ValueChanged事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub ValueChanged_8536257d(ByVal e As Foxtable.ControlEventArgs)
        Dim SQL As String

        ' Lists media whose price system covers the chosen date (起 ≤ date ≤ 止). The result is
        ' further limited by the SQL condition held in Vars("Mtqx").
        SQL = "Select distinct 媒体名称 from 采集_价格体系 where 起<='" & e.Sender.Value & "' and 止>='" & e.Sender.Value & _
                "' and " & Vars("Mtqx")

        Functions.Execute("Query", SQL, "媒体名称")
        e.Form.Controls("ComboBox1").ComboList = Vars("List")
    End Sub

#End Region

#Region "Click_86a7803a"

    ''' <summary>
    ''' 按钮["Button1"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_86a7803a(ByVal e As Foxtable.ControlEventArgs)
        Dim TJ, Sql As String
        Dim Dt As Foxtable.DataTable

        TJ = e.Form.Controls("TextBox1").Value

        If TJ = "" Then
            MessageBox.Show("请先设置合并条件! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' A result of "NO" from the SQL function aborts the merge.
        If Functions.Execute("SQL", TJ) = "NO" Then
            Exit Sub
        End If

        ' The user condition is parenthesised so that any OR inside it cannot escape the four Vars
        ' conditions appended after it.
        TJ = "(" & TJ & ") and " & Vars("Rqqx") & " and " & Vars("Mtqx") & " and " & Vars("Hyqx") & " and " & Vars("Bmqx")

        Dt = Functions.Execute("Data", "select count(*) as A from ys_广告数据 where " & TJ)

        ' The row count is checked before loading anything. Zero rows stops with a message.
        If Dt.DataRows(0).Item("A") = 0 Then
            MessageBox.Show("系统没有查询到符合条件的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Exactly 5000 rows is still allowed; only more than 5000 is refused.
        If Dt.DataRows(0).Item("A") > 5000 Then
            MessageBox.Show("您要合并的明细数据已经超过了5000条! 这是不允许的, 请按确定键退出! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Sql = "select 版面叠次,叠次名称,报型,版面名称,版面通称,版别,广告类型,计价版位,发布形式,品牌,一级行业,二级行业,三级行业,广告主,商品名称," & _
              "来源地,套色,规格,高,宽,价格系数,广告条数,关联信息,主题词,原稿图片,代理机构,一级部门,二级部门,三级部门,人员,ID from ys_广告数据 where " _
              + TJ + " order by [_identify]"
        Tables.Item("数据合并_Table1").Fill(Sql, "监测数据库", True)
    End Sub

#End Region

#Region "Click_87dc754b"

    ''' <summary>
    ''' 按钮["向下"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_87dc754b(ByVal e As Foxtable.ControlEventArgs)
        Tables.Item("_录入").Position += 1
    End Sub

#End Region

#Region "ValueChanged_886bb1b1"

    ''' <summary>
    ''' 控件["查询_下拉框2"]的ValueChanged事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub ValueChanged_886bb1b1(ByVal e As Foxtable.ControlEventArgs)

        ' Rebuilds CheckedComboBox1's choices without the value just picked here. For example,
        ' items A, B and C with B chosen build "|A|C", which is trimmed to "A|C". The list is
        ' built from the current items, so a value removed earlier does not come back.
        Dim Out As String = ""

        Dim Vals As String = e.Sender.Value

        If Vals <> "" Then
            With CType(e.Form.Controls("CheckedComboBox1"), Foxtable.WinForm.CheckedComboBox)
                For i As Integer = 0 To .Items.Count - 1
                    If .Items(i) <> Vals Then
                        Out = Out + "|" & .Items(i)
                    End If
                Next
                e.Form.Controls("CheckedComboBox1").ComboList = Out.Trim("|")
            End With
        End If

        If Tables.Item("输出_Table1").Rows.Count > 0 Then
            Functions.Execute("ToChart")
        End If
    End Sub

#End Region

#Region "AfterLoad_88c7e31c"

    ''' <summary>
    ''' 窗体["选择图表格式"]的AfterLoad事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub AfterLoad_88c7e31c(ByVal e As Foxtable.FormEventArgs)
        Dim Path As String = ProjectPath + "Net\PageSetup.Txt" '保存参数文件位置
        ' Entries 8–18 of the setup file hold the chart settings. Each value is the text after the
        ' first '=', which also drops any line feed left in front of the key.
        Dim str() As String = FileSys.ReadAllText(Path).Split(vbCrLf)

        e.Form.Controls("TextBox1").Value = str(8).Substring(str(8).IndexOf("=") + 1)  '图表标题内容
        Dim CSTZ As String = str(9).Substring(str(9).IndexOf("=") + 1)  '图表标题字体设置 宋体,28,1
        ' A font setting has the form name,size,style, with the style read as a FontStyle number.
        ' For example, 宋体,28,1 gives a 28-point font with style 1, which is Bold. An empty setting
        ' keeps the control's current font.
        If CSTZ <> "" Then
            Dim arrZTXX() As String = CSTZ.Split(",")
            Dim strZT As String = arrZTXX(0)
            Dim intZTDX As Integer = CType(arrZTXX(1), Integer)
            Dim fntDZTZ As FontStyle = CType(arrZTXX(2), FontStyle)
            e.Form.Controls("TextBox1").Font = New Font(strZT, intZTDX, fntDZTZ)
        End If

        e.Form.Controls("TextBox2").Value = str(10).Substring(str(10).IndexOf("=") + 1)  '审核内容
        e.Form.Controls("TextBox3").Value = str(11).Substring(str(11).IndexOf("=") + 1)  '客户内容
        e.Form.Controls("TextBox4").Value = str(12).Substring(str(12).IndexOf("=") + 1)  '注释内容
        Dim PZTZ As String = str(13).Substring(str(13).IndexOf("=") + 1)  '批注字体设置 宋体,28,1
        If PZTZ <> "" Then
            Dim arrZTXX() As String = PZTZ.Split(",")
            Dim strZT As String = arrZTXX(0)
            Dim intZTDX As Integer = CType(arrZTXX(1), Integer)
            Dim fntDZTZ As FontStyle = CType(arrZTXX(2), FontStyle)
            Dim Ziti As Font = New Font(strZT, intZTDX, fntDZTZ)
            e.Form.Controls("TextBox2").Font = Ziti
            e.Form.Controls("TextBox3").Font = Ziti
            e.Form.Controls("TextBox4").Font = Ziti
        End If
        e.Form.Controls("NumericComboBox1").Value = str(14).Substring(str(14).IndexOf("=") + 1)  '标记线值
        e.Form.Controls("NumericComboBox2").Value = str(15).Substring(str(15).IndexOf("=") + 1)  '标记字值
        ' The stored text is converted to Boolean, so it must read True or False.
        e.Form.Controls("CheckBox1").Checked = str(16).Substring(str(16).IndexOf("=") + 1)  '是否显示时间
        e.Form.Controls("CheckBox2").Checked = str(17).Substring(str(17).IndexOf("=") + 1)  '是否显示媒体名称
        e.Form.Controls("CheckBox3").Checked = str(18).Substring(str(18).IndexOf("=") + 1)  '是否显示行业

    End Sub

#End Region

#Region "Click_893698bc"

    ''' <summary>
    ''' 按钮["Button2"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_893698bc(ByVal e As Foxtable.ControlEventArgs)

        Dim StartDate As String = e.Form.Controls("DateTimePicker1").Value
        Dim EndDate As String = e.Form.Controls("DateTimePicker2").Value
        Dim TJ As String
        Dim Tb As Table

        ' At least one bound is required. Each given bound adds its own inclusive condition on the
        ' date column.
        If StartDate = "" And EndDate = "" Then
            MessageBox.Show("起止日期至少要输入一项! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If StartDate <> "" Then
            TJ = " and date >= '" & StartDate & "'"
        End If

        If EndDate <> "" Then
            TJ = TJ & " and date <= '" & EndDate & "'"
        End If

        Tb = Tables.Item("候选值_Table1")
        ' The grid is saved before the refill so no pending edits are lost.
        Tb.DataTable.Save()

        Tb.Fill("Select * From YS_客户资料 where 客户类型='非代理'" & TJ, "监测数据库", False)

        Tb.SetColVisibleWidth("品牌|150|一级行业|70|二级行业|70|三级行业|70|广告主|158")

        e.Form.Close()

    End Sub

#End Region

#Region "Click_89c11fe3"

    ''' <summary>
    ''' 按钮["清空复选框"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_89c11fe3(ByVal e As Foxtable.ControlEventArgs)
        Dim Node As Foxtable.WinForm.TreeNode
        ' Unchecks each node in the tree's Nodes collection.
        For Each Node In e.Form.Controls("TreeView1").Nodes
            Node.Checked = False
        Next
    End Sub

#End Region

#Region "Click_89d088b2"

    ''' <summary>
    ''' 按钮["行业复选清空"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_89d088b2(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("ComboBox1").Value = Nothing
    End Sub

#End Region

#Region "DoubleClick_89f6212a"

    ''' <summary>
    ''' 表["Table1"]的DoubleClick事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub DoubleClick_89f6212a(ByVal e As Foxtable.ControlEventArgs)
        Dim SeriesName As String = e.Sender.Value

        ' Only a non-empty value opens the series form. Everything up to and including the first
        ' ')' is dropped, so "(1)销售额" becomes 销售额. When there is no ')', IndexOf returns -1, and
        ' the whole text is kept.
        If SeriesName > "" Then
            SeriesName = SeriesName.Substring(SeriesName.IndexOf(")") + 1)
            ' The series key is stored in row 0, column N of _查询 before the series form opens.
            Tables.Item("_查询")(0, "N") = "Z数据系列_" & SeriesName
            Forms.Item("图表数据系列").Open()
        End If

    End Sub

#End Region

#Region "Click_8a105876"

    ''' <summary>
    ''' 按钮["Button4"]的Click事件
    ''' </summary>
    ''' <param name="e">事件参数</param>
    Public Sub Click_8a105876(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

#End Region

#End Region

End Module
