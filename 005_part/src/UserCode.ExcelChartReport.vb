' Produces Excel output for the current Foxtable table through Office interop. Two lookups turn
' user-facing text into Excel values: a chart category and subtype pair becomes a chart-type code,
' and a column number becomes its letter name. A series routine reads a saved settings file to set
' data labels, split value and per-category colouring on one chart series, and passes the series
' on to "App_Wgsz". The export routine writes the visible columns to a temporary workbook through
' "ToExcel" and merges repeated values in leading text columns. It then applies page setup from
' PageSetup.Txt and previews, prints or saves according to a mode held in table "_查询", calling
' "App_Chart" in the chart modes.
Option Compare Text
Imports System
Imports System.Windows.Forms
Imports Foxtable
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Module UserCode


    ''' <summary>
    ''' Args(0) picks the category block and Args(1) is matched only inside it, giving an Excel
    ''' XlChartType value. An unknown pair leaves the Integer at 0, which is returned. The return
    ''' type is undeclared, so callers get an Object.
    ''' </summary>
    Public Function AAPP_CHARTTYPE(ByVal Args() As Object)

        Dim intChartType As Integer

        Select Case Args(0)
            Case "柱形图"
                Select Case Args(1)
                    Case "簇状柱形图"
                        intChartType = 51 '簇状柱形图
                    Case "三维簇状柱形图"
                        intChartType = 54 '三维簇状柱形图
                    Case "堆积柱形图"
                        intChartType = 52 '堆积柱形图
                    Case "三维堆积柱形图"
                        intChartType = 55 '三维堆积柱形图
                    Case "百分比堆积柱形图"
                        intChartType = 53 '百分比堆积柱形图
                    Case "三维百分比堆积柱形图"
                        intChartType = 56 '三维百分比堆积柱形图
                    Case "三维柱形图"
                        ' The plain 3-D types use the library's negative codes (-4100, -4101,
                        ' -4102, -4098), unlike the positive codes around them.
                        intChartType = -4100 '三维柱形图
                End Select

            Case "条形图"
                Select Case Args(1)
                    Case "簇状条形图"
                        intChartType = 57 '簇状条形图
                    Case "三维簇状条形图"
                        intChartType = 60 '三维簇状条形图
                    Case "堆积条形图"
                        intChartType = 58 '堆积条形图
                    Case "三维堆积条形图"
                        intChartType = 61 '三维堆积条形图
                    Case "百分比堆积条形图"
                        intChartType = 59 '百分比堆积条形图
                    Case "三维百分比堆积条形图"
                        intChartType = 62 '三维百分比堆积条形图
                End Select

            Case "折线图"
                Select Case Args(1)
                    Case "折线图"
                        intChartType = 4 '折线图
                    Case "数据点折线图"
                        intChartType = 65 '数据点折线图
                    Case "堆积折线图"
                        intChartType = 63 '堆积折线图
                    Case "堆积数据点折线图"
                        intChartType = 66 '堆积数据点折线图
                    Case "百分比堆积折线图"
                        intChartType = 64 '百分比堆积折线图
                    Case "百分比堆积数据点折线图"
                        intChartType = 67 '百分比堆积数据点折线图
                    Case "三维折线图"
                        intChartType = -4101 '三维折线图
                End Select

            Case "饼图"
                Select Case Args(1)
                    Case "饼图"
                        intChartType = 5 '饼图
                    Case "分离型饼图"
                        intChartType = 69 '分离型饼图
                    Case "三维饼图"
                        intChartType = -4102 '三维饼图
                    Case "三维分离型饼图"
                        intChartType = 70 '三维分离型饼图
                    Case "复合饼图"
                        intChartType = 68 '复合饼图
                    Case "复合条饼图"
                        intChartType = 71 '复合条饼图
                End Select

            Case "面积图"
                Select Case Args(1)
                    Case "面积图"
                        intChartType = 1 '面积图
                    Case "三维面积图"
                        intChartType = -4098 '三维面积图
                    Case "堆积面积图"
                        intChartType = 76 '堆积面积图
                    Case "三维堆积面积图"
                        intChartType = 78 '三维堆积面积图
                    Case "百分比堆积面积图"
                        intChartType = 77 '百分比堆积面积图
                    Case "三维百分比堆积面积图"
                        intChartType = 79 '三维百分比堆积面积图
                End Select

            Case "圆柱图"
                Select Case Args(1)
                    Case "柱形圆柱图"
                        intChartType = 92 '柱形圆柱图
                    Case "条形圆柱图"
                        intChartType = 95 '条形圆柱图
                    Case "堆积柱形圆柱图"
                        intChartType = 93 '堆积柱形圆柱图
                    Case "堆积条形圆柱图"
                        intChartType = 96 '堆积条形圆柱图
                    Case "百分比堆积柱形圆柱图"
                        intChartType = 94 '百分比堆积柱形圆柱图
                    Case "百分比堆积条形圆柱图"
                        intChartType = 97 '百分比堆积条形圆柱图
                    Case "三维柱形圆柱图"
                        intChartType = 98 '三维柱形圆柱图
                End Select

            Case "圆锥图"
                Select Case Args(1)
                    Case "柱形圆锥图"
                        intChartType = 99 '柱形圆锥图
                    Case "条形圆锥图"
                        intChartType = 102 '条形圆锥图
                    Case "堆积柱形圆锥图"
                        intChartType = 100 '堆积柱形圆锥图
                    Case "堆积条形圆锥图"
                        intChartType = 103 '堆积条形圆锥图
                    Case "百分比堆积柱形圆锥图"
                        intChartType = 101 '百分比堆积柱形圆锥图
                    Case "百分比堆积条形圆锥图"
                        intChartType = 104 '百分比堆积条形圆锥图
                    Case "三维柱形圆锥图"
                        intChartType = 105 '三维柱形圆锥图
                End Select

            Case "棱锥图"
                Select Case Args(1)
                    Case "柱形棱锥图"
                        intChartType = 106 '柱形棱锥图
                    Case "条形棱锥图"
                        intChartType = 109 '条形棱锥图
                    Case "堆积柱形棱锥图"
                        intChartType = 107 '堆积柱形棱锥图
                    Case "堆积条形棱锥图"
                        intChartType = 110 '堆积条形棱锥图
                    Case "百分比堆积柱形棱锥图"
                        intChartType = 108 '百分比堆积柱形棱锥图
                    Case "百分比堆积条形棱锥图"
                        intChartType = 111 '百分比堆积条形棱锥图
                    Case "三维柱形棱锥图"
                        intChartType = 112 '三维柱形棱锥图
                End Select


        End Select

        Return intChartType

    End Function

    ''' <summary>
    ''' Clamping to 1..256 keeps the result to at most two letters. For example, 28 gives
    ''' Int(27/26)=1 and 28-26=2, so "A"&amp;"B" = "AB", and 256 gives 9 and 22, which is "IV".
    ''' </summary>
    Public Function AAPP_COLCHR(ByVal Args() As Object)

        Dim intColIndex As Integer = Args(0)
        Dim strColChr As String

        If intColIndex < 1 Then intColIndex = 1
        If intColIndex > 256 Then intColIndex = 256
        ' Subtracting 1 before dividing keeps multiples of 26 in the lower block. For example, 26
        ' gives 0 and a second part of 26, which is "Z".
        Dim intColChr1 As Integer = Int((intColIndex - 1) / 26)
        Dim intColChr2 As Integer = intColIndex - intColChr1 * 26
        If intColChr1 > 0 Then
            strColChr = Chr(intColChr1 + 64)
        End If
        ' The second part is always 1..26. When the first part is 0, strColChr is still Nothing
        ' and &= makes it the single letter.
        If intColChr2 > 0 Then
            strColChr &= Chr((intColChr2) + 64)
        End If

        Return strColChr
    End Function

    ''' <summary>
    ''' Args(2) is the series to format and Args(3) to Args(5) pass straight to App_Wgsz. The
    ''' function has no final Return, so it yields Nothing whether or not the file exists.
    ''' </summary>
    Public Function AAPP_SERIES(ByVal Args() As Object)
        Dim strWgsz As String = Args(0)

        If GlobalProperties.FileSys.FileExists(strWgsz) = False Then Return Nothing

        Dim vBook As Excel.Workbook = Args(1)
        Dim bSerie As Excel.Series = Args(2)

        ' Only the second "ㄉ" part is read, and its comma fields are compared with True. Each of
        ' those fields must therefore be text that converts to Boolean.
        Dim strWgszInfo As String() = GlobalProperties.FileSys.ReadAllText(strWgsz).Split("ㄉ")

        Dim strWgszInfoA As String() = strWgszInfo(1).Split(",")

        Dim strLabelsApplied As String = "N"
        If strWgszInfo(1) > "" AndAlso (strWgszInfoA(2) = True Or strWgszInfoA(3) = True Or strWgszInfoA(4) = True) Then '文字标注
            ' Field 2 maps to ShowCategoryName, 3 to ShowValue and 4 to ShowPercentage. The file
            ' needs at least two "ㄉ" parts and, unless the second is still empty, nine comma
            ' fields in it.
            bSerie.ApplyDataLabels(Excel.XlDataLabelsType.xlDataLabelsShowValue, , True, , , strWgszInfoA(2), strWgszInfoA(3), strWgszInfoA(4))
            If strWgszInfoA(3) = True And strWgszInfoA(5) > "" Then
                ' The "]0" in field 5 marks where the current format is inserted. For example,
                ' "[>0]0" with current format "General" becomes "[>0]General;" with "General"
                ' appended.
                bSerie.DataLabels().NumberFormat = strWgszInfoA(5).Replace("]0", "]" & bSerie.DataLabels().NumberFormat & ";") & bSerie.DataLabels().NumberFormat
            End If
            ' This runs after the value format, so when values and percentages are both shown the
            ' labels end as 0.00%.
            If strWgszInfoA(4) = True Then
                bSerie.DataLabels().NumberFormat = "0.00%"
            End If
            strLabelsApplied = "Y"
        End If
        ' The Y/N flag is the first character of the name passed on, e.g. "Y数据系列_" followed by the
        ' series name.
        GlobalProperties.Functions.Execute("App_Wgsz", strLabelsApplied & "数据系列_" & bSerie.Name, vBook, bSerie, Args(3), Args(4), Args(5))

        If strWgszInfo(1) > "" AndAlso strWgszInfoA(6) = True Then '系列分割
            ' bSerie.Parent is the series' chart group. Field 7 becomes the SplitValue that Excel
            ' uses for pie-of-pie and bar-of-pie charts.
            bSerie.Parent.SplitValue = strWgszInfoA(7)
        End If

        ' Set whenever the second part is saved, unlike the split value, which is set only when
        ' field 6 is true.
        If strWgszInfo(1) > "" Then bSerie.Parent.VaryByCategories = strWgszInfoA(8)

    End Function

    ''' <summary>
    ''' Args(0) is a chart file path, read only in the two chart modes. The workbook is closed,
    ''' Excel quits and the temporary file is deleted whatever the mode, including an unmatched one.
    ''' </summary>
    Public Function AAPP_TOEXCEL(ByVal Args() As Object)
        '导出整个表
        Dim t As Table = GlobalProperties.CurrentTable
        Dim intFirstDataRow As Integer = t.HeaderRows + 1
        Dim t_lastRow As Integer = t.HeaderRows + GlobalProperties.CurrentTable.Rows.Count
        Dim i, intFirstMergeCol, intRowIndex, intLastMergeCol As Integer
        Dim strColString, strSeekNumeric As String
        For Each c As Col In t.Cols
            If c.Visible = True Then
                strColString &= "," & "(" & c.Index & ")" & c.Caption
                i += 1
                ' When the first visible column is numeric, intFirstMergeCol stays 0 and nothing
                ' is merged. With no numeric column at all, intLastMergeCol stays 1 and only
                ' column 1 is merged.
                If c.DataCol.IsNumeric = False And i = 1 Then
                    intFirstMergeCol = 1
                    intLastMergeCol = 1
                End If
                ' Only the first numeric visible column is recorded. intLastMergeCol becomes
                ' the count of visible columns before it, so text, text, number merges columns 2
                ' down to 1.
                If c.DataCol.IsNumeric = True And strSeekNumeric <> "N" Then
                    intLastMergeCol = i - 1
                    strSeekNumeric = "N"
                End If
            End If
        Next

        ' Each entry is "(index)caption". Trimming removes the leading comma left by the first
        ' append, e.g. ",(0)A,(2)B" becomes "(0)A,(2)B".
        Dim t_ColList As String = strColString.Trim(",")

        Dim strExcelPath As String = GlobalProperties.ProjectPath & "Images" & "\" & "Excel数据表.xls"
        ' A leftover copy is deleted first, and the same path is deleted again at the end, so the
        ' file exists only during one call.
        If GlobalProperties.FileSys.FileExists(strExcelPath) Then
            GlobalProperties.FileSys.DeleteFile(strExcelPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End If

        GlobalProperties.Functions.Execute("ToExcel", t, t_ColList, "导出数据", strExcelPath, False)

        RibbonMenu.StatusBar.Message1 = "数据处理中, 请稍候..."
        ' DoEvents lets the status message paint before the slow Excel work.
        Application.DoEvents()

        Dim SetupFileName As String = GlobalProperties.ProjectPath & "Net\PageSetup.Txt"
        Dim s As String = GlobalProperties.FileSys.ReadAllText(SetupFileName)
        ' Each line is "key=value", and only the text after "=" is used. Splitting on vbCr leaves
        ' a CRLF's vbLf at the start of the next line, but it sits before "=" and is dropped. The
        ' file needs at least 42 lines.
        Dim sArray() As String = s.Split(vbCr)

        Dim objExcel As New Excel.Application
        objExcel.Caption = "广告通报表预览" '给Excel.Application设定标题
        objExcel.DisplayAlerts = False
        Dim objExcelBook As Excel.Workbook = objExcel.Workbooks.Open(strExcelPath)
        objExcelBook.Windows(1).Visible = False
        Dim objSheet As Excel.Worksheet = objExcelBook.Worksheets(1)

        '合并单元格
        If intFirstMergeCol >= 1 Then
            ' Columns are merged right to left. A merge keeps only the top-left value, so a left
            ' column merged first would read empty below its first row and spoil the intcol - 1
            ' comparison.
            For intcol As Integer = intLastMergeCol To intFirstMergeCol Step -1
                intRowIndex = intFirstDataRow
                ' The scan goes one row past the data, whose empty cell ends the last run. For
                ' example, rows 2 to 4 holding A, A, B merge rows 2-3, then row 4 alone.
                For introw As Integer = intFirstDataRow + 1 To t_lastRow + 1
                    If objSheet.Cells(introw, intcol).Value <> objSheet.Cells(intRowIndex, intcol).Value Then
                        Dim objRange As Excel.Range = objSheet.Range(objSheet.Cells(intRowIndex, intcol), objSheet.Cells(introw - 1, intcol))
                        If intcol = intFirstMergeCol Then
                            objRange.Merge()
                            objRange.VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
                        Else
                            ' A run in a later column merges only if the left column matches at
                            ' the run's first and last rows. Rows in between are not checked.
                            If objSheet.Cells(introw - 1, intcol - 1).Value = objSheet.Cells(intRowIndex, intcol - 1).Value Then
                                objRange.Merge()
                                objRange.VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
                            End If
                        End If
                        intRowIndex = introw
                    End If
                Next
            Next
        End If

        Dim SetupBook As Excel.PageSetup = objSheet.PageSetup
        SetupBook.PaperSize = CInt(sArray(0).Substring(sArray(0).IndexOf("=") + 1)) '纸张
        '横向,纵向
        If CBool(sArray(3).Substring(sArray(3).IndexOf("=") + 1)) Then
            ' 2 is landscape and 1 is portrait in Excel's orientation values.
            SetupBook.Orientation = 2
        Else
            SetupBook.Orientation = 1
        End If
        ' Margins from fields 4 to 7 are scaled by 2.845; for example, 10 becomes 28.45.
        SetupBook.LeftMargin = CDbl(sArray(4).Substring(sArray(4).IndexOf("=") + 1)) * 2.845 '左边距
        SetupBook.RightMargin = CDbl(sArray(5).Substring(sArray(5).IndexOf("=") + 1)) * 2.845 '右边距
        SetupBook.TopMargin = CDbl(sArray(6).Substring(sArray(6).IndexOf("=") + 1)) * 2.845 '上边距
        SetupBook.BottomMargin = CDbl(sArray(7).Substring(sArray(7).IndexOf("=") + 1)) * 2.845 '下边距
        '固定表头
        If Not CBool(sArray(18).Substring(sArray(18).IndexOf("=") + 1)) Then
            ' Sheet row 1 repeats on each printed page only when field 18 is false.
            SetupBook.PrintTitleRows = objSheet.Rows(1).Address
        End If
        '页眉
        If CBool(sArray(31).Substring(sArray(31).IndexOf("=") + 1)) Then
            SetupBook.LeftHeader = sArray(19).Substring(sArray(19).IndexOf("=") + 1) '页眉靠左的字符或替代品
            SetupBook.CenterHeader = sArray(20).Substring(sArray(20).IndexOf("=") + 1) '页眉居中的字符或替代品
            SetupBook.RightHeader = sArray(21).Substring(sArray(21).IndexOf("=") + 1) '页眉靠右的字符或替代品

            Dim f As String = sArray(22).Substring(sArray(22).IndexOf("=") + 1)
            If f <> "" Then  '字体
                Dim flist As String() = f.Split(",")
                Dim fname As String = flist(0)
                Dim fsize As Integer = flist(1)
                ' Field 22 holds "name,size", which is prefixed to the centre text as Excel header
                ' codes. For example, "Arial,12" gives &"Arial,常规"&12.
                SetupBook.CenterHeader = "&" & """" & fname & ",常规" & """" & "&" & fsize & SetupBook.CenterHeader
            End If

            ' The header margin is derived from TopMargin, so this must stay after the margins are
            ' set.
            SetupBook.HeaderMargin = SetupBook.TopMargin - CDbl(sArray(23).Substring(sArray(23).IndexOf("=") + 1)) * 10 '页眉上边距
        End If

        If CBool(sArray(32).Substring(sArray(32).IndexOf("=") + 1)) Then '页脚
            ' [PageNo] and [PageCount] become Excel's &P page-number and &N page-count codes.
            SetupBook.LeftFooter = sArray(25).Substring(sArray(25).IndexOf("=") + 1).Replace("[PageNo]", "&P").Replace("[PageCount]", "&N") '页脚靠左的字符或替代品
            SetupBook.CenterFooter = sArray(26).Substring(sArray(26).IndexOf("=") + 1).Replace("[PageNo]", "&P").Replace("[PageCount]", "&N") '页脚居中的字符或替代品
            SetupBook.RightFooter = sArray(27).Substring(sArray(27).IndexOf("=") + 1).Replace("[PageNo]", "&P").Replace("[PageCount]", "&N") '页脚靠右的字符或替代品
            SetupBook.FooterMargin = SetupBook.BottomMargin - CDbl(sArray(29).Substring(sArray(29).IndexOf("=") + 1)) * 10 '页脚上边距
        End If

        '按纸张大小打印
        If CBool(sArray(39).Substring(sArray(39).IndexOf("=") + 1)) = True Then
            ' Zoom must be False for the fit-to-one-page settings to take effect.
            SetupBook.Zoom = False
            SetupBook.FitToPagesWide = 1
            SetupBook.FitToPagesTall = 1
        End If
        SetupBook.CenterVertically = CBool(sArray(40).Substring(sArray(40).IndexOf("=") + 1)) '页面居中(垂直)
        SetupBook.CenterHorizontally = CBool(sArray(41).Substring(sArray(41).IndexOf("=") + 1)) '页面居中(水平)

        SetupBook = Nothing

        RibbonMenu.StatusBar.Reset()

        ' Any mode value not listed skips straight to closing.
        Select Case GlobalProperties.Tables("_查询")(0, "M")
            Case "内嵌图表"
                Dim strChartPath As String = Args(0)
                GlobalProperties.Functions.Execute("App_Chart", strChartPath, t, objExcelBook, objSheet)
                objExcel.Visible = True
                objSheet.PrintPreview()
            Case "导出"
                Dim strChartPath As String = Args(0)
                GlobalProperties.Functions.Execute("App_Chart", strChartPath, t, objExcelBook, objSheet)
                ' Excel saves window visibility with the workbook, so the window hidden at open is
                ' shown again before Save.
                objExcelBook.Windows.Item(1).Visible = True
                objExcelBook.Save()

                Dim savedialog As New SaveFileDialog
                savedialog.OverwritePrompt = True
                savedialog.Filter = "Excel文件|*.xls"
                If savedialog.ShowDialog = DialogResult.OK Then
                    ' Cancelling the dialog copies nothing, and the temporary file is deleted
                    ' below in either case.
                    GlobalProperties.FileSys.CopyFile(strExcelPath, savedialog.FileName, True)
                End If
            Case "打印预览"
                objExcel.Visible = True
                objSheet.PrintPreview()
            Case "直接打印"
                objExcel.Visible = True
                objSheet.PrintOut()
        End Select

        objExcelBook.Close()
        objExcel.Quit()

        If GlobalProperties.FileSys.FileExists(strExcelPath) Then '加入删除后导出的excel
            GlobalProperties.FileSys.DeleteFile(strExcelPath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End If

    End Function

End Module
