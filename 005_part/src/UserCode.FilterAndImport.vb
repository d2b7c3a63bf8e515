' Module-level helpers that each take an Args object array: they filter a table from a
' comma-separated value list, write such a list into a current row, move focus on an entry form by
' column name, format numeric columns and import an Excel sheet. AFILTER_TJ and AKEYTODB both pair
' the i-th value with the i-th visible column, so lists must follow visible column order.
' AFROMEXCEL holds the connection "lssj" only for one import and passes the sheet choice through
' row 0, column "L" of "_查询".
Option Compare Text

Imports System.Math
Imports Microsoft.Win32.Registry
Imports Foxtable
Imports System.Collections.Generic
Imports System.IO.File
Imports System.Globalization.CultureInfo

Partial Public Module UserCode

    ''' <summary>
    ''' The result of "Filter_tj" is split on "ㄉ" into a filter and a sort string; an empty result
    ''' clears the filter and leaves Sort untouched.
    ''' </summary>
    Public Function AFILTER(ByVal Args() As Object)
        Dim Str As String
        Dim t As Table
        Dim s As String

        t = Args(0)
        s = Args(1)
        Str = Functions.Execute("Filter_tj", t, s)

        If Str = "" Then
            t.Filter = ""
        Else
            Dim Arr() As String
            Arr = Str.Split("ㄉ")
            t.Filter = Arr(0)
            t.Sort = Arr(1)
        End If
        t.Position = 0
    End Function

    ''' <summary>
    ''' Value i is tested against visible column i. For example, string column A, numeric column B
    ''' and "ab,5" give "A like '*ab*' and B = 5ㄉA,B". With no usable value the result is Nothing.
    ''' </summary>
    Public Function AFILTER_TJ(ByVal Args() As Object)
        Dim t As Table = Args(0)


        Dim slFilter As New List(Of String)
        Dim slColName As New List(Of String)


        Dim P As String
        Dim i As Integer
        Dim Str As String
        Dim FilterCols As String

        '获取查询列列表
        Dim c As Col
        Dim Cols As String
        For Each c In t.Cols
            If c.Visible = True Then Cols = Cols & "," & c.Name
        Next
        Cols = Cols.TrimStart(",")

        slColName.AddRange(Cols.Split(","))
        ' "[" is removed before "*" becomes "[*]", so the added brackets survive and "*" matches
        ' literally; quotes are doubled to stay inside the quoted pattern.
        slFilter.AddRange(Args(1).Replace("[", "").Replace("'", "''").Replace("*", "[*]").Split(","))

        '获取筛选条件
        i = 0
        For Each p In slFilter
            ' Values past the last visible column are dropped.
            If i < slColName.Count Then
                ' A numeric column gets a condition only when the value is a number, and the value
                ' is written unquoted. Other values for numeric columns are ignored.
                If t.Cols(slColName(i)).DataCol.IsNumeric = True And Trim(p).Length > 0 And IsNumeric(p) Then  '数字列对应的筛选值
                    Str = Str & " and " & slColName(i) & " = " & p
                    ' The part after "ㄉ" is what AFILTER assigns to Sort, so filtered columns
                    ' become the sort order.
                    FilterCols = FilterCols & "," & slColName(i)
                ElseIf t.Cols(slColName(i)).DataCol.IsString = True And p <> "" Then  '字符列对应的筛选值
                    ' Substring match: "ab" becomes like '*ab*'.
                    Str = Str & " and " & slColName(i) & " like '*" & p & "*'"
                    FilterCols = FilterCols & "," & slColName(i)
                End If
            End If
            ' i advances for skipped values too, so an empty entry keeps later values aligned with
            ' their columns.
            i = i + 1
        Next

        '去除Filter语句中第一个多余的and字符
        Dim Filter As String
        If Str <> "" Then
            ' Remove(0, 5) strips the leading five-character " and ", and Trim drops FilterCols'
            ' leading comma.
            Filter = Str.Remove(0, 5) & "ㄉ" & FilterCols.Trim(",")
        End If
        Return Filter
    End Function

    ''' <summary>
    ''' Focuses the control for the column named in Vars("ColName") on "录入窗口", selecting its group
    ''' box first; unmatched names change nothing.
    ''' </summary>
    Public Function AFOCUS(ByVal Args() As Object)
        Dim frm As WinForm.Form = Forms("录入窗口")

        Dim Cn As String
        Cn = Vars("ColName")

        If Cn = "版面叠次" Then
            frm.Controls("GroupBox1").Select
            frm.Controls("TextBox4").Select
        Elseif Cn = "版面名称" then
            frm.Controls("GroupBox1").Select
            frm.Controls("TextBox6").Select
        Elseif cn = "广告类型" then
            frm.Controls("GroupBox2").Select
            frm.Controls("TextBox8").Select
        Elseif cn = "计价版位" then
            frm.Controls("GroupBox2").Select
            frm.Controls("ComboBox1").Select
        Elseif cn = "发布形式" then
            frm.Controls("GroupBox2").Select
            frm.Controls("TextBox10").Select
        Elseif cn = "套色" then
            frm.Controls("GroupBox2").Select
            frm.Controls("TextBox11").Select
        Elseif cn = "规格" then

            ' "Rows" runs first; NumericComboBox1 is chosen when the current "_录入" row's "规格"
            ' contains "异型", otherwise NumericComboBox3.
            Functions.Execute("Rows")
             frm.Controls("GroupBox2").Select

            if tables("_录入").Current("规格").Contains("异型") then
                   frm.Controls("NumericComboBox1").Select
            Else
            frm.Controls("NumericComboBox3").Select

            end if

        Elseif cn = "品牌" then
            frm.Controls("GroupBox3").Select
            frm.Controls("CheckedComboBox1").Select
        Elseif cn = "商品名称" then
            frm.Controls("GroupBox3").Select
            frm.Controls("TextBox23").Select
        Elseif cn = "关联信息" then
            frm.Controls("GroupBox3").Select
            frm.Controls("TextBox21").Select
        Elseif cn = "来源地" then
            frm.Controls("GroupBox3").Select
            frm.Controls("TextBox27").Select
        Elseif cn = "人员" then
            frm.Controls("GroupBox3").Select
            frm.Controls("TextBox28").Select
        End If


