' Stand-in of the host: its main window: the ribbon as a plain menu bar, the main table in a
' grid (or the form kept in its window), a bar of the project's own tables to pick from and a status line. Closing it raises BeforeCloseProject, which may cancel; its idle ticks
' raise SystemIdle.
Imports System.Windows.Forms

Namespace Foxtable

    Public Class MainForm
        Inherits Form
        Private grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
        Private ReadOnly status As New StatusStrip
        Private ReadOnly statusText As New ToolStripStatusLabel
        Private ReadOnly tableBar As New ToolStrip With {.Dock = DockStyle.Bottom, .GripStyle = ToolStripGripStyle.Hidden}

        Public Sub New()
            Text = IO.Path.GetFileName(FileSystem.Map(ProjectPath).TrimEnd(IO.Path.DirectorySeparatorChar))
            Width = 1000
            Height = 700
            StartPosition = FormStartPosition.CenterScreen
            Dim menu As New MenuStrip
            For Each t As RibbonMenu.RibbonItem In RibbonTabs
                menu.Items.Add(MenuItem(t))
            Next
            status.Items.Add(statusText)
            ' The project's own tables (not the forms' grids): a click makes one the main table.
            For Each n As String In DataModel.TablesIni.Sections.Where(Function(x) Not System.Text.RegularExpressions.Regex.IsMatch(x, "_Table\d+$"))
                Dim b As New ToolStripButton(n) With {.Name = n}
                AddHandler b.Click, Sub(s, e) MainTable = Tables(b.Name)
                tableBar.Items.Add(b)
            Next
            Controls.Add(grid)
            Controls.Add(menu)
            Controls.Add(tableBar)
            Controls.Add(status)
            MainMenuStrip = menu
            AddHandler Application.Idle, AddressOf OnIdle
            If MainTable IsNot Nothing Then ShowTable(MainTable)
        End Sub

        ''' <summary>A menu entry for a ribbon item: tabs and groups open their items; an item's click uses it.</summary>
        Friend Shared Function MenuItem(ByVal item As RibbonMenu.RibbonItem) As ToolStripMenuItem
            Dim m As New ToolStripMenuItem(item.Text)
            If item.Items.Count > 0 AndAlso item.Handlers.Any(Function(h) h.StartsWith("Click_")) AndAlso Not TypeOf item Is RibbonMenu.Tab Then
                ' A split button's own command comes first in its list.
                Dim own As New ToolStripMenuItem(item.Text) With {.Tag = item}
                AddHandler own.Click, Sub(s, e) item.PerformClick()
                m.DropDownItems.Add(own)
            End If
            For Each child As RibbonMenu.RibbonItem In item.Items
                m.DropDownItems.Add(MenuItem(child))
            Next
            AddHandler m.DropDownOpening, Sub(s, e)
                                              If TypeOf item Is RibbonMenu.Tab Then CType(item, RibbonMenu.Tab).Select()
                                              For Each sub_ As ToolStripMenuItem In m.DropDownItems.OfType(Of ToolStripMenuItem)()
                                                  Dim r As RibbonMenu.RibbonItem = CType(sub_.Tag, RibbonMenu.RibbonItem)
                                                  sub_.Enabled = r.Usable
                                                  sub_.Visible = r.Visible
                                                  If TypeOf r Is RibbonMenu.ToggleButton Then sub_.Checked = CType(r, RibbonMenu.ToggleButton).Pressed
                                                  If TypeOf r Is RibbonMenu.CheckBox Then sub_.Checked = CType(r, RibbonMenu.CheckBox).Checked
                                              Next
                                          End Sub
            If item.Items.Count = 0 Then AddHandler m.Click, Sub(s, e) item.PerformClick()
            m.Tag = item
            Return m
        End Function

        ''' <summary>Shows a table in a new grid, so that only its events are raised from there; a table with a
        ''' form kept in its window shows that form instead, in the window's place.</summary>
        Public Sub ShowTable(ByVal t As Table)
            If t Is Nothing Then Return
            For Each b As ToolStripButton In tableBar.Items
                b.Checked = b.Name = t.Name
            Next
            For Each f As Form In DataTables.Where(Function(x) x.Window <> "" AndAlso Forms(x.Window).Opened).Select(Function(x) Forms(x.Window).BaseForm)
                If f.TopLevel Then
                    f.Owner = Nothing
                    f.TopLevel = False
                    f.FormBorderStyle = FormBorderStyle.None
                    f.Dock = DockStyle.Fill
                    Controls.Add(f)
                End If
                f.Visible = f.Name = t.DataTable.Window
                If f.Visible Then f.BringToFront()
            Next
            grid.Visible = t.DataTable.Window = ""
            If Not grid.Visible Then Return
            Dim g As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
            Controls.Remove(grid)
            grid.Dispose()
            grid = g
            Controls.Add(grid)
            grid.BringToFront()
            t.Bind(grid)
        End Sub

        Private Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
            Host.Idle()
            statusText.Text = RibbonMenu.StatusBar.DefaultMessage & "  " & RibbonMenu.StatusBar.Message3
        End Sub

        ''' <summary>The project's forms opened with the project stay above the main window; the form shown in
        ''' the main table's window has the focus (its controls are not left, so not validated, by the window's own).</summary>
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            ActiveControl = Controls.OfType(Of Form)().FirstOrDefault(Function(f) f.Visible)
            For Each f As WinForm.Form In Forms.OpenForms().Where(Function(x) x.BaseForm.TopLevel)
                f.BaseForm.Owner = Me
                f.BaseForm.BringToFront()
            Next
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If Not Host.CloseProject() Then e.Cancel = True
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            RemoveHandler Application.Idle, AddressOf OnIdle
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
