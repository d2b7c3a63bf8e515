' Event handlers for several Foxtable forms, most of them sharing state through Vars keys such as
' ColName, Dq, Media, Price, Filter, User, s1 and s2, which must be set before the handlers that
' read them run. The candidate-value window's load handler uses ColName to choose a query, window
' title and column layout. It fills 候选值_Table1 and prefills TextBox1 from whichever entry table is
' active, and its close handler saves pending edits. Other handlers look up agencies, merge
' checked rows into _录入, send a tree selection to whichever target form is open, and toggle chart
' and table display options. Option Compare Text makes string comparisons such as col = "规格"
' ignore case.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode
'候选值窗口加载
	Public Sub AfterLoad_17d8fa73(ByVal e As Foxtable.FormEventArgs)
		Dim Picker1 = e.Form.Controls("DateTimePicker1")
		Picker1.Value = Vars.Var("Date")
		Dim Picker2 = e.Form.Controls("DateTimePicker2")
		Picker2.Value = Today
		DataTables("候选值_Table1").SysStyles("EmptyArea").BackColor = Color.White
		Dim Sql, AdType, Chead As String
		' When the price-system form is open, its current row overwrites the Dq, Media and Price
		' vars. AdType briefly holds the row's ad type; only the 计价版位 branch reads it, before it
		' is replaced by the window title.
		If Forms("价格体系管理").Opened Then
			Dim atr = Tables("价格体系管理_Table2").Current
			Vars.Var("Dq") = atr("区域")
			Vars.Var("Media") = atr("媒体名称")
			Vars.Var("Price") = atr("价格体系")
			AdType = atr("广告类型")
		End If
		' col is captured before ColName may be rewritten below. If no branch matches, Sql and
		' Chead stay unset and AdType keeps any value taken from the price row.
		Dim col = Vars.Var("ColName")
		If col = "版面叠次" Then
			' Vars Filter is appended verbatim, so it must already be a complete SQL condition.
			Sql = "Select * From 采集_叠类 where " & Vars.Var("Filter")
			AdType = "【" & Vars.Var("Dq") & " - " & Vars.Var("Media") & " - " & Vars.Var("ColName") & "】维护窗口"
			Chead = "版面叠次|100|叠次名称|318|报型|100"
		ElseIf col = "版面名称" Then
			Sql = "Select * From 采集_版类 where " & Vars.Var("Filter")
			AdType = "【" & Vars.Var("Dq") & " - " & Vars.Var("Media") & " - " & Vars.Var("ColName") & "】维护窗口"
			Chead = "版面名称|380|版面通称|138"
		ElseIf col = "规格" Then
			' Replace doubles apostrophes inside the quoted literal, so O'Neil is sent as O''Neil.
			Sql = "Select * From 采集_规格列表 where 区域='" & Replace("" & Vars.Var("Dq"), "'", "''") & "' and 媒体名称='" & Replace("" & Vars.Var("Media"), "'", "''") & "'"
			AdType = "【" & Vars.Var("Dq") & " - " & Vars.Var("Media") & " - " & Vars.Var("ColName") & "】维护窗口"
			Chead = "规格|120|高|80|宽|80|尺寸|158|面积|80"
		ElseIf col = "广告类型" OrElse col = "计价版位" Then
			Sql = "Select * From 采集_计价版位 where 区域='" & Replace("" & Vars.Var("Dq"), "'", "''") & "' and 媒体名称='" & Replace("" & Vars.Var("Media"), "'", "''") & "' and 价格体系='" & Replace("" & Vars.Var("Price"), "'", "''") & "'"
			If Forms("价格体系管理").Opened Then
				Sql = Sql & " and 广告类型='" & Replace("" & AdType, "'", "''") & "'"
			End If
			AdType = "【" & Vars.Var("Dq") & " - " & Vars.Var("Media") & " - " & Vars.Var("ColName") & "】维护窗口"
			Chead = "广告类型|100|计价版位|418"
			' Rewriting ColName makes the prefill step below treat 广告类型 like 计价版位. For example, a
			' current value of A becomes ",A" in TextBox1.
			Vars.Var("ColName") = "计价版位"
		ElseIf col = "品牌" Then
			' The condition 1=2 returns no rows, so the grid opens empty with only its columns
			' loaded.
			Sql = "Select * From YS_客户资料 where 1=2"
			AdType = "【品牌广告主】资料维护窗口"
			Chead = "品牌|150|一级行业|70|二级行业|70|三级行业|70|广告主|158"
			e.Form.Controls("Button7").Enabled = True
		ElseIf col = "代理" Then
			Sql = "Select * From YS_客户资料 where 客户类型='代理'"
			AdType = "【广告代理机构】资料维护窗口"
			Chead = "客户全称|518"
		ElseIf col = "区域" Then
			' Aliasing 区域 to 地区或类别 makes the result column match the header name used in Chead.
			Sql = "Select [_Identify],区域 as 地区或类别 From 采集_区域"
			AdType = "【监测地区或媒体类别】项目维护窗口"
			Chead = "地区或类别|518"
		ElseIf col = "报型" Then
			Sql = "Select * From 采集_报型种类"
			AdType = "【报型种类】项目维护窗口"
			Chead = "报型|518"
		ElseIf col = "媒体名称" Then
			Sql = "Select * From 采集_媒体列表"
			AdType = "【监测媒体】列表维护窗口"
			Chead = "区域|60|媒体名称|138|媒体代码|80|异型加收|80|整版面积|80|报型|80"
		ElseIf col = "叠次种类" Then
			Sql = "Select [_Identify],叠次名称 as 叠次种类 From 采集_叠次种类"
			AdType = "【叠次种类】项目维护窗口"
			Chead = "叠次种类|518"
		ElseIf col = "版块种类" Then
			Sql = "Select [_Identify],版面通称 as 版块种类 From 采集_版块种类"
			AdType = "【版块种类】项目维护窗口"
			Chead = "版块种类|518"
		ElseIf col = "发布形式" Then
			Sql = "Select * From 采集_发布形式"
			AdType = "【广告发布形式】项目维护窗口"
			Chead = "发布形式|518"
		ElseIf col = "来源地" Then
			Sql = "Select * From 采集_来源地"
			AdType = "【广告客户来源地】项目维护窗口"
			Chead = "来源地|518"
		ElseIf col = "部门人员" Then
			Sql = "Select * From 采集_部门"
			AdType = "【部门与人员】项目维护窗口"
			Chead = "来源地|68|一级部门|150|二级部门|150|三级部门|150"
		ElseIf col = "行业类别" Then
			Sql = "Select * From 采集_行业列表"
			AdType = "【监测行业】项目维护窗口"
			Chead = "一级行业|150|二级行业|150|三级行业|150|代码|68"
		End If

		e.Form.Text = AdType
		With Tables("候选值_Table1")
			.Fill(Sql, "监测数据库", False)
			' Chead lists alternating column names and widths separated by "|".
			.SetColVisibleWidth(Chead)
			.Sort = Functions.Execute("Sort", Tables("候选值_Table1"))
			.AllowEdit = False
		End With

		e.Form.Controls("TextBox1").Value = ""
		' The Or is evaluated inside the parentheses: the main window must be open, and either its
		' NavBar is on index 0 or the entry window is open.
		If Forms("主窗口").Opened AndAlso (Forms("主窗口").Controls("NavBar1").SelectedIndex = 0 Or Forms("录入窗口").Opened) Then
			If Vars.Var("ColName") = "计价版位" Then
				e.Form.Controls("TextBox1").Value = "," & Tables("_录入").Value
			Else
				e.Form.Controls("TextBox1").Value = Tables("_录入").Value
			End If
		End If
		' This block runs after the main-window block, so when both apply, the price-system value
		' wins.
		If Forms("价格体系管理").Opened Then
			If Vars.Var("ColName") = "计价版位" Then
				e.Form.Controls("TextBox1").Value = "," & Tables("价格体系管理_Table2").Value
			Else
				e.Form.Controls("TextBox1").Value = Tables("价格体系管理_Table2").Value
			End If
		End If
		e.Form.Controls("Table1").Select()
	End Sub

