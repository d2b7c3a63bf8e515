Option Compare Text

Imports System.Security.Cryptography

Partial Public Module UserCode


    ''' <summary>
    ''' 窗体已加载
    ''' 可以在此事件中初始化窗体界面和相关运行变量
    ''' </summary>
    Public Sub AfterLoad_c5228a9f(ByVal e As Foxtable.FormEventArgs)
        '品牌管理窗口加载时，设置明细表

        Dim r As Foxtable.Row = Foxtable.GlobalProperties.Tables("品牌管理_Table1").Current
        ' WHERE1 starts as Nothing, which &= treats as an empty string. Each pass of the loop
        ' below adds one condition that begins with " and ".
        Dim WHERE1 As String
        ' aryl(8) gives nine slots, indexes 0 to 8. Each slot holds one column name of the current
        ' 品牌管理 row that the detail query must match.
        Dim aryl(8) As String
        aryl(0) = "品牌" : aryl(1) = "一级行业" : aryl(2) = "二级行业"
        aryl(3) = "三级行业" : aryl(4) = "广告主" : aryl(5) = "来源地"
        aryl(6) = "一级部门" : aryl(7) = "二级部门" : aryl(8) = "三级部门"
        Dim item As String
        For Each item In aryl
            ' A blank value in the current row matches database rows holding either an empty
            ' string or NULL in that column. Without this, rows stored with NULL would be left
            ' out.
            If r(item) = "" Then
                WHERE1 &= " and (" & item & "='' or " & item & " is null)"
            Else
                ' Single quotes are doubled so a value containing an apostrophe does not end the
                ' SQL string literal.
                WHERE1 &= " and " & item & "='" & CStr(r(item)).Replace("'", "''") & "'"
            End If
        Next

        ' Remove(0, 5) strips the leading " and " (space, a, n, d, space). For example, " and
        ' 品牌='X' and 一级行业=''..." becomes "品牌='X' and 一级行业=''...". All nine columns always add a
        ' condition, so the clause is never empty here.
        Foxtable.GlobalProperties.Tables("查看明细_Table1").Fill("select * from ys_广告数据 where " & WHERE1.Remove(0, 5), "监测数据库", True)

        Foxtable.GlobalProperties.DataTables("查看明细_Table1").SysStyles("EmptyArea").BackColor = System.Drawing.Color.White

    End Sub
    ''' <summary>
    ''' 按钮被点击
    ''' 在此事件中可以测试按钮功能
    ''' </summary>
    Public Sub Click_c5c527cb(ByVal e As Foxtable.ControlEventArgs)
        '打开查询窗口
        Foxtable.GlobalProperties.Tables("_查询").Rows(0)("H") = "序列统计"

        ' H in row 0 of _查询 is written before the 查询条件 form opens, so the value is already set
        ' when that form loads.
        Foxtable.GlobalProperties.Forms("查询条件").Open(Integer.MaxValue, Integer.MaxValue)


    End Sub

    ''' <summary>
    ''' 文本输入变化事件
    ''' </summary>
    Public Sub TextChanged_c6133fbc(ByVal e As Foxtable.ControlEventArgs)

        ' Each text change passes the shared picker table and the typed text to the "Filter"
        ' function. The other two TextChanged handlers in this file make the same call.
        Foxtable.GlobalProperties.Functions.Execute("Filter", Foxtable.GlobalProperties.Tables("录入窗口_Table1"), e.Sender.Text)

    End Sub

    ''' <summary>
    ''' 控件获得焦点事件
    ''' </summary>
    Public Sub Enter_c6133fbc(ByVal e As Foxtable.ControlEventArgs)
        '设置拖放窗口的查询和明细表

        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1") '获取listtree的明细表

        ' Sort is cleared before the refill, so the picker shows rows in the order the query
        ' returns them.
        t.Sort = ""
        ' The whole WHERE clause comes from Vars.Var("Filter"), so that variable must hold a valid
        ' SQL condition before this control gains focus.
        t.Fill("Select * From 采集_叠类 where " & CStr(Foxtable.GlobalProperties.Vars.Var("Filter")), "监测数据库", True)

        t.SetColVisibleWidth("版面叠次|100|叠次名称|600|报型|146") '设置列的显示宽度


    End Sub

    ''' <summary>
    ''' 按下键盘
    ''' </summary>
    Public Sub KeyDown_c6133fbc(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = System.Windows.Forms.Keys.Enter Then
            Dim CurrTable As Foxtable.Table = Foxtable.GlobalProperties.Tables("_录入")
            Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1")  '获取listtree的明细表

            ' Enter only accepts a choice when filtering has narrowed the picker to exactly one
            ' row. With zero or several rows, nothing is written.
            If t.Rows.Count = 1 Then  '输入确定

                ' 叠次名称 and 报型 are copied into the current 录入 row first. The picked 版面叠次 is then
                ' assigned through CurrTable.Value.
                CurrTable.Current("叠次名称") = t.Rows(0)("叠次名称")
                CurrTable.Current("报型") = t.Rows(0)("报型")
                CurrTable.Value = t.Rows(0)("版面叠次")

            End If
        End If
    End Sub


    Public Sub Click_c6525322(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()

    End Sub
    Public Sub ValueChanged_c6c22f7d(ByVal e As Foxtable.ControlEventArgs)

        Dim chartTypes(), chartType As String

        ' App_Charts is expected to return chart type names joined by "|".
        Dim strAll As String = Foxtable.GlobalProperties.Functions.Execute("App_Charts", e.Sender.Value)

        chartTypes = strAll.Split("|")

        strAll = ""

        ' Names containing 三维 are dropped. Example: "柱形图|三维柱形图|饼图" builds "|柱形图|饼图", and the trim
        ' on the next step gives "柱形图|饼图".
        For Each chartType In chartTypes
            If Not chartType.Contains("三维") Then
                strAll &= "|" & chartType
            End If
        Next
        strAll = strAll.Trim("|")
        e.Form.Controls("ComboBox2").ComboList = strAll
        chartTypes = strAll.Split("|")
        ' The first remaining type becomes the selection. If every type was dropped, strAll is
        ' empty, Split returns one empty element, and Value becomes "".
        e.Form.Controls("ComboBox2").Value = chartTypes(0)
    End Sub
    Public Sub Click_c7615dbc(ByVal e As Foxtable.ControlEventArgs)

        Dim clbList As Foxtable.WinForm.CheckedListBox = e.Form.Controls("CheckedListBox1")

        ' Loops over every item in the list box and checks each one.
        For i As Integer = 0 To clbList.Items.Count - 1
            clbList.SetItemChecked(i, True) 'True 将所有选项全部勾上 False则全部不勾选
        Next

    End Sub

    ''' <summary>
    ''' 文本输入变化事件
    ''' </summary>
    Public Sub TextChanged_c7e93faf(ByVal e As Foxtable.ControlEventArgs)

        Foxtable.GlobalProperties.Functions.Execute("Filter", Foxtable.GlobalProperties.Tables("录入窗口_Table1"), e.Sender.Text)

    End Sub

    ''' <summary>
    ''' 控件获得焦点事件
    ''' </summary>
    Public Sub Enter_c7e93faf(ByVal e As Foxtable.ControlEventArgs)
        '设置拖放窗口的查询和明细表

        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1") '获取listtree的明细表

        t.Sort = ""
        ' Same pattern as the 叠类 picker, but loads 采集_广告类型. It relies on the same
        ' Vars.Var("Filter") condition.
        t.Fill("Select * From 采集_广告类型 where " & CStr(Foxtable.GlobalProperties.Vars.Var("Filter")), "监测数据库", True)

        t.SetColVisibleWidth("广告类型|846") '设置列的显示宽度


    End Sub

    ''' <summary>
    ''' 按下键盘
    ''' </summary>
    Public Sub KeyDown_c7e93faf(ByVal e As Foxtable.ControlKeyEventArgs)
        ' The Up arrow moves focus back to CheckBox4, the previous entry field.
        If e.KeyCode = System.Windows.Forms.Keys.Up Then

            e.Form.Controls("CheckBox4").Select()

        End If

        If e.KeyCode = System.Windows.Forms.Keys.Enter Then
            Dim CurrTable As Foxtable.Table = Foxtable.GlobalProperties.Tables("_录入")
            Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1")  '获取listtree的明细表

            If t.Rows.Count = 1 Then  '输入确定


                ' Only the ad type is written back here, through CurrTable.Value.
                CurrTable.Value = t.Rows(0)("广告类型")

            End If
        End If
    End Sub

    ''' <summary>
    ''' 值发生变化
    ''' </summary>
    Public Sub CheckedChanged_c82a75c6(ByVal e As Foxtable.ControlEventArgs)
        '仪表盘窗口数据显示方式单选框变化时，重新生成图形

        If Foxtable.GlobalProperties.Tables("输出_Table1").Rows.Count > 0 Then '判断是否已生成可用数据
            ' The chart is rebuilt only when 输出_Table1 already has rows. Before any result exists,
            ' a change of display mode does nothing.
            Foxtable.GlobalProperties.Functions.Execute("ToChart")
        End If
    End Sub

    ''' <summary>
    ''' 文本发生变化
    ''' </summary>
    Public Sub TextChanged_c83b10fb(ByVal e As Foxtable.ControlEventArgs)
        '监测主窗口统计结果自定义字段文本框变化时，自动修改自定义名称

        Dim str1 As String = e.Form.Controls("CheckedComboBox1").Value
        Dim str2 As String = e.Sender.Value
        ' With no checked fields or no typed text there is nothing to split, so the boxes are left
        ' unchanged.
        If str1 = "" Or str2 = "" Then Exit Sub

        Dim strMc As String = str2 & ","
        Dim strMc1 As String = ""
        Dim strs(), str As String

        strs = str1.Split(",")

        For Each str In strs
            ' Wrapping both sides in commas matches whole items only, so "ab" is not taken as "a".
            ' Example: fields "a,b,c" and typed "b" give TextBox1 "a,c" and TextBox2 "b".
            If Not ("," & strMc).Contains("," & str & ",") Then
                strMc1 &= str & ","
            End If
        Next

        e.Form.Controls("TextBox1").Value = strMc1.Trim(",")
        e.Form.Controls("TextBox2").Value = strMc.Trim(",")


        ' As in the radio-button handler, the chart is redrawn only once output rows exist.
        If Foxtable.GlobalProperties.Tables("输出_Table1").Rows.Count > 0 Then '判断是否已生成可用数据
            Foxtable.GlobalProperties.Functions.Execute("ToChart")
        End If

    End Sub


    Public Sub Click_c83d6857(ByVal e As Foxtable.ControlEventArgs)
        Dim fntDialog As New System.Windows.Forms.FontDialog()
        ' The dialog opens with TextBox2's current font. On OK the chosen font is applied to all
        ' three text boxes; on Cancel nothing changes.
        fntDialog.Font = e.Form.Controls("TextBox2").Font
        If fntDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            e.Form.Controls("TextBox2").Font = fntDialog.Font
            e.Form.Controls("TextBox3").Font = fntDialog.Font
            e.Form.Controls("TextBox4").Font = fntDialog.Font
        End If
    End Sub

    ''' <summary>
    ''' 文本输入变化事件
    ''' </summary>
    Public Sub TextChanged_c8ac5d4d(ByVal e As Foxtable.ControlEventArgs)

        Foxtable.GlobalProperties.Functions.Execute("Filter", Foxtable.GlobalProperties.Tables("录入窗口_Table1"), e.Sender.Text)

    End Sub

    ''' <summary>
    ''' 控件获得焦点事件
    ''' </summary>
    Public Sub Enter_c8ac5d4d(ByVal e As Foxtable.ControlEventArgs)
        '设置拖放窗口的查询和明细表

        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1") '获取listtree的明细表

        t.Sort = ""
        ' Same picker pattern, loading 采集_版类 under the shared Filter condition.
        t.Fill("Select * From 采集_版类 where " & CStr(Foxtable.GlobalProperties.Vars.Var("Filter")), "监测数据库", True)

        t.SetColVisibleWidth("版面名称|500|版面通称|346") '设置列的显示宽度


    End Sub

    ''' <summary>
    ''' 按下键盘
    ''' </summary>
    Public Sub KeyDown_c8ac5d4d(ByVal e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = System.Windows.Forms.Keys.Up Then

            ' The Up arrow returns focus to TextBox1.
            e.Form.Controls("TextBox1").Select()

        End If

        If e.KeyCode = System.Windows.Forms.Keys.Enter Then
            Dim CurrTable As Foxtable.Table = Foxtable.GlobalProperties.Tables("_录入")
            Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("录入窗口_Table1")  '获取listtree的明细表

            If t.Rows.Count = 1 Then  '输入确定

                ' 版面通称 goes into the current 录入 row, and 版面名称 is assigned through CurrTable.Value.
                CurrTable.Current("版面通称") = t.Rows(0)("版面通称")
                CurrTable.Value = t.Rows(0)("版面名称")

            End If
        End If
    End Sub

    Public Sub Click_c9a9b055(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("SplitContainer2").Visible = False

    End Sub


    Public Sub Click_ca7a1848(ByVal e As Foxtable.ControlEventArgs)

        ' The filter is cleared first, so every row of the table is showing when it is saved and
        ' passed to the export.
        Foxtable.GlobalProperties.Tables("叠版数据窗口_Table1").Filter = ""

        Foxtable.GlobalProperties.DataTables("叠版数据窗口_Table1").Save()

        Dim frm As Foxtable.WinForm.Form = Foxtable.GlobalProperties.Forms("主窗口")
        Dim ts As Date = frm.Controls("DateTimePicker2").Value
        Dim regionName As String = frm.Controls("ComboBox3").Value
        Dim mediaName As String = frm.Controls("ComboBox4").Value
        ' The file name is built as media name, region in 【】, the date from DateTimePicker2 as
        ' yyyyMMdd, then ".xls", placed in the Out folder under the project path. A second export
        ' for the same media, region and date uses the same name.
        Dim strFileName As String = Foxtable.GlobalProperties.ProjectPath & "Out\" & mediaName & "【" & regionName & "】" & Format(ts, "yyyyMMdd") & ".xls"


        Dim t As Foxtable.Table = Foxtable.GlobalProperties.Tables("叠版数据窗口_Table1")
        ' This comma list sets which columns are exported and in what order.
        Dim s As String = "版面叠次,叠次名称,报型,版别,版面通称,版面名称,纸质,是否地区版"
        '调用Excel导出函数 将叠版数据导出
        Foxtable.GlobalProperties.Functions.Execute("ToExcel", t, s, "叠版数据", strFileName, True)

    End Sub
    ''' <summary>
    ''' An empty filter argument is passed, so ReplaceFor writes 0 into 显示 for the table's rows.
    ''' </summary>
    Public Sub Click_cb16d974(ByVal e As Foxtable.ControlEventArgs)
        '取消所有行业选是
        Foxtable.GlobalProperties.DataTables("视图_Table1").ReplaceFor("显示", 0, "")

    End Sub
    Public Sub AfterLoad_cba06e73(ByVal e As Foxtable.FormEventArgs)
        ' 在此处添加事件处理程序。
        '提取品牌
        e.Form.Controls("TextBox1").Value = Foxtable.GlobalProperties.Vars.Var("r")("一级行业")
        ' Vars.Var("r") must hold a row with these industry columns before this form opens.
        e.Form.Controls("TextBox2").Value = Foxtable.GlobalProperties.Vars.Var("r")("二级行业")
        e.Form.Controls("TextBox3").Value = Foxtable.GlobalProperties.Vars.Var("r")("三级行业")
        e.Form.Controls("NumericComboBox1").Value = Foxtable.GlobalProperties.Vars.Var("r")("代码")

        ' 不能从主窗口获取，只能从品牌管理窗口获取行业代码
        Dim t As Foxtable.DataTable = Foxtable.GlobalProperties.CurrentTable.DataTable
        '设置空文本框不能输入超过长度的文字
        e.Form.Controls("TextBox1").MaxLength = t.DataCols("一级行业").MaxLength
        ' Length caps come from CurrentTable, so the table current when the form opens must have
        ' these three columns.
        e.Form.Controls("TextBox2").MaxLength = t.DataCols("二级行业").MaxLength
        e.Form.Controls("TextBox3").MaxLength = t.DataCols("三级行业").MaxLength


    End Sub


    Public Sub Click_cbe5a44f(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Forms("数据合并").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub CheckedChanged_cc4358be(ByVal e As Foxtable.ControlEventArgs)
        ' ComboBox3 can be edited only while this check box is ticked.
        e.Form.Controls("ComboBox3").Enabled = e.Sender.Checked
    End Sub
    Public Sub Click_cccad367(ByVal e As Foxtable.ControlEventArgs)

        ' The name and dates are written to row r before the optional insert, so they are kept
        ' whether or not inheriting is chosen.
        Foxtable.GlobalProperties.Vars.Var("r")("价格体系") = e.Form.Controls("TextBox1").Value
        Foxtable.GlobalProperties.Vars.Var("r")("起") = e.Form.Controls("DateTimePicker1").Value
        Foxtable.GlobalProperties.Vars.Var("r")("止") = e.Form.Controls("DateTimePicker2").Value
        '继承价格体系

        If e.Form.Controls("CheckBox1").checked = True And e.Form.Controls("TextBox1").Value <> "" Then  '判断是否需要继承

            Dim startDate, endDate As Date
            Dim sql, str As String

            str = e.Form.Controls("TextBox1").Value  '停用的价格体系
            startDate = e.Form.Controls("DateTimePicker1").Value '启用时间
            endDate = e.Form.Controls("DateTimePicker2").Value '截止时间

            sql = "insert into 采集_价格体系(区域,媒体名称,价格体系,起,止) "
            ' Adds one 采集_价格体系 row for each distinct region and media pair in 采集_媒体列表. Each new
            ' row carries the price system name and the chosen start and end dates.
            sql &= "select distinct 区域,媒体名称,'" & str.Replace("'", "''") & "' as 价格体系,'" & startDate & "' as 起,'" & endDate & "' as 止 from 采集_媒体列表 "

            ' Pairs with an empty or NULL region or media name are skipped.
            sql &= "where 区域<>'' and 区域 is not null and 媒体名称<>'' and 媒体名称 is not null " '取下个媒体
            ' NOT EXISTS skips pairs that already have this price system, so repeated clicks add
            ' no duplicates.
            sql &= "and (not exists (select * from 采集_价格体系 where 价格体系='" & str.Replace("'", "''") & "' and 采集_价格体系.区域=采集_媒体列表.区域 and 采集_价格体系.媒体名称=采集_媒体列表.媒体名称))"

            Foxtable.GlobalProperties.Functions.Execute("Command", sql)

        End If

        e.Form.Close()

    End Sub


    Public Sub DoubleClick_ccd4534a(ByVal e As Foxtable.ControlEventArgs)
        Dim openFileDlg As New System.Windows.Forms.OpenFileDialog()
        ' The dialog lists only jpg, bmp and gif files.
        openFileDlg.Filter = "图片文件|*.jpg;*.bmp;*.gif"

        If openFileDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' The control gets the chosen file path only on OK; Cancel leaves its value as it was.
            e.Sender.Value = openFileDlg.FileName
        End If
    End Sub

    Public Sub Click_cce9e7ac(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Foxtable.Row
        Dim Rows As List(Of Foxtable.Row)
        ' GetCheckedRows returns the ticked rows of Table3. An empty list shows the warning, and
        ' nothing is changed.
        Rows = Foxtable.GlobalProperties.Tables("价格体系管理_Table3").GetCheckedRows

        If Rows.Count = 0 Then
            System.Windows.Forms.MessageBox.Show("请先勾选需要修改的行业! ", "信息提示", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        Else
            Dim mr As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("确认将所有选择的行业都取消广告扫描吗? ", "信息提示", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Question)
            If mr = System.Windows.Forms.DialogResult.OK Then
                For Each r In Rows
                    ' Each confirmed row gets 0 in 图片. Cancelling the prompt leaves all rows
                    ' untouched.
                    r("图片") = 0
                Next
            End If
        End If


        ' Focus returns to the table in every case, whether the rows were changed or not.
        Foxtable.GlobalProperties.Tables("价格体系管理_Table3").Focus()

    End Sub

    Public Sub Click_cd7c7264(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()


    End Sub
End Module
