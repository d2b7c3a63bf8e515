Option Compare Text
Imports Foxtable
Imports Foxtable.WinForm
Imports Foxtable.XLS
Imports System.IO
Imports System.Text

Public Module UserCode
    '过滤
    Function AFILTER(ByVal Args() As Object)
        ' Builds a filter expression by pairing the comma-separated values in Args(1) with the
        ' table's visible columns by position: the first value goes with the first visible column,
        ' and so on. Values past the last visible column are ignored.
        Dim Source As Table = Args(0)
        Dim FilterSql As String
        Dim _FilterCol As New List(Of String)
        Dim _FilterValue As New List(Of String)
        Dim _str As String
        For Each c As Col In Source.Cols
            If c.Visible = True Then
                _str = _str & "," & c.Name
            End If
        Next
        _str = _str.TrimStart(",")
        _FilterCol.AddRange(_str.Split(","))
        ' Strips "[", doubles single quotes and wraps "*" as "[*]" before splitting, so a value
        ' cannot close the quoted literal and "*" is matched as a literal character in the like
        ' pattern.
        _FilterValue.AddRange(Args(1).Replace("[", "").Replace("'", "''").Replace("*", "[*]").Split(","))
        Dim i As Integer = 0
        Dim _value As String
        Dim _num As Decimal
        For Each _value In _FilterValue
            If i < _FilterCol.Count Then
                ' A numeric column gets an equality test only when the trimmed value parses as a
                ' number with the invariant culture. A string column gets a contains test for any
                ' non-empty value. Columns of other types, and empty or unparsable values, add
                ' nothing.
                If Source.Cols(_FilterCol(i)).DataCol.IsNumeric And Trim(_value).Length > 0 _
                And Decimal.TryParse(Trim(_value), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, _num) Then
                    ' The number is written back with the invariant culture, so "1,5"-style local
                    ' separators never reach the expression; e.g. " 12.50 " becomes "数量 = 12.50".
                    FilterSql = FilterSql & " and " & _FilterCol(i) & " = " & _num.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ElseIf Source.Cols(_FilterCol(i)).DataCol.IsString And Not _value = "" Then
                    FilterSql = FilterSql & " and " & _FilterCol(i) & " like '%" & _value & "%'"

                End If
            End If
            i += 1
        Next
        ' Each clause was prefixed with " and " (5 characters), so removing the first 5 leaves
        ' e.g. "名称 like '%abc%' and 数量 = 12". When no clause was added, the result stays
        ' unassigned.
        If Not FilterSql = "" Then
            FilterSql = FilterSql.Remove(0, 5)
        End If
        Return FilterSql

    End Function

    Function ACTON(ByVal Args() As Object)
        ' Commas are added on both ends so that each caption matches only as a whole list item.
        ' This stops "金额" from matching inside "总金额".
        Dim captions As String = "," & Args(1) & ","
        Dim names As String = ""
        Dim Source As Table = Args(0)
        ' Names come out in the table's column order, not the order of the caption list. Captions
        ' with no matching column are dropped.
        For Each c As Col In Source.Cols
            If captions.Contains("," & c.Caption & ",") Then
                names = names & "," & c.Name
            End If
        Next
        Return names.Trim(",")
    End Function

    '数据导出设值
    Function ADCSJ(ByVal Args() As Object)
        Dim [type] As String = Args(0)
        Dim mytable As Table = Args(4)
        Dim tables() As String
        Dim exportSql As String
        Dim conditionsql, name, date1, date2, file As String
        date1 = Args(1)
        date2 = Args(2)
        file = Args(3)
        ' Both the media type and the target file name are required; the function leaves before
        ' any connection is created.
        If [type] = "" Or file = "" Then
            MessageBox.Show("数据导出设置不完整! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function

        End If
        ' The temporary "lssj" connection is recreated on each call, so it always points at
        ' 行业对照.xls in the project folder.
        If GlobalProperties.Connections.Contains("lssj") Then
            GlobalProperties.Connections.Delete("lssj")

        End If
        GlobalProperties.Connections.Add("lssj", _
                                 "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Foxtable.GlobalProperties.ProjectPath & "行业对照.xls;" & _
                                 "Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")
        Dim _command As SQLCommand = New SQLCommand
        _command.ConnectionName = "lssj"
        _command.CommandText = "select * from [" & Args(5) & "$]"
        ' Args(5) names the worksheet holding the industry mapping. With an empty name, no mapping
        ' is read and hyTable stays Nothing.
        Dim hyTable As DataTable = If(Args(5) = "", Nothing, _command.ExecuteReader())
        ' The file always lands in the Out folder under the project path. ".xls" is appended
        ' unless the name already ends with it in any letter case.
        file = GlobalProperties.ProjectPath & "Out\" & IIf(file.ToLower.EndsWith(".xls"), file, file & ".xls")
        ' The media clause from the "Media" function is joined with an inclusive 日期 range. Single
        ' quotes in both dates are doubled so the bounds stay valid literals.
        conditionsql = GlobalProperties.Functions.Execute("Media", [type]) & " and 日期>='" & Replace(date1, "'", "''") _
                                   & "' and 日期<='" & Replace(date2, "'", "''") & "'"
        '判断是高州数据还是珠三角数据，选择不同的连接字符串区分
        If Args(5).Contains("珠三角") Then
            name = "zsj"
        Else
            name = "gz"
        End If
        ' Each of the three source tables is loaded into the same mytable in turn and written to
        ' its own sheet, named after the table, in one workbook.
        tables = New String() {"YS_叠版数据", "YS_版面数据", "YS_广告数据"}
        For Each tableName As String In tables

            Select Case tableName
                Case "YS_叠版数据"

                    exportSql = "select 媒体名称,区域,日期,版面叠次,叠次名称,报型,版别,版面通称,版面名称,纸质,是否地区版," & _
                            "广告条数,面积 from YS_叠版数据 where " & conditionsql
                    mytable.Fill(exportSql, name, True)

                Case "YS_版面数据"
                    exportSql = "select 媒体名称,区域,日期,版面叠次,叠次名称,报型,版数," & _
                            "叠头版,叠尾版,面积 from YS_版面数据 where " & conditionsql
                    mytable.Fill(exportSql, name, True)

                Case "YS_广告数据"
                    Dim Allcase As String
                    Dim Allcase2 As String
                    ' The 珠三角 branch only runs when Args(5) contains "珠三角", so Args(5) is
                    ' non-empty there and hyTable has been read.
                    If name = "zsj" Then
                        '珠三角
                        If Args(5).Contains("新快") Then
                            ' SQL CASE takes the first WHEN that matches, so these 新快 brand and
                            ' advertiser rules, placed first, win over the mapping-sheet rules
                            ' added below.
                            Allcase = Allcase & " when 一级行业='三电卖场类' and 品牌 like '%苏宁%' then '3C'" & _
                            " when 一级行业='三电卖场类' and 品牌 like '%国美%' then '3C'" & _
                            " when 一级行业='地产类' and 广告主 like '%侨鑫%' then '房地产'" & _
                            " when 一级行业='类政府类' and (品牌 like '%供电%' or 品牌 like '%电力%' or 品牌 like '%电网%') then '商业'"
                            Allcase2 = Allcase2 & " when 一级行业='三电卖场类' and 品牌 like '%苏宁%' then '苏宁'" & _
                            " when 一级行业='三电卖场类' and 品牌 like '%国美%' then '国美'" & _
                            " when 一级行业='地产类' and 广告主 like '%侨鑫%' then '侨鑫地产'" & _
                            " when 一级行业='类政府类' and (品牌 like '%供电%' or 品牌 like '%电力%' or 品牌 like '%电网%') then '供电局'"

                        End If
                        ' Each mapping row adds two WHENs keyed on 一级行业 and 二级行业: one gives the
                        ' new 一级行业 (新行业), the other the new 二级行业 (新细类). Rows matching no WHEN get
                        ' NULL, since there is no ELSE.
                        For Each dr As DataRow In hyTable.DataRows
                            Allcase = Allcase & " when 一级行业='" & dr("一级行业") & "' and 二级行业='" & _
                                    dr("二级行业") & "' then '" & dr("新行业") & "'"
                            Allcase2 = Allcase2 & " when 一级行业='" & dr("一级行业") & "' and 二级行业='" & _
                                    dr("二级行业") & "' then '" & dr("新细类") & "'"

                        Next
                        Dim casesql2 As String
                        ' This is an open CASE prefix ending in "else", reused twice: closed with
                        ' "品牌 end" and with "广告主 end". For example, 品牌 '讣告' turns both columns
                        ' into '未监测', and 二级行业 '公益' turns both into 媒体名称.
                        casesql2 = "case when 品牌 in ('电影文娱','大市场','食行天下','讣告','个人祝贺广告') or 品牌 like '%*%' or 一级行业='分类' then '未监测'" &
                        " when 二级行业='公益' or 二级行业='自身宣传' then 媒体名称 else "
                        exportSql = "select 媒体名称,区域,日期,星期,版面叠次,叠次名称,报型,版面名称,版面通称,版别,纸质,是否地区版,广告类型,计价版位,计价周期,发布形式," &
                        casesql2 & "品牌 end as 品牌,case " & Allcase & " end as 一级行业,case " & Allcase2 & " end as 二级行业,'' as 三级行业," _
                        & casesql2 & "广告主 end as 广告主,商品名称,来源地,"
                        ' When 区域 differs from 来源地, 扣率 and 推算费用 are exported as 0. Otherwise the
                        ' stored values pass through.
                        exportSql = exportSql & "套色,规格,高,宽,尺寸,面积,刊例费用,case when 区域<>来源地 then 0 else 扣率 end as 扣率,价格系数," &
                        "广告条数,case when 区域<>来源地 then 0 else 推算费用 end as 推算费用,'' as 关联信息,主题词,原稿图片,"
                        exportSql = exportSql & "'' as 代理机构,'' as 一级部门,'' as 二级部门,'' as 三级部门,'' as 人员 from " _
                            & "ys_广告数据 where " & conditionsql
                        mytable.Fill(exportSql, "zsj", True)


                    Else
                        '高州
                        Dim casesql As String
                        Dim casesql2 As String
                        If Args(5).Contains("新快") Then
                            casesql = " when 一级行业='商业零售' and 品牌 like '%苏宁%' then '3C'" & _
                            " when 一级行业='商业零售' and 品牌 like '%国美%' then '3C'" & _
                            " when 一级行业='房地产' and 广告主 like '%侨鑫%' then '房地产'" & _
                            " when 二级行业='政府公告' and (品牌 like '%供电%' or 品牌 like '%电力%' or 品牌 like '%电网%') then '商业'"
                            casesql2 = " when 一级行业='商业零售' and 品牌 like '%苏宁%' then '苏宁'" & _
                                        " when 一级行业='商业零售' and 品牌 like '%国美%' then '国美'" & _
                                        " when 一级行业='房地产' and 广告主 like '%侨鑫%' then '侨鑫地产'" & _
                                        " when 二级行业='政府公告' and (品牌 like '%供电%' or 品牌 like '%电力%' or 品牌 like '%电网%') then '供电局'"

                        End If
                        ' With a mapping sheet, the 高州 rules also match on 三级行业. Without one, the
                        ' industry columns are exported unchanged.
                        If Args(5) <> "" Then
                            For Each dr As DataRow In hyTable.DataRows
                                casesql = casesql & " when 一级行业='" & dr("一级行业") & "' and 二级行业='" & _
                                        dr("二级行业") & "' and 三级行业='" & dr("三级行业") & "' then '" & dr("新行业") & "'"
                                casesql2 = casesql2 & " when 一级行业='" & dr("一级行业") & "' and 二级行业='" & _
                                        dr("二级行业") & "' and 三级行业='" & dr("三级行业") & "' then '" & dr("新细类") & "'"

                            Next
                            exportSql = "select 媒体名称,区域,日期,星期,版面叠次,叠次名称,报型,版面名称,版面通称,版别,纸质," _
                                & "是否地区版,广告类型,计价版位,计价周期,发布形式,品牌," _
                                 & "case " & casesql & " end as 一级行业,case " & casesql2 & " end as 二级行业,'' as 三级行业," _
                                 & "广告主,商品名称,来源地,套色,规格,高,宽,尺寸,面积,刊例费用,扣率,价格系数,广告条数," _
                                & "推算费用,关联信息,主题词,原稿图片,'' as 代理机构,'' as 一级部门,'' as 二级部门,'' as 三级部门,'' as 人员 " _
                                & "from ys_广告数据 where " & conditionsql

                        Else

                            exportSql = "select 媒体名称,区域,日期,星期,版面叠次,叠次名称,报型,版面名称,版面通称," _
                                & "版别,广告类型,计价版位,计价周期,发布形式,品牌" & _
                                ",一级行业,二级行业,三级行业,广告主," _
                                & "case when 商品名称='' or 商品名称 is null then 三级行业 else 商品名称 end as 商品名称," _
                                & "来源地,套色,规格,高,宽,尺寸,面积,刊例费用,扣率,价格系数,广告条数," _
                                & "推算费用,关联信息,主题词,原稿图片,'' as 客户类型,'' as 客户名称,'' as 业务部门,'' as 业务员" _
                            & " from ys_广告数据 where " & conditionsql
                        End If

                        mytable.Fill(exportSql, "gz", True)

                    End If

            End Select
            ' The header line is built from the captions of whatever columns the last Fill
            ' produced, in that column order. The "ToExcel" call receives it together with the
            ' table name as sheet name and True as its last argument.
            Dim TitleText As String = ""
            For Each c As Col In mytable.Cols
                TitleText = TitleText + "," + c.Caption
            Next
            TitleText = TitleText.Trim(",")
            GlobalProperties.Functions.Execute("ToExcel", mytable, TitleText, tableName, file, True)
        Next
        ' The early exit above returns before "lssj" is added, so only this path needs to remove
        ' it.
        Foxtable.GlobalProperties.Connections.Delete("lssj")
    End Function
    Function AFROMEXCEL(ByVal Args() As Object)

        ' Args(0) is the workbook path and Args(1) a select statement. Args(2) is the target
        ' DataTable, and Args(3) the comma-separated Excel column names to copy.
        Dim xlsfile As String = Args(0)
        Dim sql As String = Args(1)
        Dim cmd As Foxtable.SQLCommand
        Dim DT As Foxtable.DataTable
        Dim index As Integer
        Dim colnames() As String
        Dim newDataRow As DataRow

        If (GlobalProperties.Connections.Contains("lssj")) Then
            GlobalProperties.Connections.Delete("lssj")
        End If
        GlobalProperties.Connections.Add("lssj", _
                                      "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & xlsfile & ";" & _
                                      "Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")


        cmd = New SQLCommand
        cmd.ConnectionName = "lssj"
        ' " where 1=2" returns only the column structure, so the columns can be checked before any
        ' rows are loaded. The statement in Args(1) must therefore be one that accepts an appended
        ' where clause.
        cmd.CommandText = sql & " where 1=2"
        DT = cmd.ExecuteReader()
        colnames = Args(3).Split(",")
        For Each _colname As String In colnames
            ' A single missing column stops the import before any row is added, and the temporary
            ' connection is removed first.
            If Not DT.DataCols.Contains(_colname) Then
                Foxtable.GlobalProperties.Connections.Delete("lssj")
                MessageBox.Show("Excel中的表结构和目标表不匹配, 不能导入! " & vbCrLf _
                    & "请确认Excel文件中包含以下各列:" & vbCrLf & Args(3) & " ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)

                Exit Function
            End If
        Next
        RibbonMenu.StatusBar.Message1 = "数据导入中"
        Application.DoEvents()
        RibbonMenu.StatusBar.ProgressBar.Visible = True
        cmd.CommandText = sql

        DT = cmd.ExecuteReader
        '逐行复制
        index = 0
        Dim _datatable As DataTable = Args(2)
        RibbonMenu.StatusBar.ProgressBar.Maximum = DT.DataRows.Count
        For Each sourceRow As DataRow In DT.DataRows
            Dim chcolname As String
            newDataRow = _datatable.AddNew(1)
            For Each colname As String In colnames

                ' The "CtoN" function turns each listed Excel column into the target column name
                ' that receives its value.
                chcolname = GlobalProperties.Functions.Execute("CtoN", GlobalProperties.Tables(_datatable.Name), colname)
                If _datatable.DataCols(chcolname).IsDate Then
                    ' Dates earlier than 1900-01-01 are stored as empty instead of being copied.
                    If (sourceRow(colname) < #1/1/1900#) Then
                        newDataRow(chcolname) = Nothing
                    Else
                        newDataRow(chcolname) = sourceRow(colname)
                    End If
                ElseIf _datatable.DataCols(chcolname).IsString Then
                    Dim bytes As Byte()
                    ' Length is measured in bytes of the system default encoding, not in
                    ' characters. With a two-byte code page, six Chinese characters count as 12
                    ' and exceed a MaxLength of 10. Too-long text is stored as empty, not
                    ' truncated.
                    bytes = Encoding.Default.GetBytes(sourceRow(colname))
                    If bytes.Length() > _datatable.DataCols(chcolname).MaxLength Then
                        newDataRow(chcolname) = Nothing
                    Else
                        newDataRow(chcolname) = sourceRow(colname)
                    End If
                Else
                    newDataRow(chcolname) = sourceRow(colname)
                End If
            Next
            index = index + 1
            RibbonMenu.StatusBar.ProgressBar.Value = index
            Application.DoEvents()
            ' Percent formatting of the ratio gives, for example, row 50 of 200 as "25.00%".
            ' DoEvents lets the status bar repaint during the loop.
            RibbonMenu.StatusBar.Message2 = " " & Format(index / DT.DataRows.Count, "Percent")
            Application.DoEvents()
        Next
        RibbonMenu.StatusBar.ProgressBar.Visible = False
        RibbonMenu.StatusBar.Message2 = ""
        RibbonMenu.StatusBar.Message1 = "保存中..."
        Application.DoEvents()
        ' All added rows are saved in one call after the copy loop finishes.
        _datatable.Save()
        RibbonMenu.StatusBar.Reset()
        Foxtable.GlobalProperties.Connections.Delete("lssj")
    End Function
    Function AMEDIA(ByVal Args() As Object)
        Dim mystr As String
        Dim strall, location, medianame As String
        Dim parts() As String

        If Args(0) = "" Then
            ' An empty selection yields "1=1", a condition true for every row, so callers can
            ' still append "and ..." to it.
            AMEDIA = "1=1"
            Exit Function
        End If
        ' Groups are separated by "|", and inside a group "区域 list;媒体名称 list", each
        ' comma-separated. Parts after the second ";" are ignored. Regions are ORed and media
        ' names ORed; the two are ANDed, and groups are ORed.
        For Each t As String In Args(0).Split("|")
            location = ""
            strall = ""
            medianame = ""
            parts = t.Split(";")

            For i As Integer = 0 To parts.Length - 1

                For Each value As String In parts(i).Split(",")


                    Select Case i
                        Case 0
                            location = location & " or 区域='" & Replace(value, "'", "''") & "'"
                        Case 1
                            medianame = medianame & " or 媒体名称='" & Replace(value, "'", "''") & "'"

                    End Select

                Next

            Next
            If Not location = "" Then
                strall = "(" & location.Remove(0, 4) & ")"
            End If
            If Not medianame = "" Then
                strall = strall & " and (" & medianame.Remove(0, 4) & ")"
            End If
            mystr = mystr & " or (" & strall & ")"

        Next
        ' Removing the leading " or " (4 characters) gives, for "广州,深圳;日报|佛山", the result
        ' "(((区域='广州' or 区域='深圳') and (媒体名称='日报')) or ((区域='佛山')))".
        mystr = "(" & mystr.Remove(0, 4) & ")"
        AMEDIA = mystr
    End Function

    Function ACOMMAND(ByVal Args() As Object)

        Dim sql As String = Args(0)
        Dim _command As New SQLCommand
        ' Runs the statement as a non-query on the "zsj" connection only; nothing is returned.
        _command.ConnectionName = "zsj"
        _command.CommandText = sql
        _command.ExecuteNonQuery()

    End Function

    Function ATOEXCEL(ByVal Args() As Object)
        ' Opening an existing file with FileShare.None fails while another program holds it open.
        ' That case shows a warning and leaves before anything is written.
        If Foxtable.GlobalProperties.FileSys.FileExists(Args(3)) Then
            Try
                Dim fs As System.IO.FileStream = New System.IO.FileStream(Args(3), System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
                fs.Dispose()
            Catch ee As Exception
                System.Windows.Forms.MessageBox.Show("目标文件处于打开状态, 系统无法保存! 请将其关闭后重新导出本表数据! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)

                Exit Function
            End Try
        End If


        Dim dt As Table = Args(0)
        Dim xlsBook As New Book
        Dim sheetsName As String
        ' Sheet names are collected with a leading comma so the later check can match a whole name
        ' between commas.
        If Foxtable.GlobalProperties.FileSys.FileExists(Args(3)) Then
            xlsBook = New Book(Args(3))
            For sheetsIndex As Integer = 0 To xlsBook.Sheets.Count - 1
                sheetsName = sheetsName + "," + xlsBook.Sheets(sheetsIndex).Name
            Next
        End If
        xlsBook.DefaultFont = New System.Drawing.Font("宋体", 9)
        ' Style 0 is the bordered default, 1 two decimals, 2 percent, 3 date, and 4 centered for
        ' the header row.
        Dim styles As Style() = New Style(4) {}
        Dim t As Integer
        For t = 0 To 4
            styles(t) = xlsBook.NewStyle
            styles(t).BorderTop = LineStyleEnum.Thin
            styles(t).BorderBottom = LineStyleEnum.Thin
            styles(t).BorderLeft = LineStyleEnum.Thin
            styles(t).BorderRight = LineStyleEnum.Thin

            styles(t).BorderColorTop = Color.Gray
            styles(t).BorderColorBottom = Color.Gray
            styles(t).BorderColorLeft = Color.Gray
            styles(t).BorderColorRight = Color.Gray
        Next
        styles(1).Format = Format("0.00", "")
        styles(2).Format = Format("0.00%", "")
        styles(3).Format = Format("yyyy-MM-dd", "")
        styles(4).AlignHorz = AlignHorzEnum.Center
        styles(4).AlignVert = AlignVertEnum.Center
        Dim xlsSheet As Sheet
        Dim trow As Integer = 0
        ' A new file reuses its first sheet under the requested name. An existing file gets the
        ' sheet added if absent, or else reuses it.
        If (Not Foxtable.GlobalProperties.FileSys.FileExists(Args(3))) _
            Then
            xlsSheet = xlsBook.Sheets(0)
            xlsSheet.Name = Args(2)
        Else
            If Not (sheetsName & ",").Contains("," & Args(2) & ",") Then
                xlsSheet = xlsBook.Sheets.Add(Args(2))
            Else
                xlsSheet = xlsBook.Sheets.Item(Args(2))
                ' With Args(4) False, writing resumes at Rows.Count + 1. A sheet with rows 0–9
                ' gets its header at row 11, leaving row 10 blank. With True, all rows and merged
                ' cells are removed and writing starts at row 0.
                If Args(4) = False Then
                    trow = xlsSheet.Rows.Count + 1
                Else
                    For rowsIndex As Integer = xlsSheet.Rows.Count - 1 To 0 Step -1
                        xlsSheet.Rows.RemoveAt(rowsIndex)
                    Next
                    xlsSheet.ClearMergedCells()
                End If
            End If
        End If
        xlsSheet.ShowGridLines = False
        Dim progress As ProgressBar = _
            DirectCast(Foxtable.GlobalProperties.Forms(dt.Name.Substring(0, dt.Name.IndexOf("_"))).Controls("ProgressBar1"), ProgressBar)
        progress.Visible = True
        progress.Maximum = dt.Rows.Count
        Dim colname As String
        Dim cols() As String
        cols = Args(1).Split(",")
        Dim i As Integer
        Dim j As Integer
        For i = 0 To cols.Length - 1
            xlsSheet.Cols(i).Width = 98
            ' The header row is written at trow, and each data row j goes to trow + j + 1.
            xlsSheet(trow, i).Value = cols(i)
            xlsSheet(trow, i).Style = styles(4)
        Next
        For j = 0 To dt.Rows.Count - 1
            For i = 0 To cols.Length - 1
                colname = GlobalProperties.Functions.Execute("CtoN", dt, cols(i))

                xlsSheet(trow + j + 1, i).Value = dt.Rows(j)(colname)
                xlsSheet(trow + j + 1, i).Style = styles(0)

                If dt.Cols(colname).DataCol.IsDate Then
                    xlsSheet(trow + j + 1, i).Style = styles(3)
                ElseIf dt.Cols(colname).DataCol.IsNumeric Then
                    ' And binds tighter than Or, so only the "率" test excludes "扣率". Matching
                    ' columns get the percent style, 扣率 falls to two decimals unless
                    ' integer-typed, and integer columns keep the plain style.
                    If colname.Contains("stp") Or colname.Contains("cle") Or colname.Contains("gpr") Or colname.Contains("gdr") Or colname.Contains("hp") _
                        Or colname.Contains("vp") Or colname.Contains("率") And Not colname.Contains("扣率") Or colname.Contains("比例") Then
                        xlsSheet(trow + j + 1, i).Style = styles(2)
                    ElseIf Not dt.Cols(colname).DataCol.DataType.Name.Contains("Int") Then
                        xlsSheet(trow + j + 1, i).Style = styles(1)
                    End If
                End If

                ' Only when the file path contains "][" are zero 版数 cells left blank. In that case
                ' the 叠版信息 sheet also gets an "End" marker in the first column, one row past the
                ' last.
                If Args(3).Contains("][") Then
                    If colname = "版数" AndAlso dt.Rows(j)(colname) = 0 Then
                        xlsSheet(trow + j + 1, i).Value = Nothing
                    End If
                End If
            Next
            progress.Value = j + 1
        Next
        If Args(3).Contains("][") Then
            If Args(2) = "叠版信息" Then
                xlsSheet(xlsSheet.Rows.Count, 0).Value = "End"
            End If
        End If
        ' The whole workbook is saved to Args(3), overwriting any existing file with all its other
        ' sheets kept.
        xlsBook.Save(Args(3))
        progress.Visible = False
    End Function
End Module
