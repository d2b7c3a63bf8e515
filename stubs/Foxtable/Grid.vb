' Stand-in of the host: the grid view of a data table (Table/Row/Col): its rows in the order and
' filter of a DataView, the current cell, checked rows and column settings.
Namespace Foxtable

    Partial Public Class Table
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly View As System.Data.DataView
        Public ReadOnly Property Cols As ColCollection
        Private _position As Integer
        Friend ReadOnly CheckedRows As New HashSet(Of System.Data.DataRow)
        ''' <summary>The column of the current cell.</summary>
        Public Property ColSel As Integer
        Public Property RowSel As Integer
        Public Property ShowCheckBox As Boolean
        Public Property ListMode As Boolean
        Public Property AllowEdit As Boolean = True
        Public Property ApplyFilter As Boolean = True
        Public Property ApplySort As Boolean = True
        ''' <summary>Whether the grid offers a new row at its end: held.</summary>
        Public Property AutoAddNew As Boolean
        Public Sub BuildHeader()
        End Sub
        Public ReadOnly Property PrintInfo As New PrintInfo
        Public Property TreeVisible As Boolean
        ''' <summary>The selected range: rows TopRow..BottomRow, columns LeftCol..RightCol (the current cell when nothing more is selected).</summary>
        Public Property TopRow As Integer
            Get
                Return If(_top < 0, Position, _top)
            End Get
            Set(ByVal v As Integer)
                _top = v
            End Set
        End Property
        Public Property BottomRow As Integer
            Get
                Return If(_bottom < 0, Position, _bottom)
            End Get
            Set(ByVal v As Integer)
                _bottom = v
            End Set
        End Property
        Public Property LeftCol As Integer
            Get
                Return If(_left < 0, ColSel, _left)
            End Get
            Set(ByVal v As Integer)
                _left = v
            End Set
        End Property
        Public Property RightCol As Integer
            Get
                Return If(_right < 0, ColSel, _right)
            End Get
            Set(ByVal v As Integer)
                _right = v
            End Set
        End Property
        Private _top, _bottom, _left, _right As Integer
        ''' <summary>The name of the view last opened.</summary>
        Public Property ViewName As String

        ''' <summary>The current cell's value as text.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim v As Object = If(Position < 0, Nothing, Value)
                Return If(v Is Nothing, "", CStr(v))
            End Get
        End Property

        ''' <summary>Counts, sums … the numeric cells of a range.</summary>
        Public Function Aggregate(ByVal kind As AggregateEnum, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer) As Double
            Dim values As New List(Of Double)
            Dim rs = Rows
            For r As Integer = top To bottom
                For c As Integer = left To right
                    Dim v As Object = rs(r)(Cols(c).Name)
                    If v IsNot Nothing AndAlso IsNumeric(v) Then values.Add(CDbl(v))
                Next
            Next
            If values.Count = 0 Then Return 0
            Dim mean As Double = values.Average()
            Dim sq As Double = values.Sum(Function(x) (x - mean) ^ 2)
            Select Case kind
                Case AggregateEnum.Count : Return values.Count
                Case AggregateEnum.Sum : Return values.Sum()
                Case AggregateEnum.Average : Return mean
                Case AggregateEnum.Max : Return values.Max()
                Case AggregateEnum.Min : Return values.Min()
                Case AggregateEnum.Var : Return If(values.Count > 1, sq / (values.Count - 1), 0)
                Case AggregateEnum.VarPop : Return sq / values.Count
                Case AggregateEnum.Std : Return If(values.Count > 1, Math.Sqrt(sq / (values.Count - 1)), 0)
                Case AggregateEnum.StdPop : Return Math.Sqrt(sq / values.Count)
            End Select
            Return 0
        End Function

        Public Sub OpenView(ByVal name As String)
            ViewName = name
        End Sub

        ''' <summary>Printing is not rebuilt: the request is recorded.</summary>
        Public Sub Print(Optional ByVal preview As Boolean = False, Optional ByVal showDialog As Boolean = False)
            Syscmd.Log.Add("Table.Print")
        End Sub

        Public Sub Refresh()
        End Sub

        Public Sub New(ByVal dt As DataTable)
            DataTable = dt
            View = New System.Data.DataView(dt.Base)
            Cols = New ColCollection(Me)
            _top = -1 : _bottom = -1 : _left = -1 : _right = -1
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DataTable.Name
            End Get
        End Property

        ''' <summary>Loads the rows of a query: from a data source ("" for the host's own tables, written {name}).</summary>
        Public Sub Fill(ByVal sql As String, ByVal dataSource As String, Optional ByVal [readOnly] As Boolean = False)
            DataTable.Fill(SqlLayer.Query(dataSource, sql))
            DataTable.KeepSource(sql, dataSource, [readOnly])
            AllowEdit = Not [readOnly]
        End Sub

        Public Sub Fill(ByVal sql As String, ByVal [readOnly] As Boolean)
            Fill(sql, "", [readOnly])
        End Sub

        Friend Sub Reset()
            CheckedRows.Clear()
            _position = 0
            _current = Nothing
            _filter = ""
            View.RowFilter = ""
            View.Sort = ""
        End Sub

        ''' <summary>A grid does not take the new columns of a refilled table by itself: it is bound afresh.</summary>
        Friend Sub Rebind()
            grids.RemoveAll(Function(g) g.IsDisposed)
            For Each g In grids
                g.DataSource = Nothing
                g.DataSource = View
            Next
            RaiseEvent CurrentMoved()
        End Sub
        Private ReadOnly grids As New List(Of System.Windows.Forms.DataGridView)

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Dim l As New List(Of Row)
                For i As Integer = 0 To View.Count - 1
                    l.Add(New Row(Me, DataTable.Wrap(View(i).Row), i))
                Next
                Return l
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return View.Count
            End Get
        End Property

        ''' <summary>The filter set; a row added while it hides the row stays shown until it is set again.</summary>
        Public Property Filter As String
            Get
                Return _filter
            End Get
            Set(ByVal value As String)
                _filter = If(value, "")
                View.RowFilter = _filter
                If DataTable.Base.Columns.Contains(KeptShown) Then DataTable.Base.Columns.Remove(KeptShown)
                RaiseEvent CurrentMoved()
            End Set
        End Property
        Private _filter As String = ""
        ''' <summary>The mark (a column of the rows only, not of the data table's columns) of the rows added while the filter hides them.</summary>
        Private Const KeptShown As String = "_KeptShown"

        Public Property Sort As String
            Get
                Return View.Sort
            End Get
            Set(ByVal value As String)
                View.Sort = value
                RaiseEvent CurrentMoved()
            End Set
        End Property

        ''' <summary>The current row's place among the visible rows: the current row stays current while the
        ''' sort or filter moves it; where it is gone, the row now at its place is current.</summary>
        Public Property Position As Integer
            Get
                If _current IsNot Nothing AndAlso Not (_position >= 0 AndAlso _position < View.Count AndAlso View(_position).Row Is _current) Then
                    Dim i As Integer = FindRow(DataTable.Wrap(_current))
                    If i >= 0 Then _position = i Else _current = Nothing
                End If
                Return Math.Min(_position, View.Count - 1)
            End Get
            Set(ByVal value As Integer)
                Dim changed As Boolean = value <> Position
                _position = value
                _current = If(value >= 0 AndAlso value < View.Count, View(value).Row, Nothing)
                ShowCurrent()
                RaiseEvent CurrentMoved()
                If changed Then DataTable.RaiseEvent_("CurrentChanged", New TableEventArgs(Me))
            End Set
        End Property
        Private _current As System.Data.DataRow
        ''' <summary>Raised where the current row may have changed (the boxes bound to the table show it).</summary>
        Friend Event CurrentMoved()

        ''' <summary>The grids show the current row as theirs. A grid's own moves are taken only from its user (userMoving):
        ''' it also moves its current cell by itself as its rows change, to a place that may hold another row by then.</summary>
        Private Sub ShowCurrent()
            grids.RemoveAll(Function(g) g.IsDisposed)
            Dim p As Integer = Position
            For Each g In grids
                If p < 0 OrElse p >= g.Rows.Count OrElse g.IsCurrentCellInEditMode OrElse (g.CurrentCell IsNot Nothing AndAlso g.CurrentCell.RowIndex = p) Then Continue For
                Dim c = If(g.CurrentCell IsNot Nothing AndAlso g.CurrentCell.Visible, g.Columns(g.CurrentCell.ColumnIndex), g.Columns.GetFirstColumn(System.Windows.Forms.DataGridViewElementStates.Visible))
                If c IsNot Nothing Then g.CurrentCell = g(c.Index, p)
            Next
        End Sub
        Private userMoving As Boolean
        Private rebinding As Boolean

        ''' <summary>Makes a row just added the current one; while the filter hides it, it is marked to stay shown.</summary>
        Friend Sub MakeCurrent(ByVal r As System.Data.DataRow)
            If FindRow(DataTable.Wrap(r)) < 0 AndAlso _filter <> "" Then
                If Not DataTable.Base.Columns.Contains(KeptShown) Then DataTable.Base.Columns.Add(KeptShown, GetType(Boolean))
                r(KeptShown) = True
                View.RowFilter = "(" & _filter & ") or [" & KeptShown & "] = true"
            End If
            Position = FindRow(DataTable.Wrap(r))
        End Sub

        Public ReadOnly Property Current As Row
            Get
                Dim p As Integer = Position
                If p < 0 Then Return Nothing
                Return New Row(Me, DataTable.Wrap(View(p).Row), p)
            End Get
        End Property

        ''' <summary>The value of the current cell (current row, ColSel).</summary>
        Public Property Value As Object
            Get
                If Current Is Nothing OrElse ColSel < 0 Then Return Nothing
                Return Current(Cols(ColSel).Name)
            End Get
            Set(ByVal v As Object)
                If Current IsNot Nothing AndAlso ColSel >= 0 Then Current(Cols(ColSel).Name) = v
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer, ByVal col As Integer) As Object
            Get
                Return Item(index, Cols(col).Name)
            End Get
            Set(ByVal value As Object)
                Item(index, Cols(col).Name) = value
            End Set
        End Property

        ''' <summary>A cell of a visible row; the third argument, kept for the code's calls, changes nothing here.</summary>
        Default Public Property Item(ByVal index As Integer, ByVal col As String, Optional ByVal original As Boolean = False) As Object
            Get
                Return Rows(index)(col)
            End Get
            Set(ByVal value As Object)
                Rows(index)(col) = value
            End Set
        End Property

        ''' <summary>Adds rows (the last one added is returned).</summary>
        Public Function AddNew(ByVal count As Integer) As Row
            Dim r As Row = Nothing
            For i As Integer = 1 To count
                r = AddNew()
            Next
            Return r
        End Function

        Public Function AddNew() As Row
            Dim r As DataRow = DataTable.AddNew()
            If r Is Nothing Then Return Nothing
            MakeCurrent(r.Base)
            Return Current
        End Function

        Public Function Compute(ByVal expression As String, Optional ByVal filter As String = "") As Object
            Dim f As String = If(filter, "")
            If View.RowFilter <> "" Then f = If(f = "", View.RowFilter, "(" & View.RowFilter & ") and (" & f & ")")
            Dim v As Object = DataTable.Base.Compute(expression, f)
            Return If(v Is DBNull.Value, Nothing, v)
        End Function

        ''' <summary>The number of header rows: the most parts a visible column's caption has, split by "_".</summary>
        Public ReadOnly Property HeaderRows As Integer
            Get
                Dim n As Integer = 1
                For Each c As Col In Cols
                    If c.Visible Then n = Math.Max(n, If(c.Caption, c.Name).Split("_"c).Length)
                Next
                Return n
            End Get
        End Property

        Public Sub AutoSizeCols(Optional ByVal extra As Integer = 0)
        End Sub

        ''' <summary>Writes the visible columns' captions (split by "_" into header rows) to a sheet at (row, col).</summary>
        Public Sub CreateSheetHeader(ByVal sheet As XLS.Sheet, ByVal row As Integer, ByVal col As Integer, Optional ByVal merge As Boolean = True)
            Dim n As Integer = HeaderRows
            Dim c As Integer = col
            For Each column As Col In Cols
                If Not column.Visible Then Continue For
                Dim parts() As String = If(column.Caption, column.Name).Split("_"c)
                For i As Integer = 0 To n - 1
                    sheet(row + i, c).Value = parts(Math.Min(i, parts.Length - 1))
                Next
                c += 1
            Next
        End Sub

        ''' <summary>Writes the visible columns and rows to an .xls file, in a sheet of that name.</summary>
        Public Sub SaveExcel(ByVal file As String, ByVal sheetName As String, Optional ByVal flags As Object = Nothing)
            Dim book As New XLS.Book()
            Dim sheet As XLS.Sheet = book.Sheets(0)
            sheet.Name = sheetName
            CreateSheetHeader(sheet, 0, 0)
            Dim r As Integer = HeaderRows
            Dim visible = Cols.Where(Function(c) c.Visible).ToList()
            For Each row As Row In Rows
                For i As Integer = 0 To visible.Count - 1
                    sheet(r, i).Value = row(visible(i).Name)
                Next
                r += 1
            Next
            book.Save(file)
        End Sub

        Public Function GetCheckedRows() As List(Of Row)
            Return Rows.Where(Function(r) r.Checked).ToList()
        End Function

        Public Sub ClearCheckedRows()
            CheckedRows.Clear()
        End Sub

        Public Sub [Select](ByVal row As Integer, ByVal col As Object)
            FocusCell(row, If(TypeOf col Is String, Cols.IndexOf(CStr(col)), CInt(col)))
        End Sub

        ''' <summary>Moves the focus to a cell; where it is another cell of an editable table, PrepareEdit is raised
        ''' with IsFocusCell, for the cell's editor to be made ready.</summary>
        Private Sub FocusCell(ByVal row As Integer, ByVal col As Integer)
            Dim moved As Boolean = row <> Position OrElse col <> ColSel
            Position = row
            ColSel = col
            If moved AndAlso AllowEdit AndAlso Current IsNot Nothing AndAlso col >= 0 Then DataTable.RaiseEvent_("PrepareEdit", New RowColEventArgs(Me, Current, Cols(col)) With {.IsFocusCell = True})
        End Sub

        Public Sub Focus()
            CurrentTable = Me
        End Sub

        ''' <summary>A user's edit of a cell: PrepareEdit, ValidateEdit (either may cancel), the value set
        ''' (DataColChanging, DataColChanged), AfterEdit. False when the edit was cancelled.</summary>
        Public Function Edit(ByVal row As Integer, ByVal col As String, ByVal text As String) As Boolean
            FocusCell(row, Cols.IndexOf(col))
            Dim r As Row = Rows(row)
            Dim c As Col = Cols(col)
            Dim prepare As New RowColEventArgs(Me, r, c)
            DataTable.RaiseEvent_("PrepareEdit", prepare)
            If prepare.Cancel OrElse Not AllowEdit OrElse Not c.AllowEdit OrElse r.Locked Then Return False
            Dim validate As New ValidateEditEventArgs(Me, r, c, text)
            DataTable.RaiseEvent_("ValidateEdit", validate)
            If validate.Cancel Then Return False
            r(col) = If(validate.Text = "", Nothing, CObj(validate.Text))
            DataTable.RaiseEvent_("AfterEdit", New RowColEventArgs(Me, r, c))
            Return True
        End Function

        ''' <summary>A key pressed in the grid: KeyDown; False when the handler cancelled the key.</summary>
        Public Function PressKey(ByVal key As System.Windows.Forms.Keys) As Boolean
            Dim a As New KeyEventArgs(Me, key)
            DataTable.RaiseEvent_("KeyDown", a)
            Return Not a.Cancel
        End Function

        ''' <summary>Shows the table in a grid control: edits and keys there raise the table's events.</summary>
        Friend Sub Bind(ByVal g As System.Windows.Forms.DataGridView)
            g.DataSource = View
            grids.Add(g)
            AddHandler g.MouseDown, Sub(s, e) userMoving = True
            AddHandler g.MouseUp, Sub(s, e) userMoving = False
            AddHandler g.KeyUp, Sub(s, e) userMoving = False
            AddHandler g.CurrentCellChanged, Sub(s, e)
                                                 If g.CurrentCell Is Nothing Then Return
                                                 If Not userMoving Then
                                                     ' The grid moved by itself (its rows changed): it is put back on the current row.
                                                     If g.IsHandleCreated AndAlso g.CurrentCell.RowIndex <> Position Then g.BeginInvoke(New Action(AddressOf ShowCurrent))
                                                     Return
                                                 End If
                                                 FocusCell(g.CurrentCell.RowIndex, Cols.IndexOf(g.Columns(g.CurrentCell.ColumnIndex).DataPropertyName))
                                             End Sub
            AddHandler g.DataBindingComplete, Sub(s, e) ShowCols()
            AddHandler g.Enter, Sub(s, e) CurrentTable = Me
            AddHandler g.CellFormatting, Sub(s, e) DrawCell(g, e)
            AddHandler g.EditingControlShowing, Sub(s, e)
                                                    RemoveHandler e.Control.KeyDown, AddressOf EditKeyDown
                                                    AddHandler e.Control.KeyDown, AddressOf EditKeyDown
                                                End Sub
            AddHandler g.MouseDown, Sub(s, e)
                                        If e.Button <> System.Windows.Forms.MouseButtons.Right Then Return
                                        Dim hit = g.HitTest(e.X, e.Y)
                                        If hit.RowIndex >= 0 AndAlso hit.ColumnIndex >= 0 Then g.CurrentCell = g(hit.ColumnIndex, hit.RowIndex)
                                        Dim menu As RibbonMenu.RibbonItem = ShowContextMenu()
                                        If menu Is Nothing Then Return
                                        Dim strip As New System.Windows.Forms.ContextMenuStrip
                                        For Each c As RibbonMenu.RibbonItem In menu.Items
                                            Dim m As System.Windows.Forms.ToolStripMenuItem = MainForm.MenuItem(c)
                                            m.Enabled = c.Enabled
                                            strip.Items.Add(m)
                                        Next
                                        strip.Show(System.Windows.Forms.Cursor.Position)
                                    End Sub
            AddHandler g.KeyDown, Sub(s, e)
                                      userMoving = True
                                      e.Handled = Not PressKey(e.KeyData)
                                  End Sub
            AddHandler g.CellDoubleClick, Sub(s, e) DataTable.RaiseEvent_("DoubleClick", New RowColEventArgs(Me, If(e.RowIndex >= 0, Rows(e.RowIndex), Nothing), If(e.ColumnIndex >= 0, Cols(g.Columns(e.ColumnIndex).DataPropertyName), Nothing)))
            AddHandler g.CellBeginEdit, Sub(s, e)
                                            Dim a As New RowColEventArgs(Me, Rows(e.RowIndex), Cols(g.Columns(e.ColumnIndex).DataPropertyName))
                                            DataTable.RaiseEvent_("PrepareEdit", a)
                                            e.Cancel = a.Cancel OrElse Not AllowEdit OrElse Not a.Col.AllowEdit
                                        End Sub
            AddHandler g.CellValidating, Sub(s, e)
                                             If Not g.IsCurrentCellInEditMode Then Return
                                             Dim a As New ValidateEditEventArgs(Me, Rows(e.RowIndex), Cols(g.Columns(e.ColumnIndex).DataPropertyName), CStr(e.FormattedValue))
                                             DataTable.RaiseEvent_("ValidateEdit", a)
                                             e.Cancel = a.Cancel
                                         End Sub
            AddHandler g.CellEndEdit, Sub(s, e) DataTable.RaiseEvent_("AfterEdit", New RowColEventArgs(Me, Rows(e.RowIndex), Cols(g.Columns(e.ColumnIndex).DataPropertyName)))
        End Sub

        ''' <summary>A cell drawn: DrawCell may give the text shown and a style (one added by AddUserStyle).</summary>
        Private Sub DrawCell(ByVal g As System.Windows.Forms.DataGridView, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.RowIndex >= View.Count OrElse e.ColumnIndex < 0 OrElse Not Cols.Contains(g.Columns(e.ColumnIndex).DataPropertyName) Then Return
            Dim a As New DrawCellEventArgs(Me, New Row(Me, DataTable.Wrap(View(e.RowIndex).Row), e.RowIndex), Cols(g.Columns(e.ColumnIndex).DataPropertyName), ShownText(e))
            If Not DataTable.RaiseEvent_("DrawCell", a) Then Return
            e.Value = a.Text
            e.FormattingApplied = True
            If String.IsNullOrEmpty(a.Style) Then Return
            If Not DataTable.SysStyles(a.Style).BackColor.IsEmpty Then e.CellStyle.BackColor = DataTable.SysStyles(a.Style).BackColor
            If Not DataTable.SysStyles(a.Style).ForeColor.IsEmpty Then e.CellStyle.ForeColor = DataTable.SysStyles(a.Style).ForeColor
        End Sub

        ''' <summary>A cell's text as its column's format shows it.</summary>
        Private Shared Function ShownText(ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) As String
            If TypeOf e.Value Is IFormattable AndAlso Not String.IsNullOrEmpty(e.CellStyle.Format) Then Return CType(e.Value, IFormattable).ToString(e.CellStyle.Format, Nothing)
            Return Convert.ToString(e.Value)
        End Function

        ''' <summary>A key pressed while the current cell is edited: KeyDownEdit, whose handler may give the text
        ''' put in at the caret (SelectedText) or cancel the key.</summary>
        Public Function PressEditKey(ByVal key As System.Windows.Forms.Keys) As KeyEditEventArgs
            Dim a As New KeyEditEventArgs(Me, key, Current, Cols(ColSel))
            DataTable.RaiseEvent_("KeyDownEdit", a)
            Return a
        End Function

        Private Sub EditKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
            Dim a As KeyEditEventArgs = PressEditKey(e.KeyData)
            If a.SelectedText IsNot Nothing AndAlso TypeOf sender Is System.Windows.Forms.TextBoxBase Then CType(sender, System.Windows.Forms.TextBoxBase).SelectedText = a.SelectedText
            If a.Cancel Then e.SuppressKeyPress = True
        End Sub

        ''' <summary>A right click in the grid: the table becomes the current one and BeforeShowContextMenu may choose
        ''' the menu (the host's menu of a cell where it chooses none); the menu then shows (Popup). Nothing for no menu.</summary>
        Public Function ShowContextMenu() As RibbonMenu.RibbonItem
            CurrentTable = Me
            Dim a As New BeforeShowContextMenuEventArgs(Me) With {.ContextMenu = If(ContextMenus.Contains("Cell"), ContextMenus("Cell"), Nothing)}
            DataTable.RaiseEvent_("BeforeShowContextMenu", a)
            Dim menu As RibbonMenu.RibbonItem = TryCast(a.ContextMenu, RibbonMenu.RibbonItem)
            If menu IsNot Nothing Then menu.Raise("Popup")
            Return menu
        End Function

        ''' <summary>The grids show the columns in the table's order with the widths set, and hide those set hidden
        ''' and the host's own (_Identify …). The columns to show are shown first, for the current cell to stay in its row.
        ''' A grid whose columns are in another order is bound afresh: it makes them in the table's order.</summary>
        Friend Sub ShowCols()
            grids.RemoveAll(Function(g) g.IsDisposed)
            For Each g In grids.ToList()
                Dim shown = g.Columns.Cast(Of System.Windows.Forms.DataGridViewColumn)().Where(Function(gc) Cols.Contains(gc.DataPropertyName)).ToList()
                If Not rebinding AndAlso Not shown.Select(Function(gc) Cols.IndexOf(gc.DataPropertyName)).SequenceEqual(shown.Select(Function(gc) Cols.IndexOf(gc.DataPropertyName)).OrderBy(Function(i) i)) Then
                    rebinding = True
                    g.DataSource = Nothing
                    g.DataSource = View
                    rebinding = False
                    shown = g.Columns.Cast(Of System.Windows.Forms.DataGridViewColumn)().Where(Function(gc) Cols.Contains(gc.DataPropertyName)).ToList()
                End If
                For Each gc In shown.OrderBy(Function(x) If(Cols(x.DataPropertyName).Visible, 0, 1))
                    Dim c As Col = Cols(gc.DataPropertyName)
                    gc.Visible = c.Visible AndAlso Not c.Name.StartsWith("_")
                    gc.Width = c.Width
                    gc.HeaderText = c.Caption
                    gc.DefaultCellStyle.Format = c.DataCol.Format
                Next
                For Each gc In g.Columns.Cast(Of System.Windows.Forms.DataGridViewColumn)().Except(shown)
                    gc.Visible = False
                Next
            Next
        End Sub

        Public Sub StopRedraw()
        End Sub

        ''' <summary>Whether the grid redraws as it changes: held.</summary>
        Public Property Redraw As Boolean = True

        Public Sub ResumeRedraw()
        End Sub

        ''' <summary>Shows the listed columns ("A|80|B|60" …, or "A,B") in that order with those widths, hides the others.</summary>
        Public Sub SetColVisibleWidth(ByVal spec As String)
            Dim parts() As String = spec.Split(New Char() {"|"c, ","c})
            For Each c As Col In Cols
                c.Shown = False
            Next
            Dim i As Integer = 0
            Dim placed As Integer = 0
            While i < parts.Length
                Dim name As String = parts(i)
                If Cols.Contains(name) Then
                    Cols(name).Shown = True
                    DataTable.DataCols(name).Base.SetOrdinal(placed)
                    placed += 1
                    If i + 1 < parts.Length AndAlso IsNumeric(parts(i + 1)) Then
                        Cols(name).Width = CInt(parts(i + 1))
                        i += 1
                    End If
                End If
                i += 1
            End While
            ShowCols()
        End Sub

        ''' <summary>The position of a data row among the visible rows, -1 when it is not shown.</summary>
        Public Function FindRow(ByVal r As DataRow) As Integer
            For i As Integer = 0 To View.Count - 1
                If View(i).Row Is r.Base Then Return i
            Next
            Return -1
        End Function

        Public Function FindRow(ByVal filter As String) As Integer
            Dim found = DataTable.Base.Select(filter)
            If found.Length = 0 Then Return -1
            For i As Integer = 0 To View.Count - 1
                If View(i).Row Is found(0) Then Return i
            Next
            Return -1
        End Function
    End Class

    Partial Public Class Row
        Public ReadOnly Property Table As Table
        Public ReadOnly Property DataRow As DataRow
        Public ReadOnly Property Index As Integer
        Public Property Height As Integer
        Public Property PageBreak As Boolean
        Public Sub New(ByVal t As Table, ByVal r As DataRow, ByVal index As Integer)
            Table = t
            DataRow = r
            Me.Index = index
        End Sub
        Default Public Property Item(ByVal col As String) As Object
            Get
                Return DataRow(col)
            End Get
            Set(ByVal value As Object)
                DataRow(col) = value
            End Set
        End Property
        ''' <summary>The cell of the grid's column at an index (its columns in their order).</summary>
        Default Public Property Item(ByVal col As Integer) As Object
            Get
                Return DataRow(Table.Cols(col).Name)
            End Get
            Set(ByVal value As Object)
                DataRow(Table.Cols(col).Name) = value
            End Set
        End Property
        Public Property Checked As Boolean
            Get
                Return Table.CheckedRows.Contains(DataRow.Base)
            End Get
            Set(ByVal value As Boolean)
                If value Then Table.CheckedRows.Add(DataRow.Base) Else Table.CheckedRows.Remove(DataRow.Base)
            End Set
        End Property
        Public Property Locked As Boolean
            Get
                Return DataRow.Locked
            End Get
            Set(ByVal value As Boolean)
                DataRow.Locked = value
            End Set
        End Property
        Public Function IsNull(ByVal col As String) As Boolean
            Return DataRow.IsNull(col)
        End Function
        Public Function IsNull(ByVal col As Integer) As Boolean
            Return DataRow.IsNull(Table.Cols(col).Name)
        End Function
        Public Sub Delete()
            DataRow.Delete()
        End Sub
        Public Sub Save()
            DataRow.Save()
        End Sub
        ''' <summary>A new row of the table holding this row's values (the key left out).</summary>
        Public Function Clone() As Row
            Dim r As Row = Table.AddClone()
            For Each c As System.Data.DataColumn In DataRow.Base.Table.Columns
                If c.ColumnName <> "_Identify" AndAlso c.Expression = "" Then r.DataRow.Base(c) = DataRow.Base(c)
            Next
            Return r
        End Function
    End Class

    Public Class Col
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Name As String
        Public Property Visible As Boolean
            Get
                Return Shown
            End Get
            Set(ByVal v As Boolean)
                Shown = v
                Table.ShowCols()
            End Set
        End Property
        ''' <summary>Whether the column shows, set without showing it in the grids yet.</summary>
        Friend Shown As Boolean = True
        Public Property Width As Integer = 80
        Public Property ComboList As String
        Public Property AllowDirectType As Boolean = True
        Public Property AllowEdit As Boolean = True
        Public Property PrintWidth As Integer
        ''' <summary>Closes the cell's drop-down window: nothing is open here.</summary>
        Public Sub CloseWindow()
        End Sub
        ''' <summary>Moves the column to a position among the data table's columns.</summary>
        Public Sub Move(ByVal index As Integer)
            DataCol.Base.SetOrdinal(Math.Min(index, Table.DataTable.Base.Columns.Count - 1))
            Table.ShowCols()
        End Sub
        Public Sub New(ByVal t As Table, ByVal name As String)
            Table = t
            Me.Name = name
        End Sub
        Public ReadOnly Property DataCol As DataCol
            Get
                Return Table.DataTable.DataCols(Name)
            End Get
        End Property
        Public Property Caption As String
            Get
                Return DataCol.Caption
            End Get
            Set(ByVal value As String)
                DataCol.Caption = value
            End Set
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return Table.Cols.IndexOf(Name)
            End Get
        End Property
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return DataCol.IsNumeric
            End Get
        End Property
        Public ReadOnly Property IsDate As Boolean
            Get
                Return DataCol.IsDate
            End Get
        End Property
        Public ReadOnly Property IsString As Boolean
            Get
                Return DataCol.IsString
            End Get
        End Property
        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return DataCol.IsBoolean
            End Get
        End Property
    End Class

    ''' <summary>The grid's columns: the data table's columns, each with its grid settings.</summary>
    Public Class ColCollection
        Implements IEnumerable(Of Col)
        Private ReadOnly table As Table
        Private ReadOnly cache As New Dictionary(Of String, Col)(StringComparer.OrdinalIgnoreCase)
        Public Sub New(ByVal t As Table)
            table = t
        End Sub
        ''' <summary>The columns listed: the host's own (_Identify, _Locked …) are reached by name only.</summary>
        Private Function All() As List(Of Col)
            Return (From n In Names() Where Not n.StartsWith("_") Select Item(n)).ToList()
        End Function
        ''' <summary>The columns' names in the grid's order: the data table's order as SetColVisibleWidth and Move set it.</summary>
        Private Function Names() As List(Of String)
            Return (From c As System.Data.DataColumn In table.DataTable.Base.Columns Where table.DataTable.DataCols.Contains(c.ColumnName) Select c.ColumnName).ToList()
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As Col
            Get
                If Not cache.ContainsKey(name) Then
                    If Not table.DataTable.DataCols.Contains(name) Then Throw New ArgumentException("列 " & name & " 不存在于表 " & table.Name)
                    cache(name) = New Col(table, table.DataTable.DataCols(name).Name)
                End If
                Return cache(name)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As Col
            Get
                Return Item(Names()(index))
            End Get
        End Property
        Public Function Contains(ByVal name As String) As Boolean
            Return table.DataTable.DataCols.Contains(name)
        End Function
        ''' <summary>Removes the column from the grid and its data table.</summary>
        Public Sub Remove(ByVal name As String)
            cache.Remove(name)
            table.DataTable.DataCols.Remove(name)
        End Sub
        Public Function IndexOf(ByVal name As String) As Integer
            Return Names().FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return table.DataTable.DataCols.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
            Return All().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class TablesCollection
        Implements IEnumerable(Of Table)
        Public Function GetEnumerator() As IEnumerator(Of Table) Implements IEnumerable(Of Table).GetEnumerator
            Return DataTables.Select(Function(t) t.Table).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As Table
            Get
                Return DataTables(name).Table
            End Get
        End Property
        Public Function Contains(ByVal name As String) As Boolean
            Return DataTables.Contains(name)
        End Function
    End Class

End Namespace
