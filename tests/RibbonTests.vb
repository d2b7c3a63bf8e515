' Part 007: the ribbon's commands, used through the host's ribbon.
Imports System.IO

''' <summary>
''' Tests that reach the ribbon's commands by path and click them as a user would. Each test opens
''' its own project copy first, and most also log in before clicking.
''' </summary>
Public Class RibbonTests

    Private Shared Function Item(ByVal path As String) As RibbonMenu.RibbonItem
        Dim p() As String = path.Split("/"c)
        Dim i As RibbonMenu.RibbonItem = If(p(0).StartsWith("@"), GlobalProperties.ContextMenus(p(0).Substring(1)), GlobalProperties.RibbonTabs(p(0)))
        For Each name In p.Skip(1)
            i = i(name)
        Next
        Return i
    End Function

    <Fact>
    Public Sub MaintenanceFormsOpenWithTheirColumnAndTheUseIsLogged()
        TestProject.Open()
        LoginTests.LogIn()
        Item("Sjlr/Mtzl/Qy").PerformClick()
        Assert.Equal("区域", GlobalProperties.Vars("ColName"))
        Assert.Equal("候选值", GlobalProperties.Forms.OpenLog.Last())
        Item("Sjlr/Lrsz/Dcsz").PerformClick()
        Assert.Equal("版面叠次", GlobalProperties.Vars("ColName"))
        Assert.Equal("选择维护窗口", GlobalProperties.Forms.OpenLog.Last())
        ' Two commands were clicked, but only the 区域 one writes this message, so exactly one log
        ' row is expected.
        Assert.Equal(1L, TestProject.Scalar("select count(*) from user_日志 where 操作内容='使用了【区域】功能'"))
    End Sub

    <Fact>
    Public Sub EachTableShowsTheFormKeptInItsWindowInTheMainWindow()
        TestProject.Open()
        LoginTests.LogIn()
        Host.MainWindow = New MainForm()
        Try
            Host.MainWindow.Show()
            ' Each entry is "ribbon path|form name". After its click the main window must show
            ' exactly that one form among its visible child forms, so a form left visible by the
            ' previous click fails the check.
            For Each p In {"Sys/Guanli/CloseData|Start", "Cxtj/Cx/Ggcx|查询窗口", "Cxtj/Tj/Tjfx|输出", "Sjlr/Ppgl/Hygl|品牌管理", "Edit/Bjsh/Bjsh|编辑审核主窗口", "Sjlr/Sjlr/Gglr|主窗口"}
                Item(p.Split("|"c)(0)).PerformClick()
                Dim shown = Host.MainWindow.Controls.OfType(Of System.Windows.Forms.Form)().Where(Function(f) f.Visible).Select(Function(f) f.Name)
                Assert.Equal({p.Split("|"c)(1)}, shown)
            Next
        Finally
            ' Disposing and clearing the main window in Finally keeps a failed check from leaving
            ' it behind for later tests.
            Host.MainWindow.Dispose()
            Host.MainWindow = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub TheMainTableAndItsViewSwitch()
        TestProject.Open()
        LoginTests.LogIn()
        Item("Sjlr/Sjlr/Gglr").PerformClick()
        Assert.Same(GlobalProperties.Tables("_录入"), GlobalProperties.MainTable)
        Assert.Equal("录入", GlobalProperties.Tables("_录入").ViewName)
        Assert.NotNull(GlobalProperties.Forms("主窗口").Controls("DateTimePicker1").Value)
        Item("Cxtj/Cx/Ggcx").PerformClick()
        Assert.Same(GlobalProperties.Tables("_查询"), GlobalProperties.MainTable)
        Item("Sjlr/Ppgl/Bmgl").PerformClick()
        Assert.Same(GlobalProperties.Tables("_品牌"), GlobalProperties.CurrentTable)
    End Sub

    <Fact>
    Public Sub NothingInADisabledGroupCanBeClicked()
        TestProject.Open()
        LoginTests.LogIn()
        ' With nothing to review, selecting 编辑审核 disables its 编辑 group.
        CType(Item("Edit"), RibbonMenu.Tab).Select()
        Assert.False(Item("Edit/Edit").Enabled)
        ' Clearing the log first means any entry found afterwards could only have come from
        ' clicking the disabled group's button.
        Syscmd.Log.Clear()
        Item("Edit/Edit/Find").PerformClick()
        Assert.Empty(Syscmd.Log)
    End Sub

    <Fact>
    Public Sub TheCurrentTableIsExportedToXls()
        Dim folder As String = TestProject.Open()
        Dim file As String = Path.Combine(folder, "导出.xls")
        Dim t As Table = GlobalProperties.Tables("规格对照")
        Dim r As Row = t.AddNew()
        r("规格") = "半版" : r("高") = 17.5 : r("宽") = 24.0
        GlobalProperties.CurrentTable = t
        ' Queues the file path as the answer to the dialog the export opens, in the same "=" form
        ' TestProject.Open uses for the connection string.
        Dialogs.Reset("=" & file)
        Item("@Cell/ExcelDc").PerformClick()
        Dim sheet As System.Data.DataTable = Workbook.ReadSheets(file).Single()
        ' ReadSheets names each sheet with a trailing "$", so the sheet carries the exported
        ' table's name.
        Assert.Equal("规格对照$", sheet.TableName)
        Assert.Equal("半版", sheet.Rows(0)("规格"))
        Assert.Equal(17.5, sheet.Rows(0)("高"))
    End Sub

    <Fact>
    Public Sub APageSetupCheckBoxRewritesItsLine()
        Dim folder As String = TestProject.Open()
        GlobalProperties.Functions.Execute("Print_Setup")
        Dim setup As String = Path.Combine(folder, "Net", "PageSetup.Txt")
        Item("Print/Excel/Ymspjz").PerformClick()
        ' The file is split on CR alone, so each piece after the first keeps the LF that followed
        ' its CR. Piece 41 is the 42nd line, hence the vbLf prefix. The second click must write
        ' False back to that same line.
        Assert.Equal(vbLf & "页面水平居中=True", File.ReadAllText(setup).Split(vbCr(0))(41))
        Item("Print/Excel/Ymspjz").PerformClick()
        Assert.Equal(vbLf & "页面水平居中=False", File.ReadAllText(setup).Split(vbCr(0))(41))
    End Sub

    <Fact>
    Public Sub AToggleButtonFlipsAndUnflips()
        TestProject.Open()
        Dim toggle As RibbonMenu.ToggleButton = Item("Edit/Bjsh/MarkModified")
        toggle.PerformClick()
        Assert.True(toggle.Pressed)
        Assert.True(HostSettings.MarkModifedCell)
        toggle.PerformClick()
        Assert.False(HostSettings.MarkModifedCell)
    End Sub

    <Fact>
    Public Sub TheIdleTickShowsWhetherTheCurrentTableIsFiltered()
        TestProject.Open()
        Dim t As Table = GlobalProperties.Tables("规格对照")
        GlobalProperties.CurrentTable = t
        Dim toggle As RibbonMenu.ToggleButton = Item("Cxtj/SortAndFilter/Toggle")
        ' The idle tick sets the toggle's Pressed state from the current table, so each change
        ' below is only seen after Host.Idle runs.
        Host.Idle()
        Assert.False(toggle.Pressed)
        ' With no filter set, the Filter button is disabled.
        Assert.False(Item("Cxtj/SortAndFilter/Filter").Enabled)
        t.Filter = "规格='半版'"
        Host.Idle()
        Assert.True(toggle.Pressed)
        ' Turning ApplyFilter off while the Filter text stays must still release the toggle, so
        ' Pressed follows whether a filter is applied, not whether one is written.
        t.ApplyFilter = False
        Host.Idle()
        Assert.False(toggle.Pressed)
    End Sub

End Class
