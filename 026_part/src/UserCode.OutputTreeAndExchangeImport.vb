Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' Renames departments in bulk. The text in TextBox4 is used as the SQL WHERE condition, first
    ''' on ys_广告数据 and then on ys_品牌部门. The second table is matched through an EXISTS on 品牌, 一级行业,
    ''' 二级行业 and 来源地. An empty condition or a cancelled prompt changes nothing.
    ''' </summary>
    Public Sub Click_d9b58320(ByVal e As Foxtable.ControlEventArgs)

        Dim str1 As String
        Dim str2 As String
        Dim str3 As String
        str1 = e.Form.Controls("TextBox4").Value
        If str1 <> "" Then
            If MessageBox.Show("对于历史数据中所有符合条件的记录, 系统将把其部门信息全部更新为当前名称! 确认吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                RibbonMenu.StatusBar.Message2 = "正在更新历史数据, 请稍候...".PadLeft(30)
                ' DoEvents lets the status bar message paint before the two updates block the
                ' form.
                Application.DoEvents()

                ' With CheckBox1 checked, rows whose ID is 1 are left out; Click_4256e7be uses
                ' that value as its mark. The parentheses keep any OR in the typed condition
                ' inside the exclusion.
                If e.Form.Controls("CheckBox1").Checked Then
                    str1 = "(" & str1 & ") and ID<>1"
                End If
                ' Single quotes are doubled so each value stays inside its SQL literal. Prefixing
                ' "" turns an empty control value into an empty string.
                str3 = "来源地='" & ("" & e.Form.Controls("ComboBox1").Value).Replace("'", "''") & "',一级部门='" & ("" & e.Form.Controls("TextBox1").Value).Replace("'", "''") & "',二级部门='" & ("" & e.Form.Controls("TextBox2").Value).Replace("'", "''") & "',三级部门='" & ("" & e.Form.Controls("TextBox3").Value).Replace("'", "''") & "'"
                str2 = "update ys_广告数据 set " & str3 & " where " & str1
                Functions.Execute("Command", str2)
                str2 = "update ys_品牌部门 set " & str3 & " where exists (select * from ys_广告数据 where (" & str1 & ") and ys_广告数据.品牌=ys_品牌部门.品牌 and ys_广告数据.一级行业=ys_品牌部门.一级行业 and ys_广告数据.二级行业=ys_品牌部门.二级行业 and ys_广告数据.来源地=ys_品牌部门.来源地)"
                Functions.Execute("Command", str2)
                RibbonMenu.StatusBar.Reset()
                MessageBox.Show("[广告历史数据] 及 [品牌部门关联数据] 已经全部更新完毕! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

    End Sub

    Public Sub Click_d9d84aed(ByVal e As Foxtable.ControlEventArgs)

        Forms("占版调整").Open()
    End Sub

    Public Sub Click_da0c5a1b(ByVal e As Foxtable.ControlEventArgs)


        ' Runs Button1's click handler, so both buttons do the same thing.
        e.Form.Controls("Button1").PerformClick()

    End Sub

    Public Sub Click_da7edb44(ByVal e As Foxtable.ControlEventArgs)

        Dim c As Foxtable.WinForm.Chart



        ' ToChartWH runs before Chart2 is read and printed.
        Functions.Execute("ToChartWH")
        c = e.Form.Controls("Chart2")
        c.Print(False, True)

    End Sub

    Public Sub Click_dadc98e7(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()
    End Sub

    Public Sub TextChanged_db3e6059(ByVal e As Foxtable.ControlEventArgs)


        ' The Text of both objects held in Vars s1 and s2 follows the sender's text.
        Vars("s1").Text = e.Sender.Text
        Vars("s2").Text = e.Sender.Text

    End Sub

    Public Sub Click_db513356(ByVal e As Foxtable.ControlEventArgs)


        ' Moves the current row of _录入 back by one.
        Tables("_录入").Position -= 1

    End Sub

    Public Sub Click_db8a21b1(ByVal e As Foxtable.ControlEventArgs)


        ' YN1 tells the view manager's save handler which file to write; this value sends the save
        ' to SjlrList.Txt.
        Vars("YN1") = "【数据录入】视图管理"
        Forms("交流管理窗口").Open()

    End Sub

    ''' <summary>
    ''' Clears the tree and rebuilds it. The first three groups get their children from saved list
    ''' files split on carriage return. The last two groups have fixed children.
    ''' </summary>
    Public Sub Click_dbd4b1bb(ByVal e As Foxtable.ControlEventArgs)

        Dim gsNode As Foxtable.WinForm.TreeNode
        Dim fzNode As Foxtable.WinForm.TreeNode
        Dim jcNode As Foxtable.WinForm.TreeNode
        Dim xlNode As Foxtable.WinForm.TreeNode
        Dim khNode As Foxtable.WinForm.TreeNode
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim p1() As String
        Dim p2() As String
        Dim p3() As String


        With CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
            .Nodes.Clear()
            fzNode = .Nodes.Add("fz", "分组统计", "MergeMode.ico")
            p1 = Functions.Execute("MailList", "FztjList.Txt").Split(ControlChars.Cr)
            ' Split returns at least one element, so this test passes for any returned string.
            If p1.Length > 0 Then
                ' Element 0 is skipped, so only later lines become nodes. The keys are the prefix
                ' plus the index, e.g. "fz1", "fz2".
                For i1 = 1 To p1.Length - 1
                    fzNode.Nodes.Add("fz" & i1, p1(i1), "DataType.ico")
                Next
            End If
            jcNode = .Nodes.Add("jc", "交叉统计", "CrossTable.ico")
            p2 = Functions.Execute("MailList", "jctjList.Txt").Split(ControlChars.Cr)
            If p2.Length > 0 Then
                For i2 = 1 To p2.Length - 1
                    jcNode.Nodes.Add("jc" & i2, p2(i2), "DataType.ico")
                Next
            End If
            xlNode = .Nodes.Add("xl", "时间序列统计", "Chart.ico")
            p3 = Functions.Execute("MailList", "xltjList.Txt").Split(ControlChars.Cr)
            If p3.Length > 0 Then
                For i3 = 1 To p3.Length - 1
                    xlNode.Nodes.Add("xl" & i3, p3(i3), "DataType.ico")
                Next
            End If
            khNode = .Nodes.Add("kh", "客户流向统计", "Users.ico")
            khNode.Nodes.Add("kh0", "客户统计设置", "ToolBox.ico")
            khNode.Nodes.Add("kh1", "客户开发统计", "DataType.ico")
            khNode.Nodes.Add("kh2", "客户管理统计", "DataType.ico")
            gsNode = .Nodes.Add("gs", "常用格式报表", "Report.ico")
            gsNode.Nodes.Add("gs0", "统计区间设置", "ToolBox.ico")
            gsNode.Nodes.Add("gs1", "月度总体走势", "DataType.ico")
            gsNode.Nodes.Add("gs2", "地区广告占版率", "DataType.ico")
            gsNode.Nodes.Add("gs3", "媒体广告占版率", "DataType.ico")
            gsNode.Nodes.Add("gs4", "媒体不同叠次广告占版率", "DataType.ico")
            gsNode.Nodes.Add("gs5", "地区广告总量", "DataType.ico")
            gsNode.Nodes.Add("gs6", "媒体广告总量", "DataType.ico")
            gsNode.Nodes.Add("gs7", "行业广告总量", "DataType.ico")
            gsNode.Nodes.Add("gs8", "行业广告投放媒体", "DataType.ico")
            gsNode.Nodes.Add("gs9", "媒体内部行业构成", "DataType.ico")
            gsNode.Nodes.Add("gs10", "重点客户投放媒体统计", "DataType.ico")
        End With

    End Sub

    ''' <summary>
    ''' Imports three tables from the Excel file named in TextBox1. In overwrite mode the date range
    ''' is deleted first. Afterwards, ad rows in that range that have no media name or a
    ''' non-positive or missing price are removed.
    ''' </summary>
    Public Sub Click_dd3f55c0(ByVal e As Foxtable.ControlEventArgs)

        Dim d1 As String
        Dim d2 As String
        Dim fileName As String
        Dim tableNames() As String
        Dim t1 As String
        Dim t2 As String
        Dim cc As Col

        d1 = e.Form.Controls("DateTimePicker1").Value
        d2 = e.Form.Controls("DateTimePicker2").Value
        fileName = e.Form.Controls("TextBox1").Value
        tableNames = New String() {"YS_叠版数据", "YS_版面数据", "YS_广告数据"}

        If e.Form.Controls("RadioButton2").Checked Then
            If MessageBox.Show("覆盖方式是将数据库中相同日期的数据先删除再追加. 确认吗?", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                For Each t1 In tableNames
                    ' The picker values go in as text, and both ends of the range are included.
                    Functions.Execute("Command", "delete from " & t1 & " where 日期>='" & d1 & "' and 日期<='" & d2 & "'")
                Next
            Else
                ' Cancelling the prompt skips the whole import.
                Exit Sub
            End If
        End If

        For Each t2 In tableNames
            t1 = ""
            ' The condition "1=2" loads no rows, only the target table's columns, so the column
            ' list below matches that table.
            Tables("交流数据导入_Table1").Fill("select * from " & t2 & " where 1=2", "监测数据库", False)
            For Each cc In Tables("交流数据导入_Table1").Cols
                ' Columns whose names contain 备注 or ID are left out, and captions are collected
                ' rather than names.
                If cc.Name.Contains("备注") = False And cc.Name.Contains("ID") = False Then
                    t1 = t1 & "," & cc.Caption
                End If
            Next
            ' Chr(44) is the comma, so the leading comma is dropped: ",日期,品牌" becomes "日期,品牌".
            t1 = t1.Trim(Chr(44))
            Functions.Execute("FromExcel", fileName, t2, DataTables("交流数据导入_Table1"), t1)
        Next

        Functions.Execute("Command", "delete from YS_广告数据 where 日期>='" & d1 & "' and 日期<='" & d2 & "' and (媒体名称='' or 媒体名称 is null or 刊例费用 <=0 or 刊例费用 is null)")

    End Sub

    ''' <summary>
    ''' Fills the form from the row held in Vars r, so r must be set before this form opens.
    ''' </summary>
    Public Sub AfterLoad_dd8f1428(ByVal e As Foxtable.FormEventArgs)

        Dim dt1 As Foxtable.DataTable
        Dim s1 As String


        s1 = "Select distinct 报型 from 采集_报型种类 where 1=1"
        Functions.Execute("Query", s1, "报型")
        e.Form.Controls("ComboBox1").ComboList = Vars("List")
        e.Form.Controls("ComboBox1").Value = Vars("r")("报型")
        e.Form.Controls("NumericComboBox1").Value = Vars("r")("高")
        e.Form.Controls("NumericComboBox2").Value = Vars("r")("宽")
        dt1 = CurrentTable.DataTable
        ' The combo box accepts no more characters than the 报型 column of the current table allows.
        e.Form.Controls("ComboBox1").MaxLength = dt1.DataCols("报型").MaxLength

    End Sub

    Public Sub CheckedChanged_ddfcb71a(ByVal e As Foxtable.ControlEventArgs)


        ' Data labels on both objects follow the check box.
        Vars("s1").DataLabelVisible = e.Sender.Checked
        Vars("s2").DataLabelVisible = e.Sender.Checked

    End Sub

    Public Sub KeyDown_de512548(ByVal e As Foxtable.ControlKeyEventArgs)


        ' The Up arrow moves focus back to NumericComboBox1.
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("NumericComboBox1").Select()
        End If

    End Sub

End Module
