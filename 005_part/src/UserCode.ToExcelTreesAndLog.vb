' Exports a Foxtable table to an Excel sheet, sets up an image column from an encrypted settings
' file, turns checked tree nodes into path strings, and writes a user action to a log table. The
' export opens or creates the workbook and sheet. It then briefly limits the table's visible
' columns to the requested ones so the sheet header covers only those. After that it writes styled
' rows, an optional summary row and an optional chart image, and saves. The path builder uses the
' TreeChecks function's count of checked children to decide whether a checked node ends a path or
' is descended into.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Imports System.Drawing

Partial Public Module UserCode


    ''' <summary>
    ''' Args holds, in order: the table, a comma-separated column list, the sheet name, the file
    ''' path, and a flag where False appends below existing sheet content and True empties the sheet
    ''' first. Each list entry is resolved to a real column name through the CtoN function.
    ''' </summary>
    Function ATOEXCEL(ByVal Args() As Object)
        Dim t As Table = Args(0)
        Dim m As String

        Dim a() As String = Args(1).Split(",")
        Dim i, j As Integer
        Dim book As XLS.Book
        Dim styles() As XLS.Style
        Dim sheet As XLS.Sheet
        Dim sheetnames As String

        ' This check runs before anything is built, so nothing is lost when the file cannot be
        ' written.
        If GlobalProperties.FileIsOpened(Args(3)) = True Then
            MessageBox.Show("目标文件处于打开状态, 系统无法保存! 请将其关闭后重新导出本表数据! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        If a.Length > 256 Then
            MessageBox.Show("Excel表最多只能有256列! 您选择的数据列已经大于此数目, 系统无法导出! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If

        book = New XLS.Book
        Dim r As Integer = 0
        If GlobalProperties.FileSys.FileExists(Args(3)) Then
            book = New XLS.Book(Args(3))
            For i = 0 To book.Sheets.Count - 1
                sheetnames &= "," & book.Sheets(i).Name
            Next
            ' The sheet names form a list that begins with a comma. Wrapping both sides in commas
            ' makes this a whole-name match, so a sheet "A" is not found inside "AB".
            If (sheetnames & ",").Contains("," & Args(2) & ",") = False Then
                sheet = book.Sheets.Add(Args(2))
            Else

                sheet = book.Sheets(Args(2))
                If Args(4) = False Then
                    ' Appending leaves one blank row. If the sheet has 10 rows, the header goes at
                    ' row 11 and row 10 stays empty.
                    r = sheet.Rows.Count + 1
                Else
                    ' Rows are removed from the bottom up so the indexes still to visit do not
                    ' shift. Merged regions are cleared too, since removing rows does not clear
                    ' them.
                    For i = sheet.Rows.Count - 1 To 0 Step -1
                        sheet.Rows.RemoveAt(i)
                    Next
                    sheet.ClearMergedCells()
                End If
            End If
        Else
            ' A new workbook reuses and renames its first sheet instead of adding one.
            sheet = book.Sheets(0)
            sheet.Name = Args(2)

        End If
        book.DefaultFont = New Font("宋体", 9)
        sheet.ShowGridLines = False

        ' The styles are used by index: 0 is plain, 1 has two decimals, 2 is a percentage, 3 is a
        ' date, 4 is the header (bold white on teal, centered) and 5 is a highlighted percentage.
        ' The loop gives indexes 0 to 5 thin gray borders.
        ReDim styles(6)
        For i = 0 To 5
            styles(i) = book.NewStyle
            styles(i).BorderTop = XLS.LineStyleEnum.Thin
            styles(i).BorderBottom = XLS.LineStyleEnum.Thin
            styles(i).BorderLeft = XLS.LineStyleEnum.Thin
            styles(i).BorderRight = XLS.LineStyleEnum.Thin

            styles(i).BorderColorTop = Color.Gray
            styles(i).BorderColorBottom = Color.Gray
            styles(i).BorderColorLeft = Color.Gray
            styles(i).BorderColorRight = Color.Gray
        Next
        styles(1).Format = Format("0.00")
        styles(2).Format = Format("0.00%")
        styles(3).Format = Format("yyyy-MM-dd")
        styles(4).AlignHorz = XLS.AlignHorzEnum.Center
        styles(4).AlignVert = XLS.AlignVertEnum.Center
        styles(4).BackColor = Color.Teal
        styles(4).ForeColor = Color.White
        styles(4).Font = New Font("宋体", 9, FontStyle.Bold)

        styles(5).Format = Format("0.00%")
        styles(5).BackColor = System.Drawing.Color.Tomato
        styles(5).AlignHorz = XLS.AlignHorzEnum.Right

        RibbonMenu.StatusBar.Message1 = "数据导出中"
        ' DoEvents lets the status bar repaint before the long export starts.
        Application.DoEvents()

        t.StopRedraw()
        Dim n As Integer
        ' The loop records the currently visible columns in m and hides every column.
        ' CreateSheetHeader then runs while only the requested columns show, so the header covers
        ' just those. The loop after it restores the original visibility with the same whole-name
        ' test.
        For Each col As Col In t.Cols
            If col.Visible = True Then
                m &= "," & col.Name
                col.Visible = False
            End If
        Next
        For i = 0 To a.Length - 1
            t.Cols(GlobalProperties.Functions.Execute("CtoN", t, a(i))).Visible = True
        Next
        t.AutoSizeCols(2)
        t.CreateSheetHeader(sheet, r, 0, True)
        For Each col As Col In t.Cols
            If (m & ",").Contains("," & col.Name & ",") Then
                col.Visible = True
            Else
                col.Visible = False
            End If
        Next
        t.ResumeRedraw()

        ' Every header row gets the header style, since HeaderRows can be more than one. r then
        ' moves past the header so data starts directly below it.
        For i = 0 To a.Length - 1
            For n = 0 To t.HeaderRows - 1
                sheet(r + n, i).Style = styles(4)
            Next
        Next
        r += t.HeaderRows

        RibbonMenu.StatusBar.ProgressBar.Visible = True
        RibbonMenu.StatusBar.ProgressBar.Maximum = t.Rows.Count
        For j = 0 To t.Rows.Count - 1
            For i = 0 To a.Length - 1
                ' m now holds the resolved column name for the current cell.
                m = GlobalProperties.Functions.Execute("CtoN", t, a(i))
                sheet(r + j, i).Value = t.Rows(j)(m)
                sheet(r + j, i).Style = styles(0)
                If t.Cols(m).DataCol.IsDate = True Then
                    sheet(r + j, i).Style = styles(3)
                ElseIf t.Cols(m).DataCol.IsNumeric = True Then
                    ' Numeric zeros are left blank. Name patterns pick the percentage format,
                    ' other non-integer numeric types get two decimals, and integer types keep the
                    ' plain style.
                    If t.Rows(j)(m) = 0 Then
                        sheet(r + j, i).Value = Nothing
                    ElseIf m.Contains("stp") Or m.Contains("cle") Or m.Contains("gpr") Or m.Contains("gdr") Or m.Contains("hp") Or m.Contains("vp") Or m.Contains("jgbl") Or m.Contains("febl") Or m.Contains("jgbh") Or m.Contains("febh") Or m.Contains("zzl") Or m.Contains("广告占版率") Or m.EndsWith("贡献率") Or m.EndsWith("占比") Or m.EndsWith("份额") Or m.EndsWith("增幅") Then
                        sheet(r + j, i).Style = styles(2)
                    ElseIf Not t.Cols(m).DataCol.DataType.Name.Contains("Int") Then
                        sheet(r + j, i).Style = styles(1)
                    End If
                End If
                ' If the first cell of the table's last row holds the marker text, a febl column's
                ' cell is highlighted when its companion flag column equals 1. The companion name
                ' replaces "febl" with "bs" and keeps the one character after it, so "xfebl2"
                ' becomes "xbs2".
                If CStr(t(t.Rows.Count - 1, 0)) = "最高份额客户数量" AndAlso m.Contains("febl") Then
                    Dim w As String
                    w = m.Substring(0, m.IndexOf("febl")) & "bs" & m.Substring(m.IndexOf("febl") + 4, 1)
                    If t.Rows(j)(w) = 1 Then
                        sheet(r + j, i).Style = styles(5)
                    End If
                End If

            Next
            RibbonMenu.StatusBar.ProgressBar.Value = j + 1
            Application.DoEvents()
            ' With 200 rows, the message shows 25.00% after row 50.
            RibbonMenu.StatusBar.Message2 = " " & Format((j + 1) / t.Rows.Count, "Percent")
            Application.DoEvents()
        Next

        RibbonMenu.StatusBar.ProgressBar.Visible = False
        RibbonMenu.StatusBar.Message2 = ""
        RibbonMenu.StatusBar.Message1 = "保存中..."
        Application.DoEvents()
        ' The last sheet row is restyled and turned into a summary. Its first three columns merge
        ' into one label cell. Each febl column's flag total then goes into the next column from 3
        ' onward, counted by febl order rather than the column's place in the export. A zero total
        ' leaves the cell blank but still uses up its column.
        If t.Rows.Count > 0 AndAlso CStr(t(t.Rows.Count - 1, 0)) = "最高份额客户数量" Then
            r = sheet.Rows.Count - 1
            For i = 0 To a.Length - 1
                sheet(r, i).Style = styles(0)
            Next
            sheet(r, 0).Value = "最高份额客户数量"
            sheet.MergeCell(r, 0, 1, 3)
            sheet(r, 0).Style = styles(4)
            Dim u As Integer
            Dim x As String
            u = 3
            For i = 0 To a.Length - 1
                m = GlobalProperties.Functions.Execute("CtoN", t, a(i))
                If m.Contains("febl") Then
                    x = "Sum(" & m.Substring(0, m.IndexOf("febl")) & "bs" & m.Substring(m.IndexOf("febl") + 4, 1) & ")"
                    If t.Compute(x) > 0 Then
                        sheet(r, u).Value = t.Compute(x)
                    End If
                    u += 1
                End If
            Next
        End If
        ' A chart image is added only when Button8 on the 输出 form has focus and 输出_Table1 has
        ' rows. ToChartWH runs first, and then Chart2's image goes one blank row below the last
        ' row.
        If GlobalProperties.Forms("输出").Controls("Button8").Focused AndAlso GlobalProperties.Tables("输出_Table1").Rows.Count > 0 Then

            GlobalProperties.Functions.Execute("ToChartWH")
            Dim c2 As WinForm.Chart = GlobalProperties.Forms("输出").Controls("Chart2")
            r = sheet.Rows.Count + 1
            sheet(r, 0).Value = New XLS.Picture(c2.GetImage, 0, 0, c2.Width, c2.Height)
        End If
        book.Save(Args(3))
        RibbonMenu.StatusBar.Reset()
        Return Nothing
    End Function
    Function ATPSZ(ByVal Args() As Object)
        ' Args(0) names the data table whose 原稿图片 column is set up. If decryption throws, s
        ' becomes "False", the same as an explicit "False" setting, and the column is left
        ' unchanged.
        Dim f As String = GlobalProperties.ProjectPath & "Net\DefaultJpg.Ini"
        If GlobalProperties.FileSys.FileExists(f) = True Then
            Dim s As String
            Try
                s = EncryptFunction.DecryptText(GlobalProperties.FileSys.ReadAllText(f), "<ENCRYPTION_KEY>", "<ENCRYPTION_SALT>")

            Catch ex As Exception
                s = "False"
            End Try
            If s <> "False" Then
                Dim col As DataCol = GlobalProperties.DataTables(Args(0)).DataCols("原稿图片")
                col.ExtendType = ExtendTypeEnum.Img
                ' Fields are separated by "ㄉ", and the first one is the remote flag. Remote
                ' storage reads the FTP host, account and password from the next three fields.
                ' Local storage reads a default folder from the second field.
                Dim fields = s.Split("ㄉ")
                Dim B As Boolean = fields(0) '选择是否远程
                col.Remote = B
                If B = True Then
                    col.FTPClient.Host = fields(1)
                    col.FTPClient.Account = fields(2)
                    col.FTPClient.Password = fields(3)
                Else
                    col.DefaultFolder = fields(1)
                End If

            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts only the direct children that are checked, not deeper descendants.
    ''' </summary>
    Function ATREECHECKS(ByVal Args() As Object)
        Dim tr As WinForm.TreeNode = Args(0)
        Dim i As Integer = 0
        For Each n As WinForm.TreeNode In tr.Nodes
            If n.Checked = True Then
                i += 1
            End If
        Next
        Return i
    End Function
    ''' <summary>
    ''' Builds a string of paths: node names joined by ";" down to four levels, with paths separated
    ''' by "|". A checked node ends a path when it has no children or none of them are checked;
    ''' otherwise its checked children are examined. For example, checked A with a checked leaf B
    ''' and an unchecked C gives "A;B". Unchecked nodes drop their whole branch, and at the fourth
    ''' level every checked node is emitted.
    ''' </summary>
    Function ATREEVALUE(ByVal Args() As Object)
        Dim tv As WinForm.TreeView = Args(0)

        Dim paths As String
        For Each tn As WinForm.TreeNode In tv.Nodes
            If tn.Checked = True Then
                If tn.Nodes.Count = 0 Or GlobalProperties.Functions.Execute("TreeChecks", tn) = 0 Then
                    paths &= tn.Name & "|"
                Else
                    ' The child collection is fetched again by looking the node's name up in its
                    ' parent's nodes.
                    Dim o As WinForm.TreeNode = tv.Nodes(tn.Name)
                    For Each tn1 As WinForm.TreeNode In o.Nodes
                        If tn1.Checked = True Then
                            If tn1.Nodes.Count = 0 Or GlobalProperties.Functions.Execute("TreeChecks", tn1) = 0 Then
                                paths &= tn.Name & ";" & tn1.Name & "|"
                            Else
                                Dim p As WinForm.TreeNode = o.Nodes(tn1.Name)
                                For Each tn2 As WinForm.TreeNode In p.Nodes
                                    If tn2.Checked = True Then
                                        If tn2.Nodes.Count = 0 Or GlobalProperties.Functions.Execute("TreeChecks", tn2) = 0 Then
                                            paths &= tn.Name & ";" & tn1.Name & ";" & tn2.Name & "|"
                                        Else
                                            Dim q As WinForm.TreeNode = p.Nodes(tn2.Name)
                                            For Each tn3 As WinForm.TreeNode In q.Nodes
                                                If tn3.Checked = True Then
                                                    paths &= tn.Name & ";" & tn1.Name & ";" & tn2.Name & ";" & tn3.Name & "|"
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' The trailing separator is removed. If nothing was checked, paths is never assigned and
        ' Nothing is returned.
        If paths <> "" Then paths = paths.Trim("|")
        Return paths
    End Function
    Function AUSERRZ(ByVal Args() As Object)

        ' The timestamp comes from the database through the Data function. CONVERT style 120
        ' formats it as yyyy-mm-dd hh:mi:ss.
        Dim dt As Foxtable.DataTable = GlobalProperties.Functions.Execute("Data", "select CONVERT(varchar,getdate(),120) as rq")
        Dim sqm As New SQLCommand
        sqm.ConnectionName = "监测数据库"
        ' Single quotes in the user name and the Args(0) text are doubled so they stay inside the
        ' SQL string literals. The timestamp is inserted exactly as returned.
        sqm.CommandText = "insert into User_日志(用户名,日期,操作内容) Values('" & Replace(CStr(GlobalProperties.Vars.Var("User")), "'", "''") & "','" & dt.DataRows(0)("rq") & "','" & Replace(CStr(Args(0)), "'", "''") & "')"
        sqm.ExecuteNonQuery()
    End Function
End Module