frm = Nothing
    End Function

    Function AFORMAT(ByVal Args() As Object)
        Dim Dt As Table = Args(0)
        Dim Col As Col
        Dim R As Row

        For Each Col In Dt.Cols
            If Col.DataCol.IsNumeric Then
                '判断列是否是汇总列,只有汇总列才出0
                If Col.DataCol.Expression = "" Then
                    ' Zeros are overwritten with Nothing in the rows themselves, changing stored
                    ' data, not just display.
                    For Each R In Dt.Rows
                        If R(Col.Name) = 0 Then
                            R(Col.Name) = Nothing
                        End If
                    Next
                End If

                ' Int16, Int32 and Int64 contain "Int" and keep their format; Double or Decimal
                ' get "0.00".
                If Not Col.DataCol.DataType.Name.Contains("Int") Then Col.DataCol.SetFormat("0.00")
                ' This runs after the decimal format and overrides it, so a Double column named
                ' "x占比" ends as "0.00%". Contains and EndsWith stay case-sensitive despite Option
                ' Compare Text.
                If Col.Name.Contains("stp") Or Col.Name.Contains("cle") Or Col.Name.Contains("gpr") Or Col.Name.Contains("gdr") Or _
                Col.Name.Contains("hp") Or Col.Name.Contains("vp") Or Col.Name.Contains("jgbl") Or Col.Name.Contains("febl") Or _
                Col.Name.Contains("jgbh") Or Col.Name.Contains("febh") Or Col.Name.Contains("zzl") Or Col.Name.Contains("广告占版率") Or _
                Col.Name.EndsWith("贡献率") Or Col.Name.EndsWith("占比") Or Col.Name.EndsWith("份额") Or Col.Name.EndsWith("增幅") Then
                    Col.DataCol.SetFormat("0.00%")
                End If

            End If
        Next
        Dt.AutoSizeCols(2)
    End Function

    ''' <summary>
    ''' Args: Excel path, sheet name, target DataTable, comma-separated required headers; only those
    ''' columns are copied, then the target is saved.
    ''' </summary>
    Function AFROMEXCEL(ByVal Args() As Object)
        Dim ExcelFile As String = Args(0)
        Dim SheetName As String = Args(1)

        If Connections.Contains("lssj") Then
            Connections.Delete("lssj")
        End If
        ' HDR=YES takes column names from the first sheet row; IMEX=1 reads mixed-type columns as
        ' text.
        Connections.Add("lssj", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ExcelFile & ";Extended Properties=""EXCEL 8.0;HDR=YES;IMEX=1""")

        Tables("_查询")(0, "L") = SheetName
        If SheetName = "" Then
            Dim str As String
            ' Sheet names without "$_" are joined by line feeds, e.g. 'Sheet1$' becomes Sheet1,
            ' and stored in the cell before "数据表" opens.
            For Each str In GetTableNamesFromConnection("lssj")
                If Not str.Contains("$_") Then     '不要含有"$_"的sheet 
                    SheetName = SheetName & str.Replace("$", "").Trim("'") & vbLf
                End If
            Next
            SheetName = SheetName.Trim(vbLf)
            Tables("_查询")(0, "L") = SheetName
            Forms("数据表").Open(Integer.MaxValue, Integer.MaxValue)
        End If
        ' The cell, not the argument, decides which sheet is imported.
        SheetName = Tables("_查询")(0, "L")

        If SheetName <> "" Then
            Dim cmm As New SQLCommand
            cmm.ConnectionName = "lssj"
            ' "where 1=2" returns no rows, only the columns needed for the header check.
            cmm.CommandText = "select * from [" & SheetName & "$] where 1=2"

            Dim dt As DataTable
            dt = cmm.ExecuteReader

            '保证Excel符合目标表格式
            Dim ExcelColNames() As String
            ExcelColNames = Args(3).Split(",")
            Dim ExcelColName As String
            For Each ExcelColName In ExcelColNames
                ' A missing header stops the import before any row is added.
                If Not dt.DataCols.Contains(ExcelColName) Then
                    Connections.Delete("lssj")
                    MessageBox.Show("Excel中的表结构和目标表不匹配, 不能导入! " & vbCrLf & "请确认Excel文件中包含以下各列:" & vbCrLf & Args(3) & " ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return Nothing
                End If
            Next


            '显示导入的窗体 
            RibbonMenu.StatusBar.Message1 = "数据导入中"
            Application.DoEvents()
            RibbonMenu.StatusBar.ProgressBar.Visible = True


            '定义查询语句取数据
            cmm.CommandText = "select * from [" & SheetName & "$]"
            Dim SourceTable As DataTable    'excel中的数据表
            SourceTable = cmm.ExecuteReader

            dt = Args(2)
            Dim drNew As DataRow    '将要填入数据的目标数据表的一行
            Dim dr As DataRow   'excel中数据表的一行
            Dim DrName As String   '””意外的错误，所以赋值成新变量
            Dim ColName As String
            Dim bys() As Byte
            Dim i As Integer
            RibbonMenu.StatusBar.ProgressBar.Maximum = SourceTable.DataRows.Count
            i = 0
            For Each dr In SourceTable.DataRows
                i = i + 1
                drNew = dt.AddNew
                For Each ColName In ExcelColNames
                    '将要导入的列名转换为Foxtable中的内部列名
                    DrName = Functions.Execute("CtoN", Tables(dt.Name), ColName)

                    If dt.DataCols(DrName).IsDate Then
                        If dr(ColName) < #1/1/1900# Then
                            drNew(DrName) = Nothing
                        Else
                            drNew(DrName) = dr(ColName)
                        End If
                        '将excel表格内的部分文本类型直接清空
                    ElseIf dt.DataCols(DrName).IsString Then
                        ' Length counts bytes in the system ANSI encoding; text over MaxLength is
                        ' left empty, not truncated.
                        bys = System.Text.Encoding.Default.GetBytes(dr(ColName))
                        If bys.Length > dt.DataCols(DrName).MaxLength Then
                            drNew(DrName) = Nothing
                        Else
                            drNew(DrName) = dr(ColName)
                        End If

                    Else
                        drNew(DrName) = dr(ColName)
                    End If
                Next
                RibbonMenu.StatusBar.ProgressBar.Value = i
                Application.DoEvents()
                ' Row 50 of 200 shows 25.00%; DoEvents lets the status bar repaint.
                RibbonMenu.StatusBar.Message2 = " " & Format(i / SourceTable.DataRows.Count, "Percent")
                Application.DoEvents()
            Next

            '隐藏导入的窗体
            RibbonMenu.StatusBar.ProgressBar.Visible = False
            RibbonMenu.StatusBar.Message2 = ""
            '显示保存的窗体
            RibbonMenu.StatusBar.Message1 = "保存中..."
            Application.DoEvents()
            dt.Save()

            RibbonMenu.StatusBar.Reset()
        End If
        ' Runs whether or not a sheet was imported.
        Connections.Delete("lssj")
    End Function

    ''' <summary>
    ''' Writes Args(1)'s unescaped values into the current row's visible columns; extra values are
    ''' ignored, columns past the last value keep their contents.
    ''' </summary>
    Public Function AKEYTODB(ByVal Args() As Object)
        Dim slFilter As New List(Of String)
        Dim slColName As New List(Of String)


        Dim P As String

        Dim R As Row
        Dim i As Integer

        '获取查询列列表
        Dim c As Col
        Dim Cols As String
        For Each c In Args(0).Cols
            If c.Visible Then Cols = Cols & "," & c.Name
        Next
        Cols = Cols.TrimStart(",")

        slColName.AddRange(Cols.Split(","))

        slFilter.AddRange(Args(1).Split(","))

        R = Args(0).Current

        i = 0
        For Each p In slFilter
            If i < slColName.Count Then
                R(slColName(i)) = p
            End If
            i = i + 1
        Next
    End Function


End Module
