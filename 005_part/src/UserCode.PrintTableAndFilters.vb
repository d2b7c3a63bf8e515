Option Compare Text
Imports Foxtable

Partial Public Module UserCode
	''' <summary>
	''' Reads the page-setup text file, splits it on carriage returns and applies it field by field
	''' to the current table's print settings. The file needs at least 39 lines, and each line's
	''' meaning is fixed by its position (0 to 38), not by the key before "=".
	''' </summary>
	Public Function APRINT_TABLE(ByVal ParamArray Args() As Object)
		Dim Path As String = GlobalProperties.ProjectPath & "Net\PageSetup.Txt"
		Dim s As String = GlobalProperties.FileSys.ReadAllText(Path)
		Dim Strings As String() = s.Split(vbCr)
		With GlobalProperties.CurrentTable.PrintInfo
			' Each value is the text after the first "=", so "PaperKind=9" gives "9". A line with
			' no "=" makes IndexOf return -1, and the whole line is then taken as the value.
			.PaperKind = CInt(Strings(0).Substring(Strings(0).IndexOf("=") + 1))
			.PaperWidth = CDbl(Strings(1).Substring(Strings(1).IndexOf("=") + 1))
			.PaperHeight = CDbl(Strings(2).Substring(Strings(2).IndexOf("=") + 1))
			.LandScape = CBool(Strings(3).Substring(Strings(3).IndexOf("=") + 1))
			.LeftMargin = CDbl(Strings(4).Substring(Strings(4).IndexOf("=") + 1))
			.RightMargin = CDbl(Strings(5).Substring(Strings(5).IndexOf("=") + 1))
			.TopMargin = CDbl(Strings(6).Substring(Strings(6).IndexOf("=") + 1))
			.BottomMargin = CDbl(Strings(7).Substring(Strings(7).IndexOf("=") + 1))
			.Title = Strings(8).Substring(Strings(8).IndexOf("=") + 1)
			' Font lines hold "name,size,style", where style is the integer FontStyle value. For
			' example "宋体,12,1" gives a 12-point bold 宋体 font. An empty value leaves the existing
			' title font unchanged.
			Dim str As String = Strings(9).Substring(Strings(9).IndexOf("=") + 1)
			If str <> "" Then
				Dim sa As String() = str.Split(",")
				Dim name As String = sa(0)
				Dim fsize As Integer = CInt(sa(1))
				Dim style As FontStyle = CType(CInt(sa(2)), FontStyle)
				.TitleFont = New Font(name, fsize, style)
			End If
			' Three consecutive lines (10 to 12) are joined with "|", so empty parts still leave
			' their separators; "", "", "Page" gives "||Page". The page header and footer below
			' are built the same way.
			.SubTitle = Strings(10).Substring(Strings(10).IndexOf("=") + 1) & "|" & _
						  Strings(11).Substring(Strings(11).IndexOf("=") + 1) & "|" & _
						  Strings(12).Substring(Strings(12).IndexOf("=") + 1)
			str = Strings(13).Substring(Strings(13).IndexOf("=") + 1)
			If str <> "" Then
				Dim sa As String() = str.Split(",")
				Dim name As String = sa(0)
				Dim fsize As Integer = CInt(sa(1))
				Dim style As FontStyle = CType(CInt(sa(2)), FontStyle)
				.SubtitleFont = New Font(name, fsize, style)
			End If
			.SpaceAfterTitle = CInt(Strings(14).Substring(Strings(14).IndexOf("=") + 1))
			.SpaceAfterSubtitle = CInt(Strings(15).Substring(Strings(15).IndexOf("=") + 1))
			.PrintTitle = CBool(Strings(16).Substring(Strings(16).IndexOf("=") + 1))
			.OnlyPrintTitleOnFirstPage = CBool(Strings(17).Substring(Strings(17).IndexOf("=") + 1))
			.RepeatFixedRows = Not CBool(Strings(18).Substring(Strings(18).IndexOf("=") + 1))
			.PageHeader = Strings(19).Substring(Strings(19).IndexOf("=") + 1) & "|" & _
						  Strings(20).Substring(Strings(20).IndexOf("=") + 1) & "|" & _
						  Strings(21).Substring(Strings(21).IndexOf("=") + 1)
			str = Strings(22).Substring(Strings(22).IndexOf("=") + 1)
			If str <> "" Then
				Dim sa As String() = str.Split(",")
				Dim name As String = sa(0)
				Dim fsize As Integer = CInt(sa(1))
				Dim style As FontStyle = CType(CInt(sa(2)), FontStyle)
				.PageHeaderFont = New Font(name, fsize, style)
			End If
			.SpaceAfterPagerHeader = CInt(Strings(23).Substring(Strings(23).IndexOf("=") + 1))
			.PageHeaderLine = CBool(Strings(24).Substring(Strings(24).IndexOf("=") + 1))
			.PageFooter = Strings(25).Substring(Strings(25).IndexOf("=") + 1) & "|" & _
						  Strings(26).Substring(Strings(26).IndexOf("=") + 1) & "|" & _
						  Strings(27).Substring(Strings(27).IndexOf("=") + 1)
			str = Strings(28).Substring(Strings(28).IndexOf("=") + 1)
			If str <> "" Then
				Dim sa As String() = str.Split(",")
				Dim name As String = sa(0)
				Dim fsize As Integer = CInt(sa(1))
				Dim style As FontStyle = CType(CInt(sa(2)), FontStyle)
				.PageFooterFont = New Font(name, fsize, style)
			End If
			.SpaceBeforePagerFooter = CInt(Strings(29).Substring(Strings(29).IndexOf("=") + 1))
			.PageFooterLine = CBool(Strings(30).Substring(Strings(30).IndexOf("=") + 1))
			.PrintHeader = CBool(Strings(31).Substring(Strings(31).IndexOf("=") + 1))
			.PrintFooter = CBool(Strings(32).Substring(Strings(32).IndexOf("=") + 1))

			.OnlySelectedRows = CBool(Strings(33).Substring(Strings(33).IndexOf("=") + 1))
			.Renumber = CBool(Strings(34).Substring(Strings(34).IndexOf("=") + 1))
			.PrintFixedCols = CBool(Strings(35).Substring(Strings(35).IndexOf("=") + 1))
			.FitIntoPage = CBool(Strings(36).Substring(Strings(36).IndexOf("=") + 1))
			.ExtendLastCol = CBool(Strings(37).Substring(Strings(37).IndexOf("=") + 1))
			.AdjustFontSize = CBool(Strings(38).Substring(Strings(38).IndexOf("=") + 1))
		End With
	End Function

	''' <summary>
	''' Args(0) must be a complete SELECT that already ends in a WHERE condition, because " and ..."
	''' is appended to it. Args(1) is a column name. For example "select distinct 媒体 from t where
	''' 1=1" with 媒体 becomes "... where 1=1 and 媒体&lt;&gt;'' and 媒体 is not null order by 媒体". The
	''' result is not returned; it is stored in the "List" and "Value" variables for the caller to
	''' read afterwards.
	''' </summary>
	Public Function AQUERY(ByVal ParamArray Args() As Object)
		Dim cmd As New SQLCommand
		cmd.ConnectionName = "监测数据库"
		cmd.CommandText = Args(0) & " and " & Args(1) & "<>'' and " & Args(1) & " is not null order by " & Args(1)
		Dim dt As DataTable = cmd.ExecuteReader()
		' With no matching rows, both variables are reset to "" so that a previous call's values
		' do not remain.
		If dt.DataRows.Count = 0 Then
			GlobalProperties.Vars.Var("List") = ""
			GlobalProperties.Vars.Var("Value") = ""
		Else
			GlobalProperties.Vars.Var("List") = dt.GetComboListString(Args(1), "", "")
			' Because the rows are ordered by the column, "Value" is the lowest value in that
			' order.
			GlobalProperties.Vars.Var("Value") = dt.DataRows(0).Item(Args(1))
		End If
	End Function

	''' <summary>
	''' Builds a filter expression that matches the current row of the given table on every visible
	''' column. Each clause is prefixed with " and ", and the first prefix is stripped at the end.
	''' </summary>
	Public Function AROWFILTER(ByVal ParamArray Args() As Object)
		Dim tb As Table = Args(0)
		Dim r As Row = tb.Current
		Dim s As String
		For Each c As Col In tb.Cols
			If c.Visible Then
				If c.DataCol.IsString Then
					' A blank string cell matches both empty and null values, for example "(名称=''
					' or 名称 Is Null)".
					If r.Item(c.Name).Trim = "" Then
						s = s & " and (" & c.Name & "='' or " & c.Name & " Is Null)"
					Else
						' Single quotes are doubled, so O'Neil becomes 名称='O''Neil'.
						s = s & " and " & c.Name & "='" & (r.Item(c.Name) & "").Replace("'", "''") & "'"
					End If
				ElseIf r.IsNull(c.Name) Then
					s = s & " and " & c.Name & " Is Null"
				ElseIf c.DataCol.IsDate Then
					' Dates are quoted, while numbers (below) are written unquoted.
					s = s & " and " & c.Name & "='" & r.Item(c.Name) & "'"
				Else
					s = s & " and " & c.Name & "=" & r.Item(c.Name)
				End If
			End If
		Next
		' Removes the five characters " and " that lead the first clause, so " and a=1 and b='x'"
		' becomes "a=1 and b='x'".
		s = s.Remove(0, 5)
		Return s
	End Function

	''' <summary>
	''' Syncs checkboxes and width/height editability with the current row of the _录入 table. Nothing
	''' happens when there is no current row.
	''' </summary>
	Public Function AROWS(ByVal ParamArray Args() As Object)
		Dim RR As Row = GlobalProperties.Tables("_录入").Current
		If Not RR Is Nothing Then
			With GlobalProperties.Tables("_录入")
				GlobalProperties.Forms("主窗口").Controls("CheckBox1").Checked = IIf(RR.Item("是否地区版") = "是", True, False)
				GlobalProperties.Forms("主窗口").Controls("CheckBox2").Checked = IIf(RR.Item("纸质") = "铜版纸", True, False)
				' A 规格 containing "异型" copies the Jgxs variable into 价格系数 and unlocks 高 and 宽. Any
				' other 规格 locks them.
				If RR.Item("规格").Contains("异型") Then
					.Current.Item("价格系数") = GlobalProperties.Vars.Var("Jgxs")
					.Cols("高").AllowEdit = True
					.Cols("宽").AllowEdit = True
				Else
					.Cols("高").AllowEdit = False
					.Cols("宽").AllowEdit = False
				End If
			End With
			' The input window's controls are updated only while that window is open.
			If GlobalProperties.Forms("录入窗口").Opened Then
				With GlobalProperties.Forms("录入窗口")
					.Controls("CheckBox1").Checked = IIf(RR.Item("是否地区版") = "是", True, False)
					.Controls("CheckBox2").Checked = IIf(RR.Item("纸质") = "铜版纸", True, False)
					.Controls("CheckBox3").Checked = IIf(RR.Item("ID") = 1, True, False)
					' Enabled numeric boxes are shown white on black. Disabled ones are shown grey
					' on Gainsboro, to match the column lock above.
					If RR.Item("规格").Contains("异型") Then
						.Controls("NumericComboBox1").Enabled = True
						.Controls("NumericComboBox2").Enabled = True
						.Controls("NumericComboBox1").BackColor = Color.White
						.Controls("NumericComboBox2").BackColor = Color.White
						.Controls("NumericComboBox1").ForeColor = Color.Black
						.Controls("NumericComboBox2").ForeColor = Color.Black
					Else
						.Controls("NumericComboBox1").Enabled = False
						.Controls("NumericComboBox2").Enabled = False
						.Controls("NumericComboBox1").BackColor = Color.Gainsboro
						.Controls("NumericComboBox2").BackColor = Color.Gainsboro
						.Controls("NumericComboBox1").ForeColor = Color.Gray
						.Controls("NumericComboBox2").ForeColor = Color.Gray
					End If
				End With
			End If
		End If
	End Function

	''' <summary>
	''' Builds a SET list such as "a='x',b=Null,c=3" from DataRow Args(1), using the visible columns
	''' of table Args(0).
	''' </summary>
	Public Function AROWUPDATE(ByVal ParamArray Args() As Object)
		Dim tb As Table = Args(0)
		Dim r As DataRow = Args(1)
		Dim s As String
		For Each c As Col In tb.Cols
			If c.Visible Then
				If c.DataCol.IsString Then
					' String columns are always quoted, and a null string becomes '' through the &
					' "" concatenation, so they are never written as Null.
					s = s & "," & c.Name & "='" & (r.Item(c.Name) & "").Replace("'", "''") & "'"
				ElseIf r.IsNull(c.Name) Then
					s = s & "," & c.Name & "=Null"
				ElseIf c.DataCol.IsDate Then
					s = s & "," & c.Name & "='" & r.Item(c.Name) & "'"
				Else
					s = s & "," & c.Name & "=" & r.Item(c.Name)
				End If
			End If
		Next
		' Strips the leading comma, so ",a='x',b=1" becomes "a='x',b=1".
		s = s.TrimStart(",")
		Return s
	End Function
	''' <summary>
	''' Returns the visible column names of table Args(0) in order, joined by commas, for example
	''' "A,B,C".
	''' </summary>
	Public Function ASORT(ByVal ParamArray Args() As Object)
		Dim s As String
		For Each c As Col In Args(0).Cols
			If c.Visible = True Then
				s = s & "," & c.Name
			End If
		Next
		s = s.TrimStart(",")
		Return s
	End Function
	''' <summary>
	''' Checks whether condition Args(0) is valid by running it against YS_广告数据, limited to rows
	''' whose _Identify is null. The reader is never read. When execution throws, a warning is shown
	''' and "NO" is returned; otherwise the function ends without a Return and yields Nothing.
	''' Finally closes the connection on both paths.
	''' </summary>
	Public Function ASQL(ByVal ParamArray Args() As Object)
		Dim conn As String = GlobalProperties.Connections("监测数据库").ConnectionString
		Dim cnn As New System.Data.OleDb.OleDbConnection(conn)
		cnn.Open() '打开数据库
		' The condition is wrapped in parentheses so an "or" inside it cannot escape the _Identify
		' test: "a=1 or b=2" becomes "[_Identify] is null and (a=1 or b=2)".
		Dim command As New System.Data.OleDb.OleDbCommand("Select * From YS_广告数据 where [_Identify] is null and (" & Args(0) & ")", cnn)
		Try
			Dim reader As System.Data.OleDb.OleDbDataReader = command.ExecuteReader()
		Catch ex As Exception
			MessageBox.Show("查询条件有误, 请重新设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return "NO"
		Finally
			cnn.Close()
		End Try
	End Function
	''' <summary>
	''' Works like AROWFILTER, but the columns come from the comma list Args(1), and every value is
	''' treated as a string taken from row Args(0).
	''' </summary>
	Public Function ASTRFILTER(ByVal ParamArray Args() As Object)
		Dim r As Row = Args(0)
		Dim s As String
		Dim Strs As String() = Args(1).Split(",")
		For Each str As String In Strs
			If r.Item(str) = "" Then
				s = s & " and (" & str & "='' or " & str & " is null)"
			Else
				s = s & " and " & str & "='" & (r.Item(str) & "").Replace("'", "''") & "'"
			End If
		Next
		s = s.Remove(0, 5)
		Return s
	End Function
End Module
