' Event handlers for a data-entry and statistics application, tied to forms by the controls they
' read. The lookup handlers work as a set for each entry box: Enter loads candidate rows into
' 录入窗口_Table1, TextChanged narrows them through the Filter function, and KeyDown accepts the
' choice into the _录入 table when exactly one row is left. Other handlers export charts and tables,
' delete saved statistic items, show machine details and set paper sizes. Option Compare Text
' makes the string "=" tests below case-insensitive, so "a4" matches "A4".
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.GlobalProperties
Imports System.Drawing.Imaging

Partial Public Module UserCode

	''' <summary>
	''' ToChartWH runs before the dialog opens, so Chart2 is prepared before it is saved; cancelling
	''' the dialog writes no file.
	''' </summary>
	Public Sub Click_6e0a2cfb(ByVal e As Foxtable.ControlEventArgs)
		Functions.Execute("ToChartWH")

		Dim Chart As WinForm.Chart = e.Form.Controls("Chart2")
		Dim SaveFileDialog As New System.Windows.Forms.SaveFileDialog
		SaveFileDialog.Filter = "图片文件|*.Wmf"

		If (SaveFileDialog.ShowDialog()=Windows.Forms.DialogResult.OK) Then
			Chart.SaveImage(SaveFileDialog.FileName,ImageFormat.Wmf)
		End If

	End Sub

	Public Sub Click_6e5d6f6d(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

	Public Sub Click_6e9501c9(ByVal e As Foxtable.ControlEventArgs)
		Dim TreeView1 As WinForm.TreeView = e.Form.Controls("TreeView1")
		' Focuses the tree first, so SelectedNode below reflects the tree the user is working in.
		TreeView1.Select
		Dim FileName,FileContext As String
		' Level 1 means a direct child of a root node; deeper or root nodes get the warning
		' instead.
		If TreeView1.SelectedNode.Level = 1 Then
			' This is a substring test on the comma-joined list of the three parent node names.
			If ("fz,jc,xl").Contains(TreeView1.SelectedNode.ParentNode.Name) Then
				If System.Windows.Forms.MessageBox.Show("确认要删除【" & TreeView1.SelectedNode.Text & "】吗 ? ","删除提示", MessageBoxButtons.OKCancel,MessageBoxIcon.Question) = DialogResult.OK Then
					Select Case TreeView1.SelectedNode.ParentNode.Name
						Case "fz"
							FileName = "FztjList.Txt"
						Case "jc"
							FileName = "JctjList.Txt"
						Case "xl"
							FileName = "XltjList.Txt"
					End Select
					' The item list is stored encrypted, so it is decrypted, edited and encrypted
					' again before it is written back.
					FileContext = FileSys.ReadAllText(ProjectPath & "Net\" & FileName)

					FileContext = EncryptFunction.DecryptText(FileContext,"YOUR_KEY_1","YOUR_KEY_2")
					' Removes the entry that the MailStr function returns for this node's index
					' and file, together with the carriage return before it.
					FileContext = FileContext.Replace(ChrW(13)&Functions.Execute("MailStr",TreeView1.SelectedNode.Index,FileName),"")
					FileContext = EncryptFunction.EncryptText(FileContext,"YOUR_KEY_1","YOUR_KEY_2")
					' False overwrites the file instead of appending. The tree node is removed
					' only after the file has been rewritten.
					FileSys.WriteAllText(ProjectPath & "Net\" & FileName,FileContext,false)
					TreeView1.SelectedNode.Remove
				End If
			Else
				System.Windows.Forms.MessageBox.Show("只有【分组统计】,【交叉统计】或【时间序列统计】节点下的自定义项目可以删除! ","信息提示", MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
			End If
		Else
			System.Windows.Forms.MessageBox.Show("只有【分组统计】,【交叉统计】或【时间序列统计】节点下的自定义项目可以删除! ","信息提示", MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
		End If

	End Sub

	Public Sub Click_6ef37702(ByVal e As Foxtable.ControlEventArgs)
		' The candidate-value form is opened only while SplitContainer2 is visible, which is
		' treated as being in entry mode.
		If e.Form.Controls("SplitContainer2").Visible = True Then
			' ColName is set before Open so that the value is already in place when the form
			' loads.
			Vars.Var("ColName") = "版面叠次"
			Forms("候选值").Open()
		Else
			System.Windows.Forms.MessageBox.Show("请先进入数据录入状态! ", "信息提示", MessageBoxButtons.OK,MessageBoxIcon.Exclamation)
		End If
	End Sub

	Public Sub Click_6fd0b0bb(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

	Public Sub Click_711434da(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

	Public Sub ValueChanged_7193b093(ByVal e As Foxtable.ControlEventArgs)
		' The chart is redrawn only when the output table has rows.
		If Tables("输出_Table1").Rows.Count > 0 Then
			Functions.Execute("ToChart")
		End If
	End Sub

	Public Sub AfterLoad_71bd1a5c(ByVal e As Foxtable.FormEventArgs)
		e.Form.Controls("Label7").Text = SysInfo.ComputerName
		e.Form.Controls("Label8").Text = SysInfo.OSFullName
		e.Form.Controls("Label9").Text = SysInfo.OSVersion
		e.Form.Controls("Label10").Text = SysInfo.UserName
		e.Form.Controls("Label11").Text = SysInfo.TotalPhysicalMemory
		e.Form.Controls("Label12").Text = SysInfo.AvailablePhysicalMemory

		' The hardware properties are read only after initialize has run, and that call is skipped
		' once Ready is true.
		If HardWareInfo.Ready = false Then
			HardWareInfo.initialize
		End If

		Dim BaseBoard As BaseBoard = HardWareInfo.BaseBoard
		e.Form.Controls("Label24").Text = BaseBoard.Manufacturer
		e.Form.Controls("Label25").Text = BaseBoard.Product
		e.Form.Controls("Label26").Text = BaseBoard.SerialNumber
		BaseBoard = Nothing

		Dim Bios As Bios = HardWareInfo.Bios
		e.Form.Controls("Label27").Text = Bios.Manufacturer
		e.Form.Controls("Label28").Text = Bios.SerialNumber
		Bios = Nothing

		Dim CPU As CPU = HardWareInfo.CPU
		e.Form.Controls("Label29").Text = CPU.Manufacturer
		' Removes every space from the CPU name, not only the leading and trailing ones.
		e.Form.Controls("Label30").Text = CPU.Name.Replace(" ","")
		e.Form.Controls("Label31").Text = CPU.Description
		e.Form.Controls("Label32").Text = CPU.ProcessorId
		CPU = Nothing

		Dim Disk As Disk = HardWareInfo.Disk
		e.Form.Controls("Label33").Text = Disk.Model
		e.Form.Controls("Label34").Text = Disk.Signature
		Disk = Nothing

	End Sub

	Public Sub Click_7209b524(ByVal e As Foxtable.ControlEventArgs)
		Tables("用户管理_Table2").AddNew
	End Sub

	Public Sub CheckedChanged_723d1cdf(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Controls("Panel1").Visible = e.Sender.Checked
	End Sub

	Public Sub Click_723f7e8d(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

	Public Sub Click_72620daa(ByVal e As Foxtable.ControlEventArgs)
		Dim SaveFileDialog As New System.Windows.Forms.SaveFileDialog
		SaveFileDialog.Filter = "Excel文件|*.Xls"
		Dim ColNames As String

		' ColNames collects every column caption with a leading comma, and Trim drops that comma.
		' For example, captions 品牌 and 数量 give ",品牌,数量", which becomes "品牌,数量".
		If (SaveFileDialog.ShowDialog()=Windows.Forms.DialogResult.OK) Then
			For Each TableCol As Col In Tables("输出_Table1").Cols
				ColNames &= "," & TableCol.Caption
			Next
			Functions.Execute("ToExcel",Tables("输出_Table1"),ColNames.Trim(","),"统计数据",SaveFileDialog.FileName,True)
		End If

	End Sub

	Public Sub ValueChanged_72b416bf(ByVal e As Foxtable.ControlEventArgs)
		Dim Width,Height As Integer
		Dim Value = e.Sender.Value

		' Portrait width and height for each named size; the A sizes are the ISO millimetre
		' figures. Any other value leaves both at 0.
		If Value = "A2" Then
			Width = 420
			Height = 594
		ElseIf Value = "A3" Then
			Width = 297
			Height = 420
		ElseIf Value = "A4" Then
			Width = 210
			Height = 297
		ElseIf Value = "A5" Then
			Width = 148
			Height = 210
		ElseIf Value = "B4" Then
			Width = 257
			Height = 364
		ElseIf Value = "B5" Then
			Width = 182
			Height = 257
		End If

		' "自定义" unlocks the two boxes and keeps whatever they hold. Every other value locks them
		' and writes the width and height above, which is 0 and 0 for an unlisted size.
		If e.Sender.Value = "自定义" Then
			e.Form.Controls("NumericComboBox1").Enabled = True
			e.Form.Controls("NumericComboBox2").Enabled = True
		Else
			e.Form.Controls("NumericComboBox1").Enabled = False
			e.Form.Controls("NumericComboBox2").Enabled = False
			e.Form.Controls("NumericComboBox1").Value = Width
			e.Form.Controls("NumericComboBox2").Value = Height
		End If
	End Sub

	Public Sub TextChanged_74038420(ByVal e As Foxtable.ControlEventArgs)
		Functions.Execute("Filter",Tables("录入窗口_Table1"),e.Sender.Text)
	End Sub

	Public Sub Enter_74038420(ByVal e As Foxtable.ControlEventArgs)
		Dim Table As Table = Tables("录入窗口_Table1")
		Table.Sort = ""
		' Candidates are limited to the brand and both industry levels typed in TextBox16 to
		' TextBox18. Single quotes are doubled so that a quote stays inside the SQL literal.
		Dim SqlStr = "Select * From YS_关联信息 where 品牌='"& Replace(e.Form.Controls("TextBox16").Value & "", "'", "''") & "' and 一级行业='"& Replace(e.Form.Controls("TextBox17").Value & "", "'", "''") & "' and 二级行业='"& Replace(e.Form.Controls("TextBox18").Value & "", "'", "''") & "'"
		Table.Fill(SqlStr,"监测数据库",True)
		' Shows only the 关联信息 column, at the given width.
		Table.SetColVisibleWidth("关联信息|846")
	End Sub

	Public Sub KeyDown_74038420(ByVal e As Foxtable.ControlKeyEventArgs)
		If e.KeyCode = Keys.Up Then
			e.Form.Controls("TextBox22").Select
		End If

		If e.KeyCode = Keys.Enter Then
			With Tables("_录入")
				Dim Table As Table = Tables("录入窗口_Table1")
				' A value is accepted only when filtering has left exactly one row; otherwise
				' Enter does nothing here.
				If Table.Rows.Count = 1 Then
					.Value = Table.Rows(0).Item("关联信息")
				End If
			End With
		End If
	End Sub

	Public Sub Click_74064071(ByVal e As Foxtable.ControlEventArgs)
		' Moves the current row one place down by swapping 序号 with the next row. For example, 3
		' and 4 become 4 and 3, and the re-sort places the rows in their new order.
		Dim Row As Row = Tables("视图_Table1").Current
		If Row IsNot Nothing Then
			Row("序号") = Row("序号") + 1
			Tables("视图_Table1").Position = Tables("视图_Table1").Position + 1
			Row = Tables("视图_Table1").Current
			If Row IsNot Nothing Then
				Row("序号") = Row("序号") - 1
			End If
			Tables("视图_Table1").Sort = "序号"
		End If
	End Sub

	''' <summary>
	''' Updates both series kept in Vars; any other value leaves their fit type unchanged.
	''' </summary>
	Public Sub ValueChanged_75dccebb(ByVal e As Foxtable.ControlEventArgs)
		If e.Sender.Value = "直线" Then
			Vars("s1").FitType = FitTypeEnum.Segment
			Vars("s2").FitType = FitTypeEnum.Segment
		ElseIf e.Sender.Value = "平滑曲线" Then
			Vars("s1").FitType = FitTypeEnum.Smooth
			Vars("s2").FitType = FitTypeEnum.Smooth
		ElseIf e.Sender.Value = "贝塞尔曲线" Then
			Vars("s1").FitType = FitTypeEnum.Bezier
			Vars("s2").FitType = FitTypeEnum.Bezier
		End If
	End Sub

	Public Sub Click_7607c692(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

	Public Sub TextChanged_76863835(ByVal e As Foxtable.ControlEventArgs)
		Functions.Execute("Filter",Tables("录入窗口_Table1"),e.Sender.Text)
	End Sub

	Public Sub Enter_76863835(ByVal e As Foxtable.ControlEventArgs)
		Dim Table As Table = Tables("录入窗口_Table1")
		Table.Sort = ""
		' The WHERE clause is taken as-is from Vars("Filter").
		Dim SqlStr = "Select * From 采集_规格列表 where " & Vars("Filter")
		Table.Fill(SqlStr,"监测数据库",True)
		Table.SetColVisibleWidth("规格|286|尺寸|240|高|100|宽|100|面积|120")

	End Sub

	Public Sub KeyDown_76863835(ByVal e As Foxtable.ControlKeyEventArgs)
		If e.KeyCode = Keys.Up Then
			e.Form.Controls("TextBox10").Select
		End If

		If e.KeyCode = Keys.Enter Then
			With Tables("_录入")
				Dim Table As Table = Tables("录入窗口_Table1")
				If Table.Rows.Count = 1 Then
					' The size fields are copied first so that raising the 广告条数 change event, and
					' then running Rows, works on the new dimensions.
					.Current("高") = Table.Rows(0).Item("高")
					.Current("宽") = Table.Rows(0).Item("宽")
					.Current("尺寸") = Table.Rows(0).Item("尺寸")
					.Current("面积") = Table.Rows(0).Item("面积")
					.DataTable.DataCols("广告条数").RaiseDataColChanged(.Current.DataRow)
					Functions.Execute("Rows")
					.Value = Table.Rows(0).Item("规格")
				End If
			End With
		End If
	End Sub

	Public Sub TextChanged_77260673(ByVal e As Foxtable.ControlEventArgs)
		' Each text edit replays Button6's click handler.
		e.Form.Controls("Button6").PerformClick
	End Sub

	Public Sub TextChanged_776ca82d(ByVal e As Foxtable.ControlEventArgs)
		Functions.Execute("Filter",Tables("录入窗口_Table1"),e.Sender.Text)
	End Sub

	Public Sub Enter_776ca82d(ByVal e As Foxtable.ControlEventArgs)
		Dim Table As Table = Tables("录入窗口_Table1")
		Table.Sort = ""
		Dim SqlStr = "Select * From YS_品牌部门 where 品牌='"& Replace(e.Form.Controls("TextBox16").Value & "", "'", "''") & "' and 一级行业='"& Replace(e.Form.Controls("TextBox17").Value & "", "'", "''") & "' and 二级行业='"& Replace(e.Form.Controls("TextBox18").Value & "", "'", "''") & "'"
		Table.Fill(SqlStr,"监测数据库",True)
		Table.SetColVisibleWidth("来源地|126|一级部门|240|二级部门|240|三级部门|240")

		' A 来源地 value already present in the box also pre-filters the freshly loaded candidates.
		Dim Value As String = e.Sender.Value
		If Value <> "" Then
			Table.Filter = "来源地='" & Value.Replace("'", "''") & "'"
		End If
	End Sub

	Public Sub KeyDown_776ca82d(ByVal e As Foxtable.ControlKeyEventArgs)
		If e.KeyCode = Keys.Up Then
			e.Form.Controls("TextBox23").Select
		End If

		If e.KeyCode = Keys.Enter Then
			With Tables("_录入")
				Dim Table As Table = Tables("录入窗口_Table1")
				If Table.Rows.Count = 1 Then
					' Copies the three department levels from the single match into the current
					' entry row, then stores 来源地 as the cell value.
					.Current("一级部门") = Table.Rows(0).Item("一级部门")
					.Current("二级部门") = Table.Rows(0).Item("二级部门")
					.Current("三级部门") = Table.Rows(0).Item("三级部门")
					.Value = Table.Rows(0).Item("来源地")
				End If
			End With
		End If
	End Sub

	Public Sub Click_777196c3(ByVal e As Foxtable.ControlEventArgs)
		e.Form.Close()
	End Sub

End Module
