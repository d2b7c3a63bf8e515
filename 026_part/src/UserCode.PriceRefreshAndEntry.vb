Option Compare Text
Imports Foxtable

Partial Public Module UserCode

	''' <summary>
	''' Showing the navigation bar also locks the splitter, so the panel width cannot be dragged
	''' while the bar is open. Hiding it frees the splitter and widens the left pane from 192 to
	''' 388.
	''' </summary>
	Sub Click_ee67ea5d(ByVal e As ControlEventArgs)

		e.Form.Controls("NavBar1").Visible = Not e.Form.Controls("NavBar1").Visible
		e.Form.Controls("SplitContainer1").IsSplitterFixed = e.Form.Controls("NavBar1").Visible
		If e.Form.Controls("NavBar1").Visible Then
			e.Form.Controls("SplitContainer1").SplitterDistance = 192
		Else
			e.Form.Controls("SplitContainer1").SplitterDistance = 388
		End If

	End Sub

	Sub Click_eef968b6(ByVal e As ControlEventArgs)

		e.Form.Close

	End Sub

	''' <summary>
	''' Lists the advertisers whose brand and three industry levels all equal those of the current
	''' row in _录入, for use as the combo list.
	''' </summary>
	Sub Enter_ef105db5(ByVal e As ControlEventArgs)

		Dim r As Row = Tables("_录入").Current
		Dim str As String
		Dim ss() As String = {"品牌","一级行业","二级行业","三级行业"}
		For Each s As String In ss
			' An empty value in the current row must match both '' and NULL in the database.
			' Single quotes in a value are doubled so the SQL literal stays closed. For example,
			' brand X with all industry levels empty gives 品牌='X' and three (col='' or col is
			' null) groups.
			If r(s) = "" Then
				str &= " and ("& s &"='' or "& s &" is null)"
			Else
				str &= " and "& s &"='" & Convert.ToString(r(s)).Replace("'", "''") & "'"
			End If
		Next
		' Every fragment starts with " and ", so Remove(0,5) drops the first five characters to
		' leave a valid WHERE body. The loop always adds four fragments, so the string is never
		' empty here.
		str = "select distinct 广告主 from YS_客户资料 where " & str.Remove(0,5)
		Functions.Execute("Query",str,"广告主")
		' The combo list is read from Vars.Var("List") right after the Query call.
		e.Sender.ComboList = Vars.Var("List")
		
	End Sub

	Sub KeyDown_ef105db5(ByVal e As ControlKeyEventArgs)

		If e.KeyCode = Keys.Up Then
			e.Form.Controls("TextBox16").Select
		End If


	End Sub

	''' <summary>
	''' Rewrites list price and estimated cost in ys_广告数据 for each checked price row in
	''' 价格体系管理_Table2, limited to the chosen date range.
	''' </summary>
	Sub Click_ef34d37b(ByVal e As ControlEventArgs)

		Dim s1, s2 As String
		s1 = e.Form.Controls("DateTimePicker1").Value
		s2 = e.Form.Controls("DateTimePicker2").Value
		' Both dates are required. An empty picker stops the refresh before any update runs.
		If s1 = "" Or s2 = "" Then
			MessageBox.Show("请输入有效的起止日期! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Exit Sub
		End If
		
        

		Dim t As Table = Tables("价格体系管理_Table2")
		Dim list As List(Of Row) = t.GetCheckedRows
		RibbonMenu.StatusBar.Message1 = "原始数据刷新中"
		Application.DoEvents
		RibbonMenu.StatusBar.ProgressBar.Visible = True
		' The progress maximum is the number of checked rows. With none checked, the loop does not
		' run, and the bar is hidden again straight away.
		RibbonMenu.StatusBar.ProgressBar.Maximum = list.Count
		Dim i As Integer = 0

		For Each r As Row In list
			Dim strW, strC As String
			' Each key column must match exactly. The last condition is reversed: the row's 适应周期
			' text must contain the record's 计价周期 column, so one price row can cover several
			' billing periods.
			strW = "区域='" & Convert.ToString(r("区域")).Replace("'", "''") & "' and 媒体名称='" & Convert.ToString(r("媒体名称")).Replace("'", "''") & "' and 广告类型='" & Convert.ToString(r("广告类型")).Replace("'", "''") & "' and 计价版位='" & Convert.ToString(r("计价版位")).Replace("'", "''") & "' and 规格='" & Convert.ToString(r("规格")).Replace("'", "''") & "' and 尺寸='" & Convert.ToString(r("尺寸")).Replace("'", "''") & "' and '" & Convert.ToString(r("适应周期")).Replace("'", "''") & "' like '%'+计价周期+'%'"
			' Both date bounds are inclusive.
			strW &= " and 日期>='"& s1 &"' and 日期<='"& s2 &"'"
			' The unit price is picked per record by its 套色 value from the four price columns of
			' the checked row. Any other colour value falls through the CASE and yields NULL.
			strC = "case when 套色='黑白' Then " & r("黑白") _
				& " when 套色='套红' then " & r("套红") _
				& " when 套色='彩色' Then " & r("彩色") _
				& " when 套色='豪华' then " & r("豪华") _
				& " end"
			' 推算费用 is count × discount × price factor × unit price. For example, 2 ads at a 0.8
			' discount, factor 1 and price 1000 give 1600.
			Dim str As String = "update ys_广告数据 set 刊例费用="& strC &",推算费用=广告条数*扣率*价格系数*"& strC &" where "& strW
			Functions.Execute("Command", str)
			i=i+1
			RibbonMenu.StatusBar.ProgressBar.Value = i
			Application.DoEvents
			' Shows the share done as a percentage. For example, the third of four rows gives
			' 0.75, shown as 75%.
			RibbonMenu.StatusBar.Message2 = " " & Format(i/list.Count,"Percent")
			Application.DoEvents
		Next
		RibbonMenu.StatusBar.ProgressBar.Visible = False
		RibbonMenu.StatusBar.Reset
		MessageBox.Show("指定区间的原始数据价格已经刷新完成! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)


	End Sub

	''' <summary>
	''' Fills the generic-name choices, loads both boxes from the row held in Vars.Var("r"), and
	''' caps input length at each column's MaxLength so typed text fits the column.
	''' </summary>
	Sub AfterLoad_ef9be48f(ByVal e As FormEventArgs)

		Dim str As String = "Select distinct 版面通称 from 采集_版块种类 where 1=1"
		Functions.Execute("Query",str,"版面通称")
		e.Form.Controls("ComboBox1").ComboList = Vars.Var("List")
		e.Form.Controls("TextBox1").Value = Vars.Var("r")("版面名称")
		e.Form.Controls("ComboBox1").Value = Vars.Var("r")("版面通称")

		Dim t As DataTable = CurrentTable.DataTable
		e.Form.Controls("TextBox1").MaxLength = t.DataCols("版面名称").MaxLength
		e.Form.Controls("ComboBox1").MaxLength = t.DataCols("版面通称").MaxLength

	End Sub

	Sub Click_f0705e1c(ByVal e As ControlEventArgs)

		Dim t As Table = Tables("价格体系管理_Table3")
		' Checks every row currently in the table, including rows a filter has left visible only.
		For i = 0 To t.Rows.Count-1
			t.Rows(i).Checked = True
		Next
		t.Focus

	End Sub

	Sub Click_f1889dc4(ByVal e As ControlEventArgs)

		' Set before Open, so the value is already in place when the opened form reads Vars.
		Vars.Var("YN1") = "【编辑审核】视图管理"
		Forms("交流管理窗口").Open

	End Sub

	Sub TextChanged_f1d02c5e(ByVal e As ControlEventArgs)

		Functions.Execute("Filter",Tables("价格体系管理_Table3"),e.Form.Controls("TextBox3").Text)

	End Sub

	Sub KeyDown_f1d02c5e(ByVal e As ControlKeyEventArgs)

		' Down or Return moves focus into the grid only when the filter has left at least one row.
		If (e.KeyCode=Keys.Down Or e.KeyCode = Keys.Return) And Tables("价格体系管理_Table3").Rows.Count>0 Then
			e.Form.Controls("Table3").Select
		End If

	End Sub

	Sub Click_f2a509b7(ByVal e As ControlEventArgs)

		Dim t As Table = Tables("选择维护窗口_Table1")
		Dim list As List(Of Row) = t.GetCheckedRows
		' AndAlso skips the confirmation box entirely when nothing is checked. Cancel leaves all
		' rows in place.
		If list.Count > 0 AndAlso MessageBox.Show("确定要删除所有选定的记录吗? " ,"信息提示",MessageBoxButtons.OKCancel,MessageBoxIcon.Question)=DialogResult.OK Then
			For Each r As Row in list
				r.Delete
			Next
			t.Focus
		End If

	End Sub

	''' <summary>
	''' Writes the form's values back into the row shared through Vars.Var("r"), then closes. The
	''' caller works with that same row.
	''' </summary>
	Sub Click_f2f4e705(ByVal e As ControlEventArgs)

		Vars.Var("r")("版面叠次") = e.Form.Controls("TextBox1").Value
		Vars.Var("r")("叠次名称") = e.Form.Controls("ComboBox1").Value
		Vars.Var("r")("报型") = e.Form.Controls("ComboBox2").Value
		e.Form.Close

	End Sub

	Sub Click_f2fef039(ByVal e As ControlEventArgs)

		e.Form.Close

	End Sub

	Sub Click_f4803b2c(ByVal e As ControlEventArgs)

		Vars.Var("r")("规格") = e.Form.Controls("TextBox1").Value
		Vars.Var("r")("高") = e.Form.Controls("NumericComboBox1").Value
		Vars.Var("r")("宽") = e.Form.Controls("NumericComboBox2").Value
		e.Form.Close
		
	End Sub

	Sub Click_f4a5c748(ByVal e As ControlEventArgs)

		Dim t As Table = Tables("价格体系管理_Table2")
		t.ClearCheckedRows
		t.Focus

	End Sub

	''' <summary>
	''' Stores the chosen date as the third line of Net\Config.Ini and publishes it in
	''' Vars.Var("Date"). When the file is missing, a three-entry default is used.
	''' </summary>
	Sub Click_f508e7fd(ByVal e As ControlEventArgs)

		Dim path As String = ProjectPath & "Net\Config.Ini"
		Dim arr() As String = {"暂未设置", "0", CStr(New Date(2000, 01, 01))}
		If FileSys.FileExists(path) Then
			arr = FileSys.ReadAllText(path).Split(vbCr)
		End If

		Dim temp As New List(Of String)
		temp.AddRange(arr)
		' A three-entry file has its third entry replaced. Any other count gets the date appended
		' instead, so Vars.Var("Date") takes the new value only when the file held exactly three
		' entries.
		If temp.Count = 3 Then
			temp(2) = e.Form.Controls("DateTimePicker1").Value
		Else
			temp.Add(e.Form.Controls("DateTimePicker1").Value)
		End If
		arr = temp.ToArray
		FileSys.WriteAllText(path, String.Join(vbCr,arr),False)
		Vars.Var("Date") = temp(2)
		e.Form.Close

	End Sub

	Sub TextChanged_f549b4a3(ByVal e As ControlEventArgs)

		Dim sortOrder As String
		' Refills only while the box has focus, so text set by code does not trigger a database
		' query.
		If e.Sender.Focused Then
          
			Dim t As Table = Tables("录入窗口_Table1")
			Dim s As String = e.Sender.text
			' Empty text and an empty filter result both become 1=2, which returns no rows.
			If s="" Then
				s = "1=2"
			Else
				s = Functions.Execute("Filter_tj",t,s)
				If s="" Then
					s = "1=2"
				Else
					' The Filter_tj result carries the condition and the sort order separated by
					' "ㄉ". The '* and *' wildcards are turned into SQL LIKE % markers. When no
					' result comes back, sortOrder stays unset.
					Dim arr() As String = s.Split("ㄉ")
					s = arr(0).Replace("'*","'%").Replace("*'","%'")
					sortOrder = arr(1)
				End If
			End If
			' Only customers of type 非代理 are searched, from the 监测数据库 source.
			t.Fill("Select * From YS_客户资料 where 客户类型='非代理' and " & s, "监测数据库")
			t.SetColVisibleWidth("品牌|258|一级行业|110|二级行业|110|三级行业|110|广告主|258")
			t.Sort = sortOrder
           
		End If

	End Sub

	''' <summary>
	''' On entry the grid is first emptied with a 1=2 fill and its sort cleared. If the box already
	''' holds text, the same search as on text change runs without the focus test.
	''' </summary>
	Sub Enter_f549b4a3(ByVal e As ControlEventArgs)

		Dim t As Table = Tables("录入窗口_Table1")
		t.Sort = ""
		t.Fill("Select * From YS_客户资料 where 1=2", "监测数据库")
		t.SetColVisibleWidth("品牌|258|一级行业|110|二级行业|110|三级行业|110|广告主|258")
		
		
		Dim sortOrder As String
		If e.Sender.Text<>"" Then
            
			
			Dim s As String = Functions.Execute("Filter_tj",t,e.Sender.Text)
			If s="" Then
				s = "1=2"
			Else
				Dim arr() As String = s.Split("ㄉ")
				s = arr(0).Replace("'*","'%").Replace("*'","%'")
				sortOrder = arr(1)
			End If
			t.Fill("Select * From YS_客户资料 where 客户类型='非代理' and " & s, "监测数据库")
			
			t.SetColVisibleWidth("品牌|258|一级行业|110|二级行业|110|三级行业|110|广告主|258")
			t.Sort = sortOrder
			
		End If

	End Sub

	Sub KeyDown_f549b4a3(ByVal e As ControlKeyEventArgs)

		If e.KeyCode = Keys.Up Then
			e.Form.Controls("NumericComboBox5").Select
		End If
		
		If e.KeyCode = Keys.Enter Then
			Dim t As Table = Tables("_录入")
			Dim tt As Table = Tables("录入窗口_Table1")
			' Enter copies the industries, advertiser and brand only when the search left exactly
			' one customer. With zero or several matches nothing changes. The brand goes into the
			' current cell through t.Value.
			If tt.Rows.Count = 1 Then
				t.Current("一级行业") = tt.Rows(0)("一级行业")
				t.Current("二级行业") = tt.Rows(0)("二级行业")
				t.Current("三级行业") = tt.Rows(0)("三级行业")
				t.Current("广告主") = tt.Rows(0)("广告主")
				t.Value = tt.Rows(0)("品牌")
			End If
		End If

	End Sub

	Sub Validating_f6fdc2b9(ByVal e As ControlEventArgs)

		Dim t As DataTable = Datatables("编辑审核主窗口_Table1")
		' Accepts pages 1 through TotalPages+1. The entered number is one-based and LoadPage is
		' zero-based, so entering 3 sets LoadPage 2.
		If e.Sender.Value<1 Or e.Sender.Value>t.TotalPages+1 Then
			e.Cancel = True
			MessageBox.Show("您刚才输入的页码已经超出数据范围! ","信息提示",MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
		Else
			t.LoadPage = e.Sender.Value - 1
			t.Load(True)
		End If

	End Sub

	Sub TextChanged_f87bbffe(ByVal e As ControlEventArgs)

		Functions.Execute("Filter",Tables("部门关联_Table1"),e.Sender.Text)

	End Sub

	Sub KeyDown_f87bbffe(ByVal e As ControlKeyEventArgs)

		' Same rule as the other search boxes: focus moves to the grid only when filtered rows
		' remain.
		If (e.KeyCode=Keys.Down Or e.KeyCode = Keys.Return) And Tables("部门关联_Table1").Rows.Count>0 Then
			e.Form.Controls("Table1").Select
		End If

	End Sub

End Module
