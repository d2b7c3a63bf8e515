' Stand-in of the host: what the entry forms use of it. A box bound to "table.column" (by its form
' definition or BindingField, Maintenance.vb) follows the table's current row: it shows the cell
' anew when the row changes or the cell is set; BindCol is the column bound.
' A clone of a row is added without BeforeAddDataRow. The user's own actions, as the tests drive
' them: a key pressed in a control, a grid cell double-clicked.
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
        ''' <summary>For a box bound by its form definition: the row whose cell it shows.</summary>
        Private shownRow As System.Data.DataRow
        Private followsRow As Boolean

        Friend Sub Bind(ByVal field As String)
            BindingField = field
        End Sub

        ''' <summary>Makes the box follow the current row of the table it is bound to.</summary>
        Private Sub Follow()
            followsRow = True
            shownRow = CurrentBase()
            RemoveHandler BoundTable.DataTable.Base.ColumnChanged, AddressOf CellChanged
            AddHandler BoundTable.DataTable.Base.ColumnChanged, AddressOf CellChanged
            RemoveHandler BoundTable.CurrentMoved, AddressOf RowMoved
            AddHandler BoundTable.CurrentMoved, AddressOf RowMoved
        End Sub

        Private Sub RowMoved()
            If BaseControl.IsDisposed Then
                RemoveHandler BoundTable.CurrentMoved, AddressOf RowMoved
            ElseIf CurrentBase() IsNot shownRow Then
                ShowCell()
            End If
        End Sub

        Private ReadOnly Property BoundTable As Foxtable.Table
            Get
                Return Tables(BindingField.Split("."c)(0))
            End Get
        End Property

        Private Function CurrentBase() As System.Data.DataRow
            Dim r As Row = BoundTable.Current
            Return If(r Is Nothing, Nothing, r.DataRow.Base)
        End Function

        ''' <summary>The column the box is bound to, Nothing when it is not bound.</summary>
        Public ReadOnly Property BindCol As Col
            Get
                If String.IsNullOrEmpty(BindingField) Then Return Nothing
                Return BoundTable.Cols(BindingField.Split("."c)(1))
            End Get
        End Property

        ''' <summary>The box's text; a box following its row shows the cell of the current row first.</summary>
        Public Overrides Property Text As String
            Get
                If followsRow AndAlso Not BaseControl.IsDisposed AndAlso CurrentBase() IsNot shownRow Then ShowCell()
                Return BaseControl.Text
            End Get
            Set(ByVal value As String)
                BaseControl.Text = value
            End Set
        End Property

        Private Sub ShowCell()
            shownRow = CurrentBase()
            showing = True
            BaseControl.Text = If(shownRow Is Nothing, "", Convert.ToString(BoundTable.Current(BindCol.Name)))
            showing = False
        End Sub

        Private Sub CellChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If BaseControl.IsDisposed Then
                RemoveHandler CType(sender, System.Data.DataTable).ColumnChanged, AddressOf CellChanged
            ElseIf e.Column.ColumnName = BindCol.Name AndAlso e.Row Is CurrentBase() Then
                ShowCell()
            End If
        End Sub
    End Class

End Namespace

Namespace Foxtable

    Partial Public Class Table
        ''' <summary>The new row of a clone: added as any row, but without BeforeAddDataRow, whose checks are
        ''' for the rows the user adds (广告拆分 clones a row that those checks refuse to leave).</summary>
        Friend Function AddClone() As Row
            Dim r As System.Data.DataRow = DataTable.Base.NewRow()
            DataTable.RaiseEvent_("DataRowAdding", New DataRowEventArgs(DataTable, New DataRow(DataTable, r)))
            DataTable.Base.Rows.Add(r)
            MakeCurrent(r)
            Return Current
        End Function

        ''' <summary>A cell double-clicked: DoubleClick.</summary>
        Public Sub DoubleClickCell(ByVal row As Integer, ByVal col As String)
            [Select](row, col)
            DataTable.RaiseEvent_("DoubleClick", New RowColEventArgs(Me, Rows(row), Cols(col)))
        End Sub
    End Class

End Namespace
