' Form and control event handlers for a Foxtable project, each wired to one form by its suffix and
' sharing state through Vars.Var and the first row of the _查询 table. Edit and batch-adjust forms
' are filled from values set beforehand in Vars (the row "r", the mode "YN1", the date "Date").
' Chart clicks store the hit series in "s1" and "s2" before opening the 图系 form. The settings
' handler builds a separator-joined string, keeps the second section of the saved one, stores it
' in _查询 and writes it encrypted to an ini file.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

    Public Sub AfterLoad_9b031582(ByVal e As Foxtable.FormEventArgs)

        Dim SqlS As String
        Dim DT As Foxtable.DataTable

        SqlS = "Select distinct 区域 from 采集_区域 where 1=1"
        ' Each ComboList is taken from Vars.Var("List") straight after the query call, so the call
        ' must leave its result there before the next line runs.
        Functions.Execute("Query", SqlS, "区域")
        e.Form.Controls("ComboBox1").ComboList = Vars.Var("List")

        ' Single quotes are doubled so region or media names containing a quote still form valid
        ' SQL; Vars.Var("r") must already hold a row when the form loads.
        SqlS = "Select distinct 报型 from 采集_报型 where 区域='" & Convert.ToString(Vars.Var("r")("区域")).Replace("'", "''") & "' and 媒体名称='" & Convert.ToString(Vars.Var("r")("媒体名称")).Replace("'", "''") & "'"
        Functions.Execute("Query", SqlS, "报型")
        e.Form.Controls("ComboBox2").ComboList = Vars.Var("List")

        e.Form.Controls("ComboBox1").Value = Vars.Var("r")("区域")
        e.Form.Controls("TextBox1").Value = Vars.Var("r")("媒体名称")
        e.Form.Controls("TextBox2").Value = Vars.Var("r")("媒体代码")
        e.Form.Controls("NumericComboBox1").Value = Vars.Var("r")("异型加收")
        e.Form.Controls("ComboBox2").Value = Vars.Var("r")("报型")
        e.Form.Controls("NumericComboBox2").Value = Vars.Var("r")("整版面积")

        ' Limiting each input to its column's MaxLength in the current table stops text longer
        ' than the column can store.
        DT = CurrentTable.DataTable
        e.Form.Controls("ComboBox1").MaxLength = DT.DataCols("区域").MaxLength
        e.Form.Controls("TextBox1").MaxLength = DT.DataCols("媒体名称").MaxLength
        e.Form.Controls("TextBox2").MaxLength = DT.DataCols("媒体代码").MaxLength
        e.Form.Controls("ComboBox2").MaxLength = DT.DataCols("报型").MaxLength

    End Sub

    Public Sub AfterLoad_9b25a690(ByVal e As Foxtable.FormEventArgs)

        Dim T1 As Table

        T1 = Tables("批量调整_Table1")
        ' YN1 picks the source table and its visible columns; any value other than 调整行业 loads the
        ' department list.
        If Vars.Var("YN1") = "调整行业" Then
            T1.Fill("select * from 采集_行业列表", "监测数据库", True)
            T1.SetColVisibleWidth("一级行业|138|二级行业|138|三级行业|138")
        Else
            T1.Fill("select * from 采集_部门", "监测数据库", True)
            T1.SetColVisibleWidth("来源地|84|一级部门|110|二级部门|110|三级部门|110")
        End If

        T1.DataTable.SysStyles("EmptyArea").BackColor = Color.White

        e.Form.Controls("DateTimePicker1").Value = Vars.Var("Date")
        e.Form.Controls("DateTimePicker2").Value = Date.Today

    End Sub

    Public Sub MouseDown_9be4a58c(ByVal e As Foxtable.ControlMouseEventArgs)

        Dim C1 As Foxtable.WinForm.Chart = e.Form.Controls("Chart1")
        Dim C2 As Foxtable.WinForm.Chart = e.Form.Controls("Chart2")
        Dim pointIndex, seriesIndex As Integer

        ' A hit on a primary-axis point returns the series index, which is reused to pick the
        ' matching series of Chart2.
        If C1.CoordToDataIndex(e.X, e.Y, seriesIndex, pointIndex) Then
            Vars.Var("s1") = C1.SeriesList(seriesIndex)
            ' The same series index is used on Chart2, so both charts must list their series in the
            ' same order.
            Vars.Var("s2") = C2.SeriesList(seriesIndex)

            Forms("图系").Open(Integer.MaxValue, Integer.MaxValue)
        End If

        ' Series on the second axis are checked only for non-pie charts with CheckedComboBox2 set;
        ' if both tests hit, these values replace the first ones and the form opens again.
        If (C1.ChartType <> ChartTypeEnum.Pie And e.Form.Controls("CheckedComboBox2").Value <> "") AndAlso C1.CoordToDataIndex2(e.X, e.Y, seriesIndex, pointIndex) Then
            Vars.Var("s1") = C1.SeriesList2(seriesIndex)
            Vars.Var("s2") = C2.SeriesList2(seriesIndex)

            Forms("图系").Open(Integer.MaxValue, Integer.MaxValue)
        End If

    End Sub

    Public Sub Click_9c13065e(ByVal e As Foxtable.ControlEventArgs)

        Dim Row1 As Row

        ' Moves the current row up one place: with rows numbered 3 and 4 and 4 current, it becomes
        ' 3, the row above becomes 4, and sorting by 序号 swaps them.
        Row1 = Tables("视图_Table1").Current
        If Row1 IsNot Nothing Then
            Row1("序号") -= 1
            Tables("视图_Table1").Position -= 1
            Row1 = Tables("视图_Table1").Current
            If Row1 IsNot Nothing Then
                Row1("序号") += 1
            End If
            Tables("视图_Table1").Sort = "序号"
        End If

    End Sub

    Public Sub AfterLoad_9e4c9b9a(ByVal e As Foxtable.FormEventArgs)

        e.Form.Controls("PictureViewer1").BindingField = "查询窗口_Table1.原稿图片"

    End Sub

    Public Sub Click_9e63f19e(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Close()

    End Sub

    Public Sub Validating_9ea68d87(ByVal e As Foxtable.ControlEventArgs)

        ' Cancelling keeps focus on the picker until a date is entered.
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
            MessageBox.Show("请输入有效的日期! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    Public Sub Click_9f1c2e67(ByVal e As Foxtable.ControlEventArgs)

        Tables("_查询").Rows(0)("H") = "分组统计"
        Forms("查询条件").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    Public Sub Click_9fee89f0(ByVal e As Foxtable.ControlEventArgs)

        Dim S1, S2, Path1 As String
        Dim I1, I2 As Integer
        Dim Str1() As String

        If e.Form.Controls("ComboBox1").Value = "" Or e.Form.Controls("CheckedComboBox1").Value = "" _
            Or e.Form.Controls("DateTimePicker1").Value = Nothing Or e.Form.Controls("DateTimePicker2").Value = Nothing Then
            MessageBox.Show("统计范围及分析区间为必须设置项目! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' CheckedComboBox1's "a,b" becomes 'a','b' so it can be used as a quoted list.
            S1 = e.Form.Controls("ComboBox1").Value & "ㄉ'" & e.Form.Controls("CheckedComboBox1").Value.Replace(",", "','") & "'ㄉ"
            ' Appends DateTimePicker1 to 4, then RadioButton1 to 4 checked flags, each followed by
            ' the separator.
            For I1 = 2 To 5
                S1 = S1 & e.Form.Controls("DateTimePicker" & I1 - 1).Value & "ㄉ"
            Next
            For I2 = 6 To 9
                S1 = S1 & e.Form.Controls("RadioButton" & I2 - 5).Checked & "ㄉ"
            Next
            ' The trailing separator is trimmed and § closes the first section.
            S1 = S1.Trim("ㄉ"c) & "§"

            S2 = Tables("_查询")(0, "G1", False)
            ' Only the section after § of the saved string is kept, so the stored value stays
            ' first section § second section.
            If S2 > "" Then
                Str1 = S2.Split("§"c)
                S1 += Str1(1)
            End If
            Tables("_查询")(0, "G1", False) = S1

            Path1 = ProjectPath & "Net\Httjsz.Ini"
            S1 = EncryptText(S1, "<ENCRYPTION_KEY_1>", "<ENCRYPTION_KEY_2>")
            ' The file is overwritten, not appended to.
            FileSys.WriteAllText(Path1, S1, False)

            e.Form.Close()
        End If

    End Sub

    Public Sub Click_a0420f70(ByVal e As Foxtable.ControlEventArgs)

        Tables("_查询")(0, "N", False) = "标题"
        Forms("图表外观").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

End Module
