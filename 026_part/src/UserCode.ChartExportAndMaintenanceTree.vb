' Handlers for a Foxtable app. One fills a customer-contact form from a row held in Vars("r"). One
' checks chart settings and passes them, with an export or embed flag, to App_ToExcel. One reloads
' a maintenance grid when a region/media tree node is clicked. Others unlock checked rows and page
' forward through a query table. The handlers share state only through Vars, the "_查询" table and
' named data tables, so each assumes those were set beforehand.
Option Compare Text
Imports System
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports System.Net.Mail
Imports Foxtable


Partial Public Module UserCode

    Public Sub AfterLoad_61a99a70(ByVal e As Foxtable.FormEventArgs)
        ' Vars("r") must already hold the selected row; each box mirrors one of its columns.
        e.Form.Controls("TextBox1").Value = Vars("r")("客户全称")
        e.Form.Controls("TextBox2").Value = Vars("r")("详细地址")
        e.Form.Controls("TextBox3").Value = Vars("r")("邮政编码")
        e.Form.Controls("TextBox4").Value = Vars("r")("联系人")
        e.Form.Controls("TextBox5").Value = Vars("r")("职务")
        e.Form.Controls("TextBox6").Value = Vars("r")("联系电话")
        e.Form.Controls("TextBox7").Value = Vars("r")("传真电话")
        e.Form.Controls("TextBox8").Value = Vars("r")("网站地址")
        e.Form.Controls("TextBox9").Value = Vars("r")("电子邮件")

        Dim dt As Foxtable.DataTable = CurrentTable.DataTable
        ' Each box's MaxLength is capped at its column's width in the current table, so typed text
        ' cannot exceed what the column stores.
        e.Form.Controls("TextBox1").MaxLength = dt.DataCols("客户全称").MaxLength
        e.Form.Controls("TextBox2").MaxLength = dt.DataCols("详细地址").MaxLength
        e.Form.Controls("TextBox3").MaxLength = dt.DataCols("邮政编码").MaxLength
        e.Form.Controls("TextBox4").MaxLength = dt.DataCols("联系人").MaxLength
        e.Form.Controls("TextBox5").MaxLength = dt.DataCols("职务").MaxLength
        e.Form.Controls("TextBox6").MaxLength = dt.DataCols("联系电话").MaxLength
        e.Form.Controls("TextBox7").MaxLength = dt.DataCols("传真电话").MaxLength
        e.Form.Controls("TextBox8").MaxLength = dt.DataCols("网站地址").MaxLength
        e.Form.Controls("TextBox9").MaxLength = dt.DataCols("电子邮件").MaxLength
    End Sub

    Public Sub Click_61cbdfe4(ByVal e As Foxtable.ControlEventArgs)
        Dim ValueCols As String = e.Form.Controls("CheckedComboBox1").Value
        Dim CategoryCols As String = e.Form.Controls("CheckedComboBox2").Value
        '2 数值轴(Y)不能为空或 x轴没有选择分类轴的时候 
        If ValueCols = "" Then
            MessageBox.Show("数据系列中的数值轴(Y)必须设置! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Exit Sub
        ElseIf e.Form.Controls("ListBox1").ComboList = "" Then
            MessageBox.Show("数值轴(Y)不能全部设置为次坐标轴! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Exit Sub
            '4 x轴必须是连续的列 
        ElseIf CategoryCols <> "" Then
            ' Each selected item is read as a number between its first character and its last ")".
            ' For example, "(12)Name" gives LastIndexOf(")") = 3, so Substring(1, 2) yields 12.
            Dim arr1 As String() = CategoryCols.Split(",")
            If arr1.Length > 1 Then
                Dim arr2(arr1.Length - 1) As Integer
                For i As Integer = 0 To arr1.Length - 1
                    arr2(i) = CInt(arr1(i).Substring(1, arr1(i).LastIndexOf(")") - 1))
                Next
                Array.Sort(arr2)
                ' After sorting, any gap above one rejects the choice. For example, 2,3,5 fails at
                ' 5-3=2, while 2,3,4 passes. A repeated number gives a gap of 0 and passes.
                For i As Integer = 1 To arr2.Length - 1
                    If arr2(i) - arr2(i - 1) > 1 Then
                        MessageBox.Show("如果X轴的分类列有多个, 那么它必须是连续的! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Next
            End If
        End If
        Dim 内嵌 As String
        内嵌 = CInt(e.Form.Controls("NumericComboBox1").Value) & "ㄉ" & CInt(e.Form.Controls("NumericComboBox2").Value) & "ㄉ" & e.Form.Controls("CheckBox1").Checked & "ㄉ" & e.Form.Controls("CheckBox2").Checked & "ㄉ" & e.Form.Controls("ComboBox1").Value & "ㄉ" & e.Form.Controls("ComboBox2").Value & "ㄉ" & e.Form.Controls("CheckBox3").Checked & "ㄉ" & e.Form.Controls("CheckBox4").Checked & "ㄉ" & e.Form.Controls("CheckedComboBox1").Value & "ㄉ" & e.Form.Controls("ListBox1").ComboList & "ㄉ" & e.Form.Controls("CheckedComboBox3").Value & "ㄉ" & e.Form.Controls("ListBox2").ComboList & "ㄉ" & e.Form.Controls("CheckBox6").Checked & "ㄉ" & e.Form.Controls("TextBox1").Value & "ㄉ" & e.Form.Controls("CheckBox7").Checked & "ㄉ" & e.Form.Controls("CheckBox8").Checked & "ㄉ" & e.Form.Controls("CheckBox9").Checked & "ㄉ" & e.Form.Controls("TextBox2").Value & "ㄉ" & e.Form.Controls("CheckBox10").Checked & "ㄉ" & e.Form.Controls("CheckBox14").Checked & "ㄉ" & e.Form.Controls("CheckedComboBox2").Value & "ㄉ" & e.Form.Controls("CheckBox5").Checked & "ㄉ" & e.Form.Controls("TextBox4").Value & "ㄉ" & e.Form.Controls("CheckBox11").Checked & "ㄉ" & e.Form.Controls("TextBox3").Value & "ㄉ" & e.Form.Controls("CheckBox12").Checked & "ㄉ" & e.Form.Controls("CheckBox13").Checked


        ' The handler tells its callers apart by focus: Button8 focused means export, otherwise
        ' embed. The mode goes in row 0, column "M" of "_查询" before App_ToExcel runs.
        If e.Form.Controls("Button8").Focused Then
            Tables("_查询")(0, "M") = "导出"
        Else
            Tables("_查询")(0, "M") = "内嵌图表"

        End If

        Functions.Execute("App_ToExcel", 内嵌)
    End Sub

    Public Sub NodeMouseClick_61d14056(ByVal e As Foxtable.TreeViewEventArgs)

        ' Unsaved edits are offered for saving before the grid is refilled, because Fill would
        ' replace them.
        With DataTables("选择维护窗口_Table1")
            If .HasChanges Then
                If MessageBox.Show("系统发现数据已经被修改,是否保存? ", "信息提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    .Save()
                End If
            End If
        End With

        ' Root nodes carry no region/media pair, so the panel is hidden and nothing loads.
        If e.Node.Level = 0 Then
            e.Form.Controls("Label1").Text = "编辑维护窗口"
            e.Form.Controls("Panel1").Visible = False
            Exit Sub
        End If

        Application.DoEvents()
        e.Form.Controls("Label1").Text = "数据加载中...."
        e.Form.Controls("Panel1").Visible = True


        ' FullPath splits on "\", giving region and media name. Single quotes are doubled for the
        ' SQL literal, so "B'C" becomes 媒体名称 = 'B''C'.
        Dim pa() As String = (e.Node.FullPath.Split("\"))
        Dim fi1 As String = "区域 = '" & pa(0).Replace("'", "''") & "' And 媒体名称 = '" & pa(1).Replace("'", "''") & "'"
        e.Form.Controls("Label4").Text = ("【" & pa(0) & " - " & pa(1) & "】")
        Dim sq As String
        Dim sc As String


        ' Vars("ColName") chooses the source table and a column layout, written as "column|width"
        ' pairs for SetColVisibleWidth.
        Select Case Vars("ColName")
            Case "版面叠次"
                sq = "Select * From 采集_叠类 where " & fi1
                sc = "版面叠次|100|叠次名称|318|报型|100"
            Case "版面名称"
                sq = "Select * From 采集_版类 where " & fi1
                sc = "版面名称|418|版面通称|100"
            Case "广告类型"
                sq = "Select * From 采集_广告类型 where " & fi1
                sc = "广告类型|518"
            Case "价格体系"
                sq = "Select * From 采集_价格体系 where " & fi1
                sc = "价格体系|318|起|100|止|100"
            Case "规格"
                sq = "Select * From 采集_规格列表 where " & fi1
                sc = "规格|110|高|80|宽|80|尺寸|168|面积|80"
        End Select
        With Tables("选择维护窗口_Table1")

            ' Loads from the "监测数据库" data source. The layout and the sort from the "Sort" function
            ' are then applied to the freshly filled columns.
            .Fill(sq, "监测数据库")
            .SetColVisibleWidth(sc)

            .Sort = Functions.Execute("Sort", Tables("选择维护窗口_Table1"))
            '不允许编辑
            .AllowEdit = False
            '把焦点移交给表格
            .Focus()
        End With

    End Sub

    Public Sub Click_61f4e8d8(ByVal e As Foxtable.ControlEventArgs)
        ' Only rows ticked in the grid are unlocked; other rows keep their lock state.
        Dim rows As List(Of Row) = Tables("编辑审核主窗口_Table1").GetCheckedRows()
        For Each row As Row In rows
            row.Locked = False
        Next

    End Sub

    Public Sub Click_624e0078(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.DataTable = DataTables("查询窗口_Table1")
        Dim currentpa As Integer = e.Form.Controls("NumericComboBox2").Value
        ' When the displayed page equals TotalPages + 1, the click is cancelled and no page loads.
        If currentpa = dt.TotalPages + 1 Then
            e.Cancel = True
            MessageBox.Show("已经到了最后一页! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The display moves forward by one, while LoadPage gets the old value. For example, a
        ' display of 3 becomes 4 and LoadPage becomes 3.
        e.Form.Controls("NumericComboBox2").Value = currentpa + 1
        dt.LoadPage = currentpa
        dt.Load(True)
    End Sub


End Module
