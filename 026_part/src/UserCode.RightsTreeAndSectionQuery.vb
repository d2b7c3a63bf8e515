Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Runs the section query. It builds date, region and media conditions, saves them under the
    ''' config key dbcx, and fills 查询窗口_Table2 with per-section figures joined from the ad data.
    ''' </summary>
    Public Sub Click_afe9a846(ByVal e As Foxtable.ControlEventArgs)
        '查询
        Dim KsRq As String = e.Form.Controls("DateTimePicker3").Value
        Dim JsRq As String = e.Form.Controls("DateTimePicker4").Value
        Dim Yyqy As String = e.Form.Controls("CheckedComboBox5").Value
        Dim mediaNames As String = e.Form.Controls("CheckedComboBox6").Value

        Dim Str1 As String = ""
        If KsRq <> "" Then
            Str1 = " and 日期>='" & KsRq & "'"
        End If
        If JsRq <> "" Then
            Str1 = Str1 & " and 日期<='" & JsRq & "'"
        End If
        If Yyqy <> "" Then
            ' Quotes are doubled before the split. Each value becomes an equality, e.g. "A,B"
            ' gives (区域 = 'A' or 区域 = 'B').
            Dim BzIDS() As String = Yyqy.Replace("'", "''").Split(",")
            Dim STr2 As String = ""
            For Each it As String In BzIDS
                STr2 = STr2 & " or 区域 = '" & it & "'"

            Next
            Str1 = Str1 & " and (" & STr2.Remove(0, 4) & ")"
        End If
        If mediaNames <> "" Then
            Dim BzIDS() As String = mediaNames.Replace("'", "''").Split(",")
            Dim STr2 As String = ""
            For Each it As String In BzIDS
                STr2 = STr2 & " or 媒体名称 = '" & it & "'"

            Next
            Str1 = Str1 & " and (" & STr2.Remove(0, 4) & ")"
        End If


        If Str1 = "" Then
            '提示用户必须至少设置一个查询条件
            MessageBox.Show("请先设置查询条件! ", "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Drops the leading " and " and appends the Rqqx and Mtqx clauses. The same text filters
        ' both the section table and the ad table in the query below, so every column it names
        ' must exist in both.
        Str1 = Str1.Remove(0, 5) & " and " & Vars.Var("Rqqx") & " and " & Vars.Var("Mtqx")


        '把查询条件保存到配置文件备用
        ProjectConfig.SaveConfigValue("dbcx", Str1)


        '显示提示
        RibbonMenu.StatusBar.Message2 = "正在查询, 请稍候...".PadLeft(30)
        Application.DoEvents()

        Dim Tb1 As Table = Tables("查询窗口_Table2")
        Dim Tb2 As Table = Tables("查询窗口_Table3")

        ' Section rows are left-joined to ad totals grouped by the six section key columns; A, B
        ' and C are summed ad area, list fee and estimated fee. Example: section area 100, ad area
        ' 25 and B 50000 give 占版率 0.25, 广告额_刊例 5 and 版面含金量_刊例 500. A section with no ads gets NULL
        ' totals, so each ratio guarded by a >0 test falls to 0.
        Tb1.Fill("select A.媒体名称,A.区域,A.日期,DATENAME(weekday,A.日期) as 星期,A.版面叠次,A.叠次名称,A.报型,Convert(int,A.版数) as 版数,A.叠头版,A.叠尾版,A.面积 as 面积_版面,A as 面积_广告,Case when A.面积>0 Then Round(A/A.面积,4) else 0 end as 面积_广告占版率,Round(B/10000,2) as 广告额_刊例,Round(C/10000,2) as 广告额_推算,Case when A.面积>0 Then Round(B/A.面积,2) Else 0 End as 版面含金量_刊例,Case when A.面积>0 Then Round(C/A.面积,2) Else 0 End as 版面含金量_推算,Case when A>0 Then Round(B/A,2) Else 0 End as 广告含金量_刊例,Case when A>0 Then Round(C/A,2) Else 0 End as 广告含金量_推算 from (Select * from ys_版面数据 where " & Str1 & ") A left join (Select 媒体名称,区域,日期,版面叠次,叠次名称,报型,sum(面积) as A,sum(刊例费用) as B,sum(推算费用) as C from ys_广告数据 where " & Str1 & " group by 媒体名称,区域,日期,版面叠次,叠次名称,报型) B on A.媒体名称=B.媒体名称 and A.区域=B.区域 and A.日期=B.日期 and A.版面叠次=B.版面叠次 and A.叠次名称=B.叠次名称 and A.报型=B.报型", "监测数据库", True)

        If Tb1.Rows.Count > 0 Then
            Functions.Execute("Format", Tb1)
            e.Form.Controls("TabControl1").TabPages(1).Enabled = True
            e.Form.Controls("TabControl1").SelectedIndex = 1
            e.Form.Controls("TabControl1").Visible = True

            Functions.Execute("Menu_CX")
            Functions.Execute("Menu_PT")
            Tb1.Focus()
            e.Form.Controls("CheckBox1").Checked = True
        Else
            ' The 1=2 filter loads no rows, which empties Table3 while keeping its columns.
            Tb2.Fill("select * from ys_叠版数据 where 1=2", "监测数据库", True)
            MessageBox.Show("系统没有发现指定范围内的数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        RibbonMenu.StatusBar.Reset()
    End Sub
    Public Sub TextChanged_b045b24d(ByVal e As Foxtable.ControlEventArgs)
        '触发筛选事件
        Functions.Execute("Filter", Tables("录入窗口_Table1"), e.Sender.Text)
    End Sub

    ''' <summary>
    ''' Loads the product names for the brand in TextBox16 and the industry in TextBox17 as
    ''' candidates. The TextChanged handler then narrows them as the user types.
    ''' </summary>
    Public Sub Enter_b045b24d(ByVal e As Foxtable.ControlEventArgs)
        Dim Tb As Table = Tables("录入窗口_Table1")
        Tb.Sort = ""
        Dim Str As String = "Select * From YS_商品名称 where 品牌='" & Convert.ToString(e.Form.Controls("TextBox16").Value).Replace("'", "''") & "' and 一级行业='" & Convert.ToString(e.Form.Controls("TextBox17").Value).Replace("'", "''") & "'"
        Tb.Fill(Str, "监测数据库", True)
        Tb.SetColVisibleWidth("商品名称|846")
    End Sub

    Public Sub KeyDown_b045b24d(ByVal e As Foxtable.ControlKeyEventArgs)
        '向上键
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("TextBox25").Select()
        End If

        '回车
        If e.KeyCode = Keys.Enter Then
            Dim Tb As Table = Tables("_录入")
            Dim TB1 As Table = Tables("录入窗口_Table1")
            ' Enter accepts a value only when exactly one candidate is left, and writes it into
            ' the current cell of _录入.
            If TB1.Rows.Count = 1 Then
                Tb.Value = TB1.Rows(0)("商品名称")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the permission/condition tree. The window title and the saved selection string s
    ''' depend on which caller form is open. The tree's data depends on column J of the first _查询
    ''' row, and saved entries that still exist in that data are checked.
    ''' </summary>
    Public Sub AfterLoad_b048856b(ByVal e As FormEventArgs)
        Dim formTitle, s As String
        If Forms("用户管理").Opened Or Forms("Web用户管理").Opened Then
            formTitle = "权限设置窗口"
            s = CurrentTable.Value
        ElseIf Forms("交流数据导出").Opened Then
            formTitle = "导出范围设置"
            s = Forms("交流数据导出").Controls("TextBox1").Value
        ElseIf Forms("查询条件").Opened Then
            Select Case Tables("_查询")(0, "J", False)
                Case "媒体权限"
                    formTitle = "按媒体设置条件"
                    s = Forms("查询条件").Controls("TextBox1").Value
                Case "行业权限"
                    formTitle = "按行业设置条件"
                    s = Forms("查询条件").Controls("TextBox2").Value
                Case "部门权限"
                    formTitle = "按部门设置条件"
                    s = Forms("查询条件").Controls("TextBox3").Value
            End Select

        ElseIf Forms("定制报表").Opened Then
            Select Case Tables("_查询")(0, "J", False)
                Case "行业权限"
                    formTitle = "按行业设置条件"
                Case "部门权限"
                    formTitle = "按部门设置条件"
            End Select
            s = Forms("定制报表").Controls("TextBox2").Value
        End If
        Forms("权限列表").Text = formTitle

        Dim Tb As Foxtable.DataTable, PST As String
        Select Case Tables("_查询")(0, "J", False)
            Case "媒体权限"
                Tb = Functions.Execute("Data", "Select * from 采集_媒体列表 where " & Vars.Var("Mtqx"))
                e.Form.Controls("TreeView1").BuildTree(Tb, "区域|媒体名称")
                PST = "区域,媒体名称"
            Case "行业权限"
                Tb = Functions.Execute("Data", "Select * from 采集_行业列表 where " & Vars.Var("Hyqx"))
                e.Form.Controls("TreeView1").BuildTree(Tb, "一级行业|二级行业|三级行业")
                PST = "一级行业,二级行业,三级行业"
            Case "部门权限"
                If Forms("定制报表").Opened Then
                    Tb = Functions.Execute("Data", "Select * from 采集_部门 where 来源地='" & Convert.ToString(Forms("定制报表").Controls("ComboBox1").Value).Replace("'", "''") & "'")
                Else
                    Tb = Functions.Execute("Data", "Select * from 采集_部门")
                End If
                e.Form.Controls("TreeView1").BuildTree(Tb, "来源地|一级部门|二级部门|三级部门")
                PST = "来源地,一级部门,二级部门,三级部门"
            Case "功能权限"
                Tb = DataTables("_权限")
                e.Form.Controls("TreeView1").BuildTree("_权限", "A|B|C", "类='功能'", "Code")
                PST = "A,B,C"
            Case "右键权限"
                Tb = DataTables("_权限")
                e.Form.Controls("TreeView1").BuildTree("_权限", "A|B", "类='右键'", "Code")
                PST = "A,B"

        End Select
        Dim Par() As String
        Dim BzIDS() As String
        Dim Str1 As String
        Dim DR As Foxtable.DataRow
        ' In s, entries are separated by | and levels by ;, matched in order to the PST columns.
        ' For example, media entry "A;B" gives 区域='A' and 媒体名称='B'. Entries not found in Tb are
        ' dropped, so s keeps only selections that still exist.
        If s <> "" Then
            Par = PST.Split(",")
            BzIDS = s.Split("|")
            s = ""
            For i As Integer = 0 To BzIDS.Length - 1
                Str1 = ""
                Dim BzIDs1() As String = BzIDS(i).Split(";")
                For j As Integer = 0 To BzIDs1.Length - 1
                    ' An empty level matches both '' and NULL.
                    If BzIDs1(j) = "" Then
                        Str1 = Str1 & " and (" & Par(j) & "='' or " & Par(j) & " is null)"
                    Else
                        Str1 = Str1 & " and " & Par(j) & "='" & BzIDs1(j).Replace("'", "''") & "'"
                    End If
                Next
                Str1 = Str1.Remove(0, 5)
                DR = Tb.Find(Str1, "", 0)
                If DR IsNot Nothing Then
                    s = s & BzIDS(i) & "|"
                End If
            Next
            s = s.Trim("|")
        End If
        ' Button1 stays disabled while the saved selections are checked in the tree.
        e.Form.Controls("Button1").Enabled = False

        If s <> "" Then
            Dim TV As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
            Dim Bz(), Bzs() As String
            Dim NN1, NN2, NN3, NN4 As Global.Foxtable.WinForm.TreeNode
            Bz = s.Split("|")
            For i2 As Integer = 0 To Bz.Length - 1
                Bzs = Bz(i2).Split(";")
                For j2 As Integer = 0 To Bzs.Length - 1
                    ' Each level is found among the children of the node found at the previous
                    ' level by its text. Empty levels are skipped, and the deeper levels of that
                    ' entry are not read.
                    If Bzs(j2) <> "" Then
                        If j2 = 0 Then
                            NN1 = TV.Nodes(Bzs(j2))
                            NN1.Checked = True
                        ElseIf j2 = 1 Then
                            NN2 = NN1.Nodes(Bzs(j2))
                            NN2.Checked = True
                        ElseIf j2 = 2 Then
                            NN3 = NN2.Nodes(Bzs(j2))
                            NN3.Checked = True
                        Else
                            NN4 = NN3.Nodes(Bzs(j2))
                            NN4.Checked = True
                        End If
                    End If
                Next
            Next
        End If
        e.Form.Controls("Button1").Enabled = True
    End Sub

    Public Sub ValueChanged_b069c83a(ByVal e As Foxtable.ControlEventArgs)
        Vars("s1").LineThickNess = e.Sender.Value
        Vars("s2").LineThickNess = e.Sender.Value
    End Sub


    Public Sub Click_b06edd7a(ByVal e As Foxtable.ControlEventArgs)
        ' Column N is set to "绘图区" before opening 图表外观. The series-saving handler derives its file
        ' name from N.
        Tables("_查询")(0, "N", False) = "绘图区"
        Forms("图表外观").Open()
    End Sub
    Public Sub Click_b15645cb(ByVal e As Foxtable.ControlEventArgs)
        '删除所有被选中的数据行
        Dim Rows As System.Collections.Generic.List(Of Row) = Tables("编辑审核主窗口_Table1").GetCheckedRows
        If Rows.Count > 0 Then
            If MessageBox.Show("确定要删除所有选定的记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                For Each R As Row In Rows
                    R.Delete()
                Next
                MessageBox.Show("所选记录已经被删除! 如果您想找回删除的记录, 请使用回收行功能! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub


    Public Sub TextChanged_b1a407d3(ByVal e As Foxtable.ControlEventArgs)
        '触发筛选事件
        Functions.Execute("Filter", Tables("录入窗口_Table1"), e.Sender.Text)
    End Sub


    Public Sub Enter_b1a407d3(ByVal e As Foxtable.ControlEventArgs)

        Dim Tb As Table = Tables("录入窗口_Table1")
        Tb.Sort = ""
        ' Offers the distinct ad colours under the column name 套色, so the Enter handler can read
        ' 套色 from the single remaining row.
        Dim Str As String = "Select distinct 广告颜色 as 套色 From 采集_广告颜色"

        Tb.Fill(Str, "监测数据库", True)
        Tb.SetColVisibleWidth("套色|846")
    End Sub


    Public Sub KeyDown_b1a407d3(ByVal e As Foxtable.ControlKeyEventArgs)
        '向上键
        If e.KeyCode = Keys.Up Then
            e.Form.Controls("TextBox9").Select()
        End If

        '回车
        If e.KeyCode = Keys.Enter Then
            Dim Tb As Table = Tables("_录入")
            Dim TB1 As Table = Tables("录入窗口_Table1")
            ' The current _录入 cell is set only when filtering has left exactly one colour.
            If TB1.Rows.Count = 1 Then
                Tb.Value = TB1.Rows(0)("套色")
            End If
        End If
    End Sub


    Public Sub Click_b1cddd7d(ByVal e As Foxtable.ControlEventArgs)
        '关闭当前窗口
        e.Form.Close()
    End Sub

    Public Sub Click_b28299ea(ByVal e As Foxtable.ControlEventArgs)
        '打开查询条件窗口按钮设置
        Tables("_查询").Rows(0)("H") = "客户统计"
        Forms("查询条件").Open()

    End Sub


End Module
