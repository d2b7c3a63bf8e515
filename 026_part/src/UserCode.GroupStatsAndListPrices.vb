Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Every item's check state is inverted, so checked items become unchecked and unchecked items
    ''' become checked.
    ''' </summary>
    Public Sub Click_5c19ceed(ByVal e As Foxtable.ControlEventArgs)
        Dim c = CType(e.Form.Controls("CheckedListBox1"), Foxtable.WinForm.CheckedListBox)
        For i As Integer = 0 To c.Items.Count - 1
            c.SetItemChecked(i, Not c.GetItemChecked(i))
        Next
    End Sub

    Public Sub Click_5c454b4f(ByVal e As Foxtable.ControlEventArgs)
        '增加项目
        Dim tv = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
        tv.Select()
        ' String.Contains is a substring test, so any top-level node name found inside "fz,jc,xl"
        ' passes, not only the three whole names.
        If tv.SelectedNode.Level = 0 And "fz,jc,xl".Contains(tv.SelectedNode.Name) Then
            ' Saving "新增" under the tjly key marks the next statistics form as a new item. The
            ' save handler compares this tag with "新增" to choose which tree node holds the sibling
            ' names.
            ProjectConfig.SaveConfigValue("tjly", "新增")
            Select Case tv.SelectedNode.Name
                Case "fz"
                    Forms("分组统计").Open()
                Case "jc"
                    Forms("交叉统计").Open()
                Case "xl"
                    Forms("序列统计").Open()
            End Select
        Else
            MessageBox.Show("只有【分组统计】,【交叉统计】或【时间序列统计】可以自由增加统计项目, 请先将光标置于相应的节点上! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End If

    End Sub

    Public Sub Click_5c4ebcbd(ByVal e As Foxtable.ControlEventArgs)
        '保存设置
        Dim t As Table
        Dim r As Row
        Dim str As String
        For i As Integer = 1 To 2
            t = Tables("分组统计_Table" & i)
            ' Rows with an empty or null A are deleted before renumbering, so 序号 runs without
            ' gaps. For example, three rows with a blank second row become two rows numbered 1 and
            ' 2.
            t.DataTable.DeleteFor("[A]='' or [A] Is Null")
            For Each r In t.Rows
                r.Item("序号") = r.Index + 1
            Next
            t.Sort = "序号"
        Next
        ' Both tables must still hold at least one row after blank rows are removed, otherwise
        ' nothing is run or saved.
        If Tables("分组统计_Table1").Rows.Count = 0 Or Tables("分组统计_Table2").Rows.Count = 0 Then
            MessageBox.Show("请先设置正确的统计项目! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim sql As String = e.Form.Controls("TextBox1").Value
        If sql <> "" Then
            ' A non-empty TextBox1 is checked by the SQL function first, and a result of "NO"
            ' stops the handler.
            If Functions.Execute("SQL", sql) = "NO" Then Exit Sub
        End If
        For i As Integer = 1 To 2
            t = Tables("分组统计_Table" & i)
            For Each r In t.Rows
                ' Each row becomes "A;B;C|", and the trailing "|" is trimmed before "ㄉ" closes
                ' that table's section. For example, rows (x,y,z) and (p,q,r) give "x;y;z|p;q;r"
                ' followed by "ㄉ".
                str = str & r.Item("A") & ";" & r.Item("B") & ";" & r.Item("C") & "|"
            Next
            str = str.Trim("|") & "ㄉ"
        Next
        ' After the two table sections the settings follow in a fixed order, each separated by
        ' "ㄉ": TextBox1, the six check box states, the number box, then TextBox2.
        str &= e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("CheckBox1").Checked & "ㄉ" & _
        e.Form.Controls("CheckBox2").Checked & "ㄉ" & e.Form.Controls("CheckBox3").Checked & "ㄉ" & _
        e.Form.Controls("CheckBox4").Checked & "ㄉ" & e.Form.Controls("CheckBox5").Checked & "ㄉ" & _
        e.Form.Controls("CheckBox6").Checked & "ㄉ" & e.Form.Controls("NumericComboBox1").Value & "ㄉ" & _
        e.Form.Controls("TextBox2").Value

        ' The item name goes first and the I1 value of the first _查询 row is appended after "§".
        ' The whole string is therefore name ㄉ table1 ㄉ table2 ㄉ settings § I1.
        str = e.Form.Controls("TextBox3").Value & "ㄉ" & str & "§" & Tables("_查询")(0, "I1")
        Dim tag As String = ProjectConfig.GetConfigValue("tjly", "")
        ' The focused button decides the action: Button1 runs the statistics and shows the result,
        ' and Button4 saves the settings under a name. The two checks are independent.
        If e.Form.Controls("Button1").Focused Then
            Functions.Execute("Tj_fz", str)
            Dim f = Forms("输出")
            ' With the tag "明细", results appear on the fourth tab of 查询窗口 instead of the first tab
            ' of 输出.
            If tag = "明细" Then
                f = Forms("查询窗口")
                f.Controls("TabControl1").TabPages(3).Enabled = True
                f.Controls("TabControl1").SelectedIndex = 3
            Else
                f.Controls("TabControl1").SelectedIndex = 0
                f.Controls("Label16").Text = "【自定义分组统计结果】"
                f.Controls("TabControl1").Visible = True
            End If
            Functions.Execute("Menu_PT")
            Functions.Execute("Menu_Cx")
        End If
        If e.Form.Controls("Button4").Focused Then
            If e.Form.Controls("TextBox3").Value = "" Then
                MessageBox.Show("为保证管理有序, 请给当前的统计项目设置一个不重复的名称! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim GroupNode As Foxtable.WinForm.TreeNode
            ' For a new item the selected node is the group itself. When editing, the selected
            ' node is the existing item, so its parent holds the names to compare.
            If tag = "新增" Then
                GroupNode = Forms("输出").Controls("TreeView1").SelectedNode
            Else
                GroupNode = Forms("输出").Controls("TreeView1").SelectedNode.ParentNode
            End If
            For Each tn As Foxtable.WinForm.TreeNode In GroupNode.Nodes
                ' A matching name always blocks a new item. When editing, a match is allowed only
                ' while the item keeps its own current name, so resaving under the same name
                ' succeeds.
                If tn.Text = e.Form.Controls("TextBox3").Value AndAlso (tag = "新增" Or Forms("输出").Controls("TreeView1").SelectedNode.Text <> e.Form.Controls("TextBox3").Value) Then
                    MessageBox.Show("保存的项目名称不能与现有的重复, 请重新设置! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Next
            Functions.Execute("MailEdit", "FztjList.Txt", str, e.Form.Controls("TextBox3").Value)
            ' After a save tjly holds the settings string instead of "新增", so a later save from
            ' this form takes the editing path.
            ProjectConfig.SaveConfigValue("tjly", str)
            MessageBox.Show("当前设置保存成功! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

        End If
    End Sub

    Public Sub Click_5d103fcc(ByVal e As Foxtable.ControlEventArgs)
        ' The current 候选值 row is kept in Vars("r") and filled field by field from the controls
        ' before the form closes.
        GlobalProperties.Vars("r") = Tables("候选值_Table1").Current
        Vars("r")("品牌") = e.Form.Controls("TextBox1").Value
        Vars("r")("一级行业") = e.Form.Controls("ComboBox1").Value
        Vars("r")("二级行业") = e.Form.Controls("ComboBox2").Value
        Vars("r")("三级行业") = e.Form.Controls("ComboBox3").Value
        Vars("r")("广告主") = e.Form.Controls("ComboBox4").Value
        Vars("r")("客户全称") = e.Form.Controls("TextBox3").Value
        Vars("r")("详细地址") = e.Form.Controls("TextBox4").Value
        Vars("r")("邮政编码") = e.Form.Controls("TextBox5").Value
        Vars("r")("联系人") = e.Form.Controls("TextBox6").Value
        Vars("r")("职务") = e.Form.Controls("TextBox7").Value
        Vars("r")("联系电话") = e.Form.Controls("TextBox8").Value
        Vars("r")("传真电话") = e.Form.Controls("TextBox9").Value
        Vars("r")("网站地址") = e.Form.Controls("TextBox10").Value
        Vars("r")("电子邮件") = e.Form.Controls("TextBox11").Value
        e.Form.Close()
    End Sub

    Public Sub Click_5e3fa6a4(ByVal e As Foxtable.ControlEventArgs)
        If MessageBox.Show("系统将根据当前的【媒体名称.计价版位.适应周期】的平均价格自动计算相应的广告价, 确认吗? ", "信息提示", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.OK Then
            Dim r = Tables("_录入").Current
            ' 适应周期 is matched with LIKE and % on both sides, so the checked value may appear
            ' anywhere in the stored text.
            Dim str = "select * from 采集_刊例价格 where 区域='" & SqlText(r.Item("区域")) & "' and 媒体名称='" & SqlText(r.Item("媒体名称")) & "' and 价格体系='" & SqlText(Vars("Price")) & _
                "' and 广告类型='" & SqlText(r.Item("广告类型")) & "' and 计价版位='" & SqlText(r.Item("计价版位")) & "' and 适应周期 like '%" & SqlText(e.Form.Controls("CheckedComboBox1").Value) & "%'"
            Dim str1 = "select 规格,尺寸,面积 from 采集_规格列表 where 区域='" & SqlText(r.Item("区域")) & "' and 媒体名称='" & SqlText(r.Item("媒体名称")) & "'"
            Dim ss As New SQLCommand
            ss.ConnectionName = "监测数据库"
            For Each s As String In {"黑白", "套红", "彩色", "豪华"}
                ' Only rows with a positive price in this colour column are summed, so zero prices
                ' lower neither the price total nor the area total. When the area sum is 0 or null
                ' the rate is 0 rather than a division.
                ss.CommandText = "select case when IsNull(sum(面积),0)=0 then 0 else sum(" & s & ")/sum(面积) end as dj from (" & str & " and " & s & ">0) A,(" & str1 & ") B where A.规格=B.规格 and A.尺寸=B.尺寸"
                ' The per-area rate is multiplied by the record's 面积 and rounded to a whole
                ' number. When 广告条数 is above 1, the product is divided by it first. For example, a
                ' rate of 2 and an area of 30 give 60, or 20 with 3 ads.
                Tables("刊例价格_Table1").Current(s) = IIf(r.Item("广告条数") > 1, Math.Round((ss.ExecuteScalar * r.Item("面积")) / r.Item("广告条数"), 0), Math.Round(ss.ExecuteScalar * r.Item("面积"), 0))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appending "" turns a null into an empty string, and doubling single quotes keeps the value
    ''' inside a SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal v As Object) As String
        Dim s As String = v & ""
        Return s.Replace("'", "''")
    End Function

    Public Sub Click_5e627193(ByVal e As Foxtable.ControlEventArgs)
        Forms("导入叠版数据").Open()
    End Sub

    Public Sub ValueChanged_5e73bcc3(ByVal e As Foxtable.ControlEventArgs)
        ' Any value change here runs Button6's click handler.
        e.Form.Controls("Button6").PerformClick()
    End Sub
End Module
