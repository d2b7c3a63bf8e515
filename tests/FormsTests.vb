' Part 026: every form of the project opens from the running program and runs its AfterLoad.
' A form that its opener prepares (a row to edit, a list name, a chart series) gets that context
' first, as the opener sets it.
Imports System.IO

Public Class FormsTests

    ''' <summary>Sets what the form's opener sets before it opens the form.</summary>
    Private Shared Sub Prepare(ByVal name As String)
        ' Each Case puts into Vars, or into the tables and forms, the values that the form's
        ' AfterLoad reads. A name with no Case opens without any preparation.
        Dim v = GlobalProperties.Vars
        Select Case name
            ' These editors read YN2 as their mode. "新增" opens them for a new entry, while
            ' elsewhere YN2 holds the entry being replaced.
            Case "编辑Ftp站点", "编辑收件人", "编辑网址", "编辑邮箱帐户"
                v("YN2") = "新增"
            Case "视图"
                v("YN2") = "新增"
                v("YN1") = "【数据录入】视图管理"
            Case "候选值"
                ' ColName tells the list form which column's candidate values to load.
                v("ColName") = "区域"
            Case "候选值2"
                v("YN1") = "商品名称"
                v("YN2") = "品牌,碧桂园"
            Case "版面名称", "规格", "部门人员", "计价版位", "版面叠次", "品牌", "代理", "媒体报型", "媒体名称", "广告类型", "行业类别", "价格体系"
                ' The editors open on the current row of the maintenance list that 候选值 or
                ' 选择维护窗口 filled from the column's table.
                v("ColName") = name
                ' Maps each editor's form name to the table its list is filled from. Every name in
                ' this Case is a key, so the lookup cannot miss.
                Dim source As String = New Dictionary(Of String, String) From {
                    {"版面名称", "采集_版类"}, {"规格", "采集_规格列表"}, {"部门人员", "采集_部门人员"}, {"计价版位", "采集_计价版位"},
                    {"版面叠次", "采集_叠类"}, {"品牌", "YS_客户资料"}, {"代理", "YS_客户资料"}, {"媒体报型", "采集_报型"},
                    {"媒体名称", "采集_媒体列表"}, {"广告类型", "采集_广告类型"}, {"行业类别", "采集_行业列表"}, {"价格体系", "采集_价格体系"}}(name)
                Dim t As Table = GlobalProperties.Tables("候选值_Table1")
                ' "where 1=2" loads the source table's columns with no rows, so the row added next
                ' is the only one and is empty.
                t.Fill("select * from " & source & " where 1=2", "监测数据库", False)
                ' The new row is handed to the editor through Vars("r"), which is where the editor
                ' expects the row it edits.
                v("r") = t.AddNew()
                ' CurrentTable is set because the editors work on the current table's list, as
                ' they do when they are opened from it.
                GlobalProperties.CurrentTable = t
            Case "备注信息", "刊例价格"
                v("r") = GlobalProperties.Tables("_录入").AddNew()
                v("Filter") = "1=1"
            Case "刷新价格"
                GlobalProperties.Tables("价格体系管理_Table2").AddNew()
            Case "图表数据系列"
                ' Row 0, column N of _查询 names the item that the chart forms open on.
                GlobalProperties.Tables("_查询")(0, "N") = "C数据系列_推算额"
            Case "图表外观"
                GlobalProperties.Tables("_查询")(0, "N") = "标题"
            Case "图系"
                ' The series form reads two series from Vars("s1") and Vars("s2"). Both are given
                ' a caption so the form has text to show.
                v("s1") = New WinForm.ChartSeries With {.Text = "推算额"}
                v("s2") = New WinForm.ChartSeries With {.Text = "推算额"}
            Case "导出数据", "图表设置"
                GlobalProperties.CurrentTable = GlobalProperties.Tables("_录入")
            Case "客户资料"
                ' The customer form is opened on the filter in YN1, so a customer that matches the
                ' filter is inserted first.
                TestProject.Sql("insert into YS_客户资料 (客户类型, 品牌) values (@p0, @p1)", "非代理", "碧桂园")
                v("YN1") = "品牌='碧桂园'"
            Case "查看明细", "修改资料"
                Dim t As Table = GlobalProperties.Tables("品牌管理_Table1")
                ' "where False" loads only the columns. AddNew then gives the form a current row
                ' to work on.
                t.Fill("select * from {_品牌} where False", "", True)
                t.AddNew()
            Case "客户明细"
                Dim t As Table = GlobalProperties.Tables("输出_Table1")
                ' The columns of the customer statistics that 009's double-click opens it from.
                For Each c In {"区域", "媒体名称", "行业类别", "客户总量_客户数", "新增客户_客户数_值", "流失客户_客户数", "流失客户_转投客户_客户数",
                               "独家客户_客户数_值", "稳定客户_客户数_值", "缺少客户_客户数", "重叠客户_客户数_值"}
                    ' The columns are added as strings before AddNew so that the new row has every
                    ' field the form reads.
                    t.DataTable.DataCols.Add(c, GetType(String))
                Next
                t.AddNew()
                ' G2 holds "§"-separated fields that the customer detail form splits: a statistics
                ' kind, a grouping column, and two conditions.
                GlobalProperties.Tables("_查询")(0, "G2") = "客户统计§品牌§1=1§1=1"
            Case "叠版数据窗口"
                TestProject.Sql("insert into ys_叠版数据 (区域, 媒体名称, 日期, 版面叠次) values (@p0, @p1, @p2, @p3)", "广州", "羊城晚报", #3/2/2010#, "A叠")
                ' The date, region and medium on the main window select the stacking row seeded
                ' just above, which this form loads.
                Dim main As WinForm.Form = GlobalProperties.Forms("主窗口")
                main.Controls("DateTimePicker2").Value = #3/2/2010#
                main.Controls("ComboBox3").Value = "广州"
                main.Controls("ComboBox4").Value = "羊城晚报"
        End Select
    End Sub

    <Fact>
    Public Sub EveryFormOpensAndRunsItsAfterLoad()
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        Dim failures As New List(Of String)
        ' Every form definition file is visited. Failures are collected rather than asserted one
        ' at a time, so one run reports every broken form.
        For Each def As String In Directory.GetFiles(Path.Combine(folder, "Forms"), "*.txt")
            Dim name As String = Path.GetFileNameWithoutExtension(def)
            ' A form's own line starts with "*" and a tab, and its fields are tab-separated. Field
            ' 1 is the opening mode and field 2 is a comma list of handler names.
            Dim formLine() As String = File.ReadAllLines(def).Where(Function(l) l.StartsWith("*" & vbTab)).Select(Function(l) l.Split(vbTab(0))).FirstOrDefault()
            Dim handlers As String = If(formLine Is Nothing, "", formLine(2))
            ' Only the first handler whose name starts with "AfterLoad_" is required to run. A
            ' form with no such handler is checked only for opening.
            Dim afterLoad As String = If(handlers, "").Split(","c).FirstOrDefault(Function(h) h.StartsWith("AfterLoad_"))
            ' Closes any copy left open by the login or an earlier form, so the form opens fresh
            ' and its AfterLoad runs again.
            GlobalProperties.Forms(name).Close()
            ' Clearing Raised leaves only the handlers of this opening to be checked.
            Host.Raised.Clear()
            Dialogs.Reset()
            If formLine IsNot Nothing AndAlso formLine(1) = "Modal" Then
                ' A modal form is closed once it shows, as a user would close it.
                Dialogs.Reset("!")
                ' Open on a modal form waits until the form is closed. The queued step closes it
                ' as soon as it shows, so the loop can go on.
                Dialogs.Steps.Enqueue(Sub() GlobalProperties.Forms(name).BaseForm.Close())
            End If
            Try
                Prepare(name)
                GlobalProperties.Forms(name).Open()
                ' A modal form has already been closed again by the time Open returns, so the "not
                ' open" check applies only to the other forms.
                If Not GlobalProperties.Forms(name).Opened AndAlso formLine(1) <> "Modal" Then failures.Add(name & ": not open")
                If afterLoad IsNot Nothing AndAlso Not Host.Raised.Contains(afterLoad) Then failures.Add(name & ": " & afterLoad & " not run")
            Catch ex As Exception
                ' The failure keeps the first stack line that points into a project .vb script,
                ' followed by the message, so the failing line of the form's code can be found.
                failures.Add(name & ": " & ex.ToString().Split(vbLf(0)).FirstOrDefault(Function(l) l.Contains(".vb:")) & ex.Message)
            End Try
            ' Closes the form after each check so the next form is not opened over it.
            GlobalProperties.Forms(name).Close()
        Next
        ' All failures are reported together, one per line.
        Assert.True(failures.Count = 0, String.Join(vbLf, failures))
    End Sub

End Class