'候选值窗口关闭前
	Public Sub BeforeClose_17d8fa73(ByVal e As Foxtable.FormEventArgs)
		Dim Table = DataTables("候选值_Table1")
		' Saving happens only when the table has pending edits, so closing without changes makes
		' no save call.
		If Table.HasChanges Then
			Table.Save()
		End If
	End Sub

'搜索关键字
	Public Sub TextChanged_1851429e(ByVal e As Foxtable.ControlEventArgs)
		Functions.Execute("Filter", Tables("录入窗口_Table1"), e.Sender.Text)
	End Sub

'代理机构输入框进入时
	Public Sub Enter_1851429e(ByVal e As Foxtable.ControlEventArgs)
		With Tables("录入窗口_Table1")
			.Sort = ""
			' Sort is cleared before the fill, and the list holds distinct agency names only.
			.Fill("select distinct 客户全称 as 代理机构 from YS_客户资料 where 客户类型='代理'", "监测数据库", True)
			.SetColVisibleWidth("代理机构|846")
		End With
	End Sub

'代理机构输入框完成录入时
	Public Sub KeyDown_1851429e(ByVal e As Foxtable.ControlKeyEventArgs)
		If e.KeyCode = Keys.Up Then
			e.Form.Controls("TextBox27").Select()
		End If
		If e.KeyCode = Keys.Enter Then
			Dim tbl = Tables("_录入")
			Dim rTbl = Tables("录入窗口_Table1")
			' The entry value is taken only when exactly one row is left after filtering.
			' Otherwise _录入 is unchanged, but the panel is still hidden.
			If rTbl.Rows.Count = 1 Then
				tbl.Value = rTbl.Rows(0)("代理机构")
			End If
			e.Form.Controls("Label33").Visible = True
			e.Form.Controls("Panel1").Visible = False
		End If
	End Sub
