' Event handlers for a Foxtable ad-monitoring entry grid: they fill drop-down lists, react to key
' presses and cell buttons, recompute pricing fields, and seed, validate and save rows. Most
' lookups go through Functions.Execute("Data"/"Query") and share the global Vars "Filter" and
' "Price", so those must be set before editing starts. DataColChanged chains its branches: an
' advertiser or type change recomputes the discount, and size fields feed the area and list-price
' lookup. Row adding and validation are skipped or altered when Tables("_查询").Rows(0)("H") holds
' "数据合并".
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode

#Region "主窗口"

    ''' <summary>
    ''' Doubles single quotes so a cell value can sit inside a quoted SQL literal; Convert.ToString
    ''' turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Runs only for the focused cell; builds a distinct-value query for that column from the row's
    ''' other fields.
    ''' </summary>
    Sub PrepareEdit(ByVal e As RowColEventArgs)
        If e.IsFocusCell Then
            If "计价版位,商品名称,关联信息".Contains(e.Col.Name) Then
                Dim Sql As String
                Select Case e.Col.Name
                    Case "计价版位"
                        ' Only this query also applies the global Filter and Price; Filter is
                        ' pasted in as a raw condition.
                        Sql = "Select distinct 计价版位 from 采集_计价版位 where " & Vars.Var("Filter") & " and 价格体系='" & Vars.Var("Price") & "' and 广告类型='" & SqlText(e.Row("广告类型")) & "'"
                    Case "商品名称"
                        Sql = "Select distinct 商品名称 from YS_商品名称 where 品牌='" & SqlText(e.Row("品牌")) & "' and 一级行业='" & SqlText(e.Row("一级行业")) & "'"
                    Case "关联信息"
                        Sql = "Select distinct 关联信息 from YS_关联信息 where 品牌='" & SqlText(e.Row("品牌")) & "' and 一级行业='" & SqlText(e.Row("一级行业")) & "' and 二级行业='" & SqlText(e.Row("二级行业")) & "'"
                End Select
                ' Must run before the next line, because the "Query" function leaves its result
                ' list in Vars("List"), which becomes the drop-down list.
                Functions.Execute("Query", Sql, e.Col.Name)
                e.Col.ComboList = Vars.Var("List")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter in 宽 jumps straight to 扣率 in the same row.
    ''' </summary>
    Sub KeyDownEdit(ByVal e As KeyEditEventArgs)
        If e.Col.Name = "宽" Then
            If e.KeyCode = Keys.Enter Then
                e.Table.Select(e.Row.Index, e.Table.Cols("扣率").Index)
            End If
        End If
        ' In string columns, Ctrl+1…Ctrl+9 insert Ⅰ…Ⅸ and Ctrl+0 inserts Ⅹ; any other Ctrl key
        ' leaves through Exit Sub before the cancel and keeps its normal effect.
        If e.Col.DataCol.DataType.Name = "String" Then
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.D1
                        e.SelectedText = "Ⅰ"
                    Case Keys.D2
                        e.SelectedText = "Ⅱ"
                    Case Keys.D3
                        e.SelectedText = "Ⅲ"
                    Case Keys.D4
                        e.SelectedText = "Ⅳ"
                    Case Keys.D5
                        e.SelectedText = "Ⅴ"
                    Case Keys.D6
                        e.SelectedText = "Ⅵ"
                    Case Keys.D7
                        e.SelectedText = "Ⅶ"
                    Case Keys.D8
                        e.SelectedText = "Ⅷ"
                    Case Keys.D9
                        e.SelectedText = "Ⅸ"
                    Case Keys.D0
                        e.SelectedText = "Ⅹ"
                    Case Else
                        Exit Sub
                End Select
                ' Cancelled for the Ctrl+digit keys, so only the numeral is typed.
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the default button action for four columns and stores the column name in
    ''' Vars("ColName") before the shared 候选值 form opens.
    ''' </summary>
    Sub CellButtonClick(ByVal e As RowColEventArgs)
        If "版面叠次,版面名称,规格,品牌".Contains(e.Col.Name) Then
            e.Cancel = True
            Vars.Var("ColName") = e.Col.Name
            Select Case e.Col.Name
                Case "版面叠次"
                    ' Each column opens the form only while its ribbon button is enabled, so
                    ' access follows those buttons.
                    If RibbonTabs("Sjlr")("Lrsz")("Dcsz").Enabled Then
                        Forms("候选值").Open()
                    End If
                Case "版面名称"
                    If RibbonTabs("Sjlr")("Lrsz")("Bmsz").Enabled Then
                        Forms("候选值").Open()
                    End If
                Case "规格"
                    If RibbonTabs("Sjlr")("Lrsz")("Gggg").Enabled Then
                        Forms("候选值").Open()
                    End If
                Case "品牌"
                    If RibbonTabs("Sjlr")("Khzl")("Khzl").Enabled Then
                        Forms("候选值").Open()
                    End If
            End Select
        End If
    End Sub

    Sub DataColChanged(ByVal e As DataColEventArgs)
        Dim s, tj, dateCode As String, serial As Integer, lookup, industryList As Foxtable.DataTable
        Dim dr As Foxtable.DataRow = e.DataRow
        Select Case e.DataCol.Name
            ' Changes to these columns only rerun the shared "Rows" function.
            Case "是否地区版", "纸质", "ID"
                Functions.Execute("Rows")
            ' Clears 扣率 and 原稿图片, then builds tj from three industry levels; an empty level
            ' matches '' or null.
            Case "品牌", "广告主"
                Dim list() As String = {"一级行业", "二级行业", "三级行业"}
                dr("扣率") = Nothing : dr("原稿图片") = Nothing
                For Each col As String In list
                    If dr(col) <> "" Then
                        tj &= " and " & col & "='" & SqlText(dr(col)) & "'"
                    Else
                        tj &= " and (" & col & "='' or " & col & " is null)"
                    End If
                Next
                ' The first industry-settings row gives the discount.
                lookup = Functions.Execute("Data", "Select top 1 * from 采集_行业设置 where " & Vars.Var("Filter") & " and 价格体系='" & Vars.Var("Price") & "'" & tj)
                If lookup.DataRows.Count > 0 Then
                    dr("扣率") = lookup.DataRows(0)("扣率")
                    If lookup.DataRows(0)("图片") = True Then
                        ' Image name is Mdc_code_yyyyMMdd_n, where n is the count of same-date
                        ' rows under Filter that already have an image, plus one; two existing
                        ' give n = 3. If no industry row is found, the code segment stays empty.
                        dateCode = Format(e.DataRow("日期"), "yyyyMMdd")
                        serial = e.DataTable.Compute("Count(原稿图片)", "日期='" & e.DataRow("日期") & "' and " & Vars.Var("Filter")) + 1
                        ' tj starts with " and "; removing four characters drops " and" and leaves
                        ' a valid leading condition.
                        industryList = Functions.Execute("Data", "select top 1 * from 采集_行业列表 where " & tj.Remove(0, 4))
                        If industryList.DataRows.Count > 0 Then s = industryList.DataRows(0)("代码")
                        dr("原稿图片") = Vars.Var("Mdc") & "_" & s & "_" & dateCode & "_" & serial
                    End If
                End If
                ' For 工商广告 rows the ini file overrides the lookup. The first line whose trimmed
                ' key equals 一级行业 sets 扣率 through Val, so "key=0.85" gives 0.85. Splitting on CR
                ' leaves each LF at the start of the next line, and Trim removes it.
                Dim iniPath As String = ProjectPath & "Net\PriceChanger.Ini"
                If FileSys.FileExists(iniPath) And dr("广告类型") = "工商广告" Then
                    Dim filedata As String = FileSys.ReadAllText(iniPath)
                    Dim mylist() As String = filedata.Split(vbCr)
                    For Each fs As String In mylist
                        If fs.IndexOf("=") > -1 Then
                            If dr("一级行业") = fs.Substring(0, fs.IndexOf("=")).Trim Then
                                dr("扣率") = Val(fs.Substring(fs.IndexOf("=") + 1))
                                Exit For
                            End If
                        End If
                    Next
                End If
            Case "高", "宽"
                ' With 高 10 and 宽 5 this gives "10×5". 尺寸 is itself one of the price-affecting
                ' columns handled below.
                dr("尺寸") = Val(dr("高")) & "×" & Val(dr("宽"))
            Case "广告类型", "计价版位", "规格", "尺寸", "计价周期", "套色", "广告条数", "扣率", "价格系数"
                ' A type change reruns the 品牌 branch, so the discount and image name follow the
                ' new type.
                If e.DataCol.Name = "广告类型" Then e.DataTable.DataCols("品牌").RaiseDataColChanged(dr)
                If "规格,尺寸,广告条数".Contains(e.DataCol.Name) Then
                    If e.DataCol.Name = "规格" Then Functions.Execute("Rows")
                    ' Area is count × 高 × 宽 rounded to two places; 2 × 10 × 5 gives 100.
                    dr("面积") = Math.Round(dr("广告条数") * dr("高") * dr("宽"), 2)
                End If
                ' Price row must match type, slot, spec and size exactly, while 适应周期 only needs to
                ' contain 计价周期.
                s = "Select top 1 * from 采集_刊例价格 where " & Vars.Var("Filter") & " and 价格体系='" & Vars.Var("Price") & "'" _
                & " and 广告类型='" & SqlText(dr("广告类型")) & "' and 计价版位='" & SqlText(dr("计价版位")) & "'" _
                & " and 规格='" & SqlText(dr("规格")) & "' and 尺寸='" & SqlText(dr("尺寸")) & "' and 适应周期 like '%" & SqlText(dr("计价周期")) & "%'"
                lookup = Functions.Execute("Data", s)
                If lookup.DataRows.Count > 0 Then
                    ' The colour value names the price column to read; other values leave 刊例费用
                    ' unchanged. With 2 items at 1500 and 扣率 0.8, 刊例费用 is 3000 and 推算费用 is 2400.
                    If dr("套色") = "黑白" Or dr("套色") = "套红" Or dr("套色") = "彩色" Or dr("套色") = "豪华" Then
                        dr("刊例费用") = Math.Round(dr("广告条数") * lookup.DataRows(0).Item(dr("套色")), 2)
                    End If
                    dr("推算费用") = Math.Round(dr("刊例费用") * dr("扣率") * dr("价格系数"), 2)
                Else
                    ' When no price row matches, both fees are zeroed.
                    dr("刊例费用") = 0
                    dr("推算费用") = 0
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Before a new row is added, the current _录入 row is checked and then saved; merge mode skips
    ''' all of this.
    ''' </summary>
    Sub BeforeAddDataRow(ByVal e As DataRowEventArgs)
        If Tables("_查询").Rows(0)("H") <> "数据合并" Then
            Dim row As Row
            Dim strs() As String
            row = Tables("_录入").Current
            If row IsNot Nothing Then
                If row("广告主") <> "" Then
                    ' "A,B" gives two advertisers: the add is cancelled and the split form is
                    ' offered instead.
                    strs = row("广告主").Split(",")
                    If strs.Length > 1 Then
                        e.Cancel = True
                        If MessageBox.Show("广告主输入了 " & strs.Length & " 个, 确定将其拆分成 " & strs.Length & " 条记录吗? ", "信息提示", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                            Forms("广告拆分").Open()
                        Else
                            MessageBox.Show("请将本条记录修改为 1 个广告主! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        Exit Sub
                    End If
                End If
                ' Runs only after the advertiser check passes; a zero or missing list fee blocks
                ' the add.
                If row("刊例费用") = 0 Or row("刊例费用") Is Nothing Then
                    e.Cancel = True
                    MessageBox.Show("所有录入的广告信息, 其刊例费用都不能为 0, 请修改后再增加! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                e.DataTable.Save()
            End If
        End If
    End Sub

    Sub DataRowAdding(e As DataRowEventArgs)
        ' The first row, and every row in merge mode, is seeded from main-window controls and
        ' Vars; 星期 and 计价周期 both come from TextBox1.
        If Tables("_查询").Rows(0)("H") = "数据合并" Or e.DataTable.DataRows.Count = 0 Then
            '初次新增时, 将界面上选择的需要基于 行设置, 如日期 的东西先写好
            e.DataRow("日期") = Forms("主窗口").Controls("DateTimePicker1").Value
            e.DataRow("星期") = Forms("主窗口").Controls("TextBox1").Value
            e.DataRow("区域") = Vars.Var("Dq")
            e.DataRow("媒体名称") = Vars.Var("Media")
            e.DataRow("是否地区版") = IIf(Forms("主窗口").Controls("CheckBox1").Checked = False, "否", "是")
            e.DataRow("纸质") = IIf(Forms("主窗口").Controls("CheckBox2").Checked = False, "新闻纸", "铜版纸")
            e.DataRow("计价周期") = Forms("主窗口").Controls("TextBox1").Value
            e.DataRow("来源地") = Vars.Var("Dq")
        Else
            '后续插入的记录，则按照前一个记录的数值
            Dim row As Foxtable.DataRow = e.DataTable.DataRows(e.DataTable.DataRows.Count - 1)
            For Each s As String In New String() {"日期", "星期", "区域", "媒体名称", "计价周期", "版面叠次", "叠次名称", "报型", "版面名称", "版面通称", "是否地区版", "纸质", "版别", "规格", "高", "宽", "尺寸", "面积", "广告类型", "计价版位", "发布形式", "套色", "来源地"}
                e.DataRow(s) = row(s)
            Next
        End If
        ' Outside merge mode, count, coefficient and discount default to 1, and a timestamped note
        ' and user log entry are written.
        If Tables("_查询").Rows(0)("H") <> "数据合并" Then
            e.DataRow("广告条数") = 1 : e.DataRow("价格系数") = 1 : e.DataRow("扣率") = 1
            e.DataRow("备注") = Date.Now & "  【" & Vars.Var("User") & "】新增了本条记录"
            Functions.Execute("UserRZ", "新增了一条广告监测数据")
        End If
    End Sub

    Sub DataRowDeleted(e As DataRowEventArgs)
        ' Logs the deletion, then saves at once so the delete reaches the database.
        Functions.Execute("UserRZ", "删除了一条广告监测数据")
        e.DataTable.Save()
    End Sub

    Sub CurrentChanged(ByVal e As TableEventArgs)
        ' Reruns "Rows" only when a current row exists with a valid position.
        If e.Table.Current IsNot Nothing And e.Table.Position >= 0 Then
            Functions.Execute("Rows")
        End If
    End Sub

#End Region

End Module
