' Stand-in of the host: what the entry forms use of it. A text box (or a box derived from one) that its
' form definition binds to "table.column" shows that column of the table's current row and writes what
' is typed there back into it (WriteValue, or on leaving the box); BindCol is the column bound.
' A grid filled for editing with all the columns of one table of an outer data source saves its
' changes back to that table.
' The user's own actions, as the tests drive them: a key pressed in a control, a tree node clicked,
' a grid cell double-clicked.
Imports System.Text.RegularExpressions
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Partial Public Class Control
        ''' <summary>A key pressed in the control: KeyDown; False when a handler cancelled the key.</summary>
        Public Function PressKey(ByVal key As SWF.Keys) As Boolean
            Dim a As New ControlKeyEventArgs(Form, Me, key)
            Raise("KeyDown", a)
            Return Not a.Cancel
        End Function
    End Class

    Partial Public Class TextBox
        ''' <summary>The row and text last shown from the bound cell: a different text is what the user typed.</summary>
        Private shownRow As System.Data.DataRow
        Private shownText As String = ""

        Friend Sub Bind(ByVal field As String)
            BindingField = field
            AddHandler BoundTable.DataTable.Base.ColumnChanged, AddressOf CellChanged
            AddHandler BaseControl.Validated, Sub(s, e) WriteBound()
            Show(True)
        End Sub

        Private ReadOnly Property BoundTable As Foxtable.Table
            Get
                If String.IsNullOrEmpty(BindingField) Then Return Nothing
                Return Tables(BindingField.Substring(0, BindingField.LastIndexOf("."c)))
            End Get
        End Property

        ''' <summary>The column the box is bound to, Nothing when it is not bound.</summary>
        Public ReadOnly Property BindCol As Col
            Get
                If BoundTable Is Nothing Then Return Nothing
                Return BoundTable.Cols(BindingField.Substring(BindingField.LastIndexOf("."c) + 1))
            End Get
        End Property

        ''' <summary>A bound box's text: the current row's cell, unless the user has typed over it in that row.</summary>
        Public Overrides Property Text As String
            Get
                Show(False)
                Return BaseControl.Text
            End Get
            Set(ByVal value As String)
                BaseControl.Text = value
            End Set
        End Property

        ''' <summary>Shows the current row's cell; unless forced, what was typed in the same row stays.</summary>
        Private Sub Show(ByVal force As Boolean)
            If BoundTable Is Nothing OrElse BaseControl.IsDisposed Then Return
            Dim r As Row = BoundTable.Current
            Dim row As System.Data.DataRow = If(r Is Nothing, Nothing, r.DataRow.Base)
            Dim cell As String = If(r Is Nothing, "", Convert.ToString(r(BindCol.Name)))
            If Not force AndAlso row Is shownRow AndAlso (BaseControl.Text <> shownText OrElse cell = shownText) Then Return
            shownRow = row
            shownText = cell
            BaseControl.Text = cell
        End Sub

        Private Sub CellChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If BaseControl.IsDisposed Then
                RemoveHandler CType(sender, System.Data.DataTable).ColumnChanged, AddressOf CellChanged
            ElseIf e.Column.ColumnName = BindCol.Name AndAlso BoundTable.Current IsNot Nothing AndAlso BoundTable.Current.DataRow.Base Is e.Row Then
                Show(True)
            End If
        End Sub

        ''' <summary>Writes what the user typed over the current row's cell into it (a number only into a numeric column).</summary>
        Private Sub WriteBound()
            If BoundTable Is Nothing OrElse BoundTable.Current Is Nothing Then Return
            Dim r As Row = BoundTable.Current
            If r.DataRow.Base IsNot shownRow OrElse BaseControl.Text = shownText Then Return
            Dim t As String = BaseControl.Text
            If BindCol.IsNumeric AndAlso t <> "" AndAlso Not IsNumeric(t) Then Return
            r(BindCol.Name) = If(t = "", Nothing, CObj(t))
        End Sub
    End Class

    Partial Public Class TreeView
        ''' <summary>A node clicked with the mouse: NodeMouseClick.</summary>
        Public Sub ClickNode(ByVal node As TreeNode)
            Raise("NodeMouseClick", New TreeViewEventArgs(Form, Me, node))
        End Sub
    End Class

End Namespace

Namespace Foxtable

    Partial Public Class DataTable
        ''' <summary>Whether the table's outer source was taken from the query that last filled it.</summary>
        Private sourceFromFill As Boolean

        ''' <summary>After a fill: "select [top n] * from X" for editing makes X of that data source the table the
        ''' changes are saved to; any other fill drops a source that an earlier fill gave.</summary>
        Friend Sub TakeSource(ByVal sql As String, ByVal dataSource As String, ByVal [readOnly] As Boolean)
            Dim m As Match = Regex.Match(sql, "^\s*select\s+(top\s+\d+\s+)?\*\s+from\s+\[?([^\s\]\(]+)\]?", RegexOptions.IgnoreCase)
            If m.Success AndAlso Not [readOnly] AndAlso dataSource <> "" Then
                If SourceName = "" OrElse sourceFromFill Then
                    SourceName = dataSource
                    SourceTable = m.Groups(2).Value
                    sourceFromFill = True
                End If
            ElseIf sourceFromFill Then
                SourceName = ""
                SourceTable = ""
                sourceFromFill = False
            End If
        End Sub
    End Class

    Partial Public Class Table
        ''' <summary>The new row of a clone: added as any row, but without BeforeAddDataRow, whose checks are
        ''' for the rows the user adds (广告拆分 clones a row that those checks refuse to leave).</summary>
        Friend Function AddClone() As Row
            Dim r As System.Data.DataRow = DataTable.Base.NewRow()
            DataTable.RaiseEvent_("DataRowAdding", New DataRowEventArgs(DataTable, New DataRow(DataTable, r)))
            DataTable.Base.Rows.Add(r)
            Position = FindRow(DataTable.Wrap(r))
            Return Current
        End Function

        ''' <summary>A cell double-clicked: DoubleClick.</summary>
        Public Sub DoubleClickCell(ByVal row As Integer, ByVal col As String)
            [Select](row, col)
            DataTable.RaiseEvent_("DoubleClick", New RowColEventArgs(Me, Rows(row), Cols(col)))
        End Sub
    End Class

End Namespace