'关闭窗口
	Public Sub Click_1958e4c9(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

'搜索起止时间
	Public Sub CheckedChanged_19aa8f58(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Controls("Button3").Enabled = e.Sender.Checked
	End Sub

'候选项全部折叠
	Public Sub Click_19b2f90b(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Controls("TreeView1").CollapseAll()
	End Sub

'项目筛选框自动定位到录入框
	Public Sub CheckedChanged_19cb8c1a(ByVal e As Foxtable.ControlEventArgs)
		Tables("_录入").Focus()
	End Sub
'将选定的数据合并到录入数据
	Public Sub Click_1a1b7425(ByVal e As Foxtable.ControlEventArgs)
		Dim selected As List(Of Row)
		Dim table = Tables("数据合并_Table1")
		selected = table.GetCheckedRows()
		Dim row1, row0 As Row
		Dim col As Col
		If selected.Count > 0 Then
			If MessageBox.Show("确定要将当前表中选定的所有记录合并到录入数据中吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
				' Each checked row creates one new _录入 row. Every column of 数据合并_Table1 is copied
				' by name, so _录入 must have columns with the same names.
				For Each row0 In selected
					row1 = Tables("_录入").AddNew
					For Each col In table.Cols
						row1(col.Name) = row0(col.Name)
					Next
					' 备注 is written after the copy, so any copied remark is replaced by the
					' timestamp and user.
					row1("备注") = Now & "  【" & Vars.Var("User") & "】合并生成了本条记录"
				Next
				MessageBox.Show("选定的数据记录已经合并完毕, 请注意价格有无同步刷新! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			End If
		Else
			MessageBox.Show("请先选择要合并的数据记录! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
		End If
	End Sub
'切换图表数据标签连线
	Public Sub CheckedChanged_1a1de37a(ByVal e As Foxtable.ControlEventArgs)
		' s1 and s2 must already hold objects that expose DataLabelConnected, and both always get
		' the same setting.
		Vars.Var("s1").DataLabelConnected = e.Sender.Checked
		Vars.Var("s2").DataLabelConnected = e.Sender.Checked
	End Sub
'候选值赋到TextBox1
	Public Sub Click_1b2c19dd(ByVal e As Foxtable.ControlEventArgs)
		Dim listvalue As String
		Dim tree As Foxtable.WinForm.TreeView
		tree = e.Form.Controls("TreeView1")
		listvalue = Functions.Execute("TreeValue", tree)
		' The first open form, in this order, receives the value. If none is open, the value is
		' dropped but the window still closes.
		If Forms("用户管理").Opened Or Forms("Web用户管理").Opened Then
			CurrentTable.Value = listvalue
		ElseIf Forms("交流数据导出").Opened Then
			Forms("交流数据导出").Controls("TextBox1").Value = listvalue
		ElseIf Forms("查询条件").Opened Then
			' Column J of row 0 in _查询 decides which text box receives the value. Any other title
			' writes nothing.
			Dim ColTitle = Tables("_查询")(0, "J", False)
			If ColTitle = "媒体权限" Then
				Forms("查询条件").Controls("TextBox1").Value = listvalue
			ElseIf ColTitle = "行业权限" Then
				Forms("查询条件").Controls("TextBox2").Value = listvalue
			ElseIf ColTitle = "部门权限" Then
				Forms("查询条件").Controls("TextBox3").Value = listvalue
			End If
		ElseIf Forms("定制报表").Opened Then
			Forms("定制报表").Controls("TextBox2").Value = listvalue
		End If
		e.Form.Close()
	End Sub
'刷新图表
	Public Sub ValueChanged_1b74226c(ByVal e As Foxtable.ControlEventArgs)
		' The chart is redrawn only when the output table has rows.
		If Tables("输出_Table1").Rows.Count > 0 Then
			Functions.Execute("ToChart")
		End If
	End Sub
'代理所属品牌管理
	Public Sub CheckedChanged_1b9d1cf6(ByVal e As Foxtable.ControlEventArgs)
		' The check boxes are shown only while this option is unchecked.
		Tables("品牌管理_Table1").ShowCheckBox = Not e.Sender.Checked
	End Sub
End Module
