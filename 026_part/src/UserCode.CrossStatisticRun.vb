Option Compare Text
Imports Foxtable
Partial Public Module UserCode
    ''' <summary>
    ''' Checks the three setting tables and limits the number of distinct vertical groups. The
    ''' settings are then serialized into one string. If Button1 has focus the statistic runs; if
    ''' Button4 has focus it is saved under a name.
    ''' </summary>
    Public Sub Click_de795440(ByVal e As Foxtable.ControlEventArgs) '自定义统计 记录统计项目
        For I As Integer = 1 To 3 '水平分组 垂直分组 统计项目 的删除和排序工作
            Dim DTb As Table = GlobalProperties.Tables("交叉统计_Table" & I.ToString)
            ' Rows with an empty field name are removed. 序号 is renumbered from 1 by position, and
            ' sorting on it fixes that order.
            DTb.DataTable.DeleteFor("[A]='' or [A] Is Null")  '删除空行
            For Each Row As Row In DTb.Rows '重编序号
                Row("序号") = Row.Index + 1
            Next

            DTb.Sort = "序号"
        Next

        If GlobalProperties.Tables("交叉统计_Table1").Rows.Count = 0 Or GlobalProperties.Tables("交叉统计_Table2").Rows.Count = 0 Or _
            GlobalProperties.Tables("交叉统计_Table3").Rows.Count = 0 Then
            MessageBox.Show("请先设置正确的统计项目! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' No field may appear in both the horizontal grouping (Table1) and the vertical grouping
        ' (Table2).
        Dim LieList As List(Of String) = GlobalProperties.Tables("交叉统计_Table2").DataTable.GetUniqueValues("", "A")
        For Each Row As Foxtable.Row In GlobalProperties.Tables("交叉统计_Table1").Rows
            If LieList.Contains(Row("A")) Then '水平分组和垂直分组都要用到的情况
                MessageBox.Show("水平分组和垂直分组中不允许有相同的项目字段! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        Next

        Dim Sql As String '用来一次性找出满足统计条件的相关不同项目过滤出来
        Dim strWhere As String = e.Form.Controls("TextBox1").Value  '外部传进统计设置窗口的设置条件
        If strWhere = "" Then
            strWhere = GlobalProperties.Vars.Var("Rqqx") & " and " & GlobalProperties.Vars.Var("Mtqx") & " and " & GlobalProperties.Vars.Var("Hyqx") & " and " & GlobalProperties.Vars.Var("Bmqx")
        Else
            ' A user condition is parenthesized and joined with the four permission variables.
            ' Only this combined condition is checked by the SQL function, and "NO" stops here.
            strWhere = "(" & strWhere & ") and " & GlobalProperties.Vars.Var("Rqqx") & " and " & GlobalProperties.Vars.Var("Mtqx") & " and " & GlobalProperties.Vars.Var("Hyqx") & " and " & GlobalProperties.Vars.Var("Bmqx")
            If (GlobalProperties.Functions.Execute("SQL", strWhere) = "NO") Then
                Exit Sub
            End If
        End If

        For Each Row As Foxtable.Row In GlobalProperties.Tables("交叉统计_Table2").Rows '如果日期在里面
            ' The date grouping in C replaces the field with datepart on 日期. "日" or an empty value
            ' uses field A as is. For example, rows 年 and 媒体名称 give "datepart(year,日期) as 年,媒体名称".
            If Row("C") = "年" Then '年
                Sql = Sql & ",datepart(year,日期) as 年"
            ElseIf Row("C") = "季" Then '季
                Sql = Sql & ",datepart(quarter,日期) as 季"
            ElseIf Row("C") = "月" Then '月
                Sql = Sql & ",datepart(month,日期) as 月"
            ElseIf Row("C") = "周" Then '周
                Sql = Sql & ",datepart(week,日期) as 周"
            Else '普通字段
                Sql = Sql & "," & Row("A")
            End If
        Next

        Sql = "select distinct " & Sql.Trim(","c) & " from ys_广告数据 where " & strWhere
        Dim DT As Foxtable.DataTable = GlobalProperties.Functions.Execute("Data", Sql)
        ' More than 55 distinct vertical combinations stops the run.
        If DT.DataRows.Count > 55 Then
            MessageBox.Show("垂直分组的项目数已经超过了55个, 这样的统计结果将很难阅读! 请重新设置垂直分组列, 或者加上适当的统计条件! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Sql = ""
        For I As Integer = 1 To 3
            Dim DTb As Table = GlobalProperties.Tables("交叉统计_Table" & I.ToString)
            For Each Row As Foxtable.Row In DTb.Rows
                ' Each row is written as "A;B;C" and rows are joined with |. Each table ends with
                ' ㄉ, so tables 1 to 3 land in fields 1 to 3.
                Sql = Sql & Row("A") & ";" & Row("B") & ";" & Row("C") & "|"
            Next
            Sql = Sql.Trim("|"c) & "ㄉ"
        Next
        ' Fields 4 to 15 follow in a fixed order: TextBox1, CheckBox1 to 3, TextBox4, CheckBox4,
        ' TextBox5, CheckBox5 to 7, NumericComboBox1 and TextBox2. The loader in
        ' AfterLoad_1c9271df reads the same positions.
        Sql = Sql & e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("CheckBox1").Checked & "ㄉ" & e.Form.Controls("CheckBox2").Checked & "ㄉ" & e.Form.Controls("CheckBox3").Checked & "ㄉ" & e.Form.Controls("TextBox4").Value & "ㄉ" & e.Form.Controls("CheckBox4").Checked & "ㄉ" & _
        e.Form.Controls("TextBox5").Value & "ㄉ" & e.Form.Controls("CheckBox5").Checked & "ㄉ" & e.Form.Controls("CheckBox6").Checked & "ㄉ" & e.Form.Controls("CheckBox7").Checked & "ㄉ" & e.Form.Controls("NumericComboBox1").Value & "ㄉ" & e.Form.Controls("TextBox2").Value
        ' The name goes first as field 0. The _查询 I2 value follows after §, and the loader splits
        ' on § first.
        Sql = e.Form.Controls("TextBox3").Value & "ㄉ" & Sql & "§" & GlobalProperties.Tables("_查询")(0, "I2")
        Dim tjly As String = ProjectConfig.GetConfigValue("tjly", "")

        If e.Form.Controls("Button1").Focused Then
            GlobalProperties.Functions.Execute("Tj_jc", Sql)
            Dim F As Foxtable.WinForm.Form = GlobalProperties.Forms("输出")
            ' 明细 results go to tab 3 of 查询窗口. Otherwise tab 0 of 输出 is shown with a caption.
            If tjly = "明细" Then
                F = GlobalProperties.Forms("查询窗口")
                F.Controls("TabControl1").TabPages(3).Enabled = True
                F.Controls("TabControl1").SelectedIndex = 3
            Else
                F.Controls("TabControl1").SelectedIndex = 0
                F.Controls("Label16").Text = "【自定义交叉统计结果】"
                F.Controls("TabControl1").Visible = True
            End If
            GlobalProperties.Functions.Execute("Menu_PT")
            GlobalProperties.Functions.Execute("Menu_Cx")
        End If

        If e.Form.Controls("Button4").Focused Then
            If e.Form.Controls("TextBox3").Value = "" Then
                MessageBox.Show("为保证管理有序, 请给当前的统计项目设置一个不重复的名称! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim Node As Foxtable.WinForm.TreeNode
            ' When adding, names are compared under the selected node. When editing, they are
            ' compared among its siblings under its parent.
            If tjly = "新增" Then
                Node = GlobalProperties.Forms("输出").Controls("TreeView1").SelectedNode
            Else
                Node = GlobalProperties.Forms("输出").Controls("TreeView1").SelectedNode.ParentNode
            End If

            For Each C As Foxtable.WinForm.TreeNode In Node.Nodes
                ' When adding, any equal name fails. When editing, an equal name fails only if it
                ' differs from the selected node's own text, so an item can be saved under its
                ' current name.
                If C.Text = e.Form.Controls("TextBox3").Value AndAlso (tjly = "新增" Or GlobalProperties.Forms("输出").Controls("TreeView1").SelectedNode.Text <> e.Form.Controls("TextBox3").Value) Then
                    MessageBox.Show("保存的项目名称不能与现有的重复, 请重新设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Next

            GlobalProperties.Functions.Execute("MailEdit", "JctjList.Txt", Sql, e.Form.Controls("TextBox3").Value)
            ' The tjly setting is overwritten with the serialized string, so the next load parses
            ' it.
            ProjectConfig.SaveConfigValue("tjly", Sql)
            MessageBox.Show("当前设置保存成功! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If

    End Sub
    Public Sub Click_dfd6f352(ByVal e As Foxtable.ControlEventArgs) '统计报表
        Dim startDate As String = e.Form.Controls("DateTimePicker1").Value
        Dim endDate As String = e.Form.Controls("DateTimePicker2").Value
        ' Both dates are required, as text.
        If startDate = "" Or endDate = "" Then
            MessageBox.Show("统计报表必须输入起止日期! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        RibbonMenu.StatusBar.Message1 = "系统正在编译代码...".PadLeft(30)
        Application.DoEvents()
        Dim CodeAllString As String = GlobalProperties.FileSys.ReadAllText(GlobalProperties.ProjectPath & "ReportCode.txt", System.Text.Encoding.Default)
        Dim Code As String() = CodeAllString.Split("§"c)
        ' The third §-separated segment of ReportCode.txt is compiled as a temporary function Zdy,
        ' run, then removed. A file with fewer than three segments throws here.
        GlobalProperties.Functions.Add("Zdy", Code(2))
        GlobalProperties.Functions.Complie()
        GlobalProperties.Functions.Execute("Zdy")
        GlobalProperties.Functions.Remove("Zdy")
        RibbonMenu.StatusBar.Reset()
    End Sub
    Public Sub Click_dff648ef(ByVal e As Foxtable.ControlEventArgs) '修改资料 保存修改
        ' A current row is required. The nine fields are written to it, then copied to the first
        ' row of 修改资料_Table1, which is saved.
        Dim Row As Foxtable.Row = GlobalProperties.Tables("品牌管理_Table1").Current
        Row("客户全称") = e.Form.Controls("TextBox1").Value
        Row("详细地址") = e.Form.Controls("TextBox2").Value
        Row("邮政编码") = e.Form.Controls("TextBox3").Value
        Row("联系人") = e.Form.Controls("TextBox4").Value
        Row("职务") = e.Form.Controls("TextBox5").Value
        Row("联系电话") = e.Form.Controls("TextBox6").Value
        Row("传真电话") = e.Form.Controls("TextBox7").Value
        Row("网站地址") = e.Form.Controls("TextBox8").Value
        Row("电子邮件") = e.Form.Controls("TextBox9").Value

        Dim Row2 As Foxtable.DataRow = GlobalProperties.DataTables("修改资料_Table1").DataRows(0)
        Dim Zds() As String = {"客户全称", "详细地址", "邮政编码", "联系人", "职务", "联系电话", "传真电话", "网站地址", "电子邮件"}
        For Each Zd As String In Zds
            Row2(Zd) = Row(Zd) '传回到后台数据表
        Next
        GlobalProperties.DataTables("修改资料_Table1").Save()   '立刻保存
        e.Form.Close()
    End Sub
    Public Sub CheckedChanged_e0482f83(ByVal e As Foxtable.ControlEventArgs) '录入页面 勾选纸张选中状态变化
        Dim Row As Row = GlobalProperties.Tables("_录入").Current
        If Not Row Is Nothing Then
            ' Checked means 铜版纸 and unchecked means 新闻纸. Nothing changes when there is no current
            ' row.
            If e.Sender.Checked = False Then
                Row("纸质") = "新闻纸"
            Else
                Row("纸质") = "铜版纸"
            End If
        End If
    End Sub

    Public Sub KeyDown_e0482f83(ByVal e As Foxtable.ControlKeyEventArgs) '录入页面按键
        If e.KeyCode = Keys.Up Then '按上键 跳到前一个控件
            ' The Up key moves focus back to CheckBox1.
            e.Form.Controls("CheckBox1").Select()
        End If
    End Sub

    Public Sub Click_e07427c5(ByVal e As Foxtable.ControlEventArgs)  '关闭窗口
        e.Form.Close()
    End Sub
End Module
