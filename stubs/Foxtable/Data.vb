' Stand-in of the host: its data tables (DataTable/DataRow/DataCol) and their grid views
' (Table/Row/Col), over System.Data. Changes raise the table's events into the part that
' Tables.ini binds to that table.
Imports System.IO

Namespace Foxtable

    Public Class DataModel
        ''' <summary>Builds the host's own tables from Tables.ini: [name], Columns=A,B:Double,…, Rows=n, Part=NNN_part.</summary>
        Friend Shared Sub LoadProjectTables()
            Dim ini As New IniFile(Path.Combine(FileSystem.Map(ProjectPath), "Tables.ini"))
            For Each name As String In ini.Sections
                Dim dt As New DataTable(name, ini.Value(name, "Part"))
                For Each c As String In ini.List(name, "Columns")
                    Dim p() As String = c.Split(":"c)
                    dt.DataCols.Add(p(0), If(p.Length > 1, Type.GetType("System." & p(1)), GetType(String)))
                Next
                Dim n As Integer = Val(ini.Value(name, "Rows"))
                For i As Integer = 1 To n
                    dt.Base.Rows.Add(dt.Base.NewRow())
                Next
                dt.Base.AcceptChanges()
                DataTables.Add(dt)
            Next
        End Sub
    End Class

    Public Class DataTable
        Public ReadOnly Base As System.Data.DataTable
        Public ReadOnly Property Name As String
        ''' <summary>The part that serves this table's events ("" for none).</summary>
        Public Property Part As String
        Public ReadOnly Property DataCols As DataColCollection
        Private ReadOnly wrappers As New Dictionary(Of System.Data.DataRow, DataRow)
        Public Property Table As Table

        Public Sub New(ByVal name As String, Optional ByVal part As String = "")
            Me.Name = name
            Me.Part = part
            Base = New System.Data.DataTable(name)
            DataCols = New DataColCollection(Me)
            AddHandler Base.ColumnChanged, AddressOf OnColumnChanged
            AddHandler Base.RowChanged, AddressOf OnRowChanged
            AddHandler Base.RowDeleted, AddressOf OnRowDeleted
        End Sub

        ''' <summary>Raises an event of this table in its part.</summary>
        Public Function RaiseEvent_(ByVal method As String, ByVal e As Object) As Boolean
            If String.IsNullOrEmpty(Part) OrElse Not Host.Parts.ContainsKey(Part) Then Return False
            Return Host.Invoke(Host.Parts(Part), method, New Object() {e})
        End Function

        Private Sub OnColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If e.Row.RowState = System.Data.DataRowState.Detached Then Return
            RaiseEvent_("DataColChanged", New DataColEventArgs(Me, Wrap(e.Row), DataCols(e.Column.ColumnName), e.ProposedValue))
        End Sub

        Private Sub OnRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            If e.Action = System.Data.DataRowAction.Add Then RaiseEvent_("DataRowAdded", New DataRowEventArgs(Me, Wrap(e.Row)))
        End Sub

        Private Sub OnRowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            RaiseEvent_("DataRowDeleted", New DataRowEventArgs(Me, Wrap(e.Row)))
        End Sub

        Friend Function Wrap(ByVal r As System.Data.DataRow) As DataRow
            If r Is Nothing Then Return Nothing
            Dim w As DataRow = Nothing
            If Not wrappers.TryGetValue(r, w) Then
                w = New DataRow(Me, r)
                wrappers(r) = w
            End If
            Return w
        End Function

        Public ReadOnly Property DataRows As List(Of DataRow)
            Get
                Return (From r As System.Data.DataRow In Base.Rows Where r.RowState <> System.Data.DataRowState.Deleted Select Wrap(r)).ToList()
            End Get
        End Property

        Public Function AddNew() As DataRow
            Dim r As System.Data.DataRow = Base.NewRow()
            Dim e As New DataRowEventArgs(Me, New DataRow(Me, r))
            RaiseEvent_("BeforeAddDataRow", e)
            If e.Cancel Then Return Nothing
            Base.Rows.Add(r)
            Return Wrap(r)
        End Function

        Public Function [Select](ByVal filter As String, Optional ByVal sort As String = "") As List(Of DataRow)
            Return (From r In Base.Select(If(filter, ""), If(sort, "")) Select Wrap(r)).ToList()
        End Function

        Public Function Find(ByVal filter As String, Optional ByVal sort As String = "") As DataRow
            Return [Select](filter, sort).FirstOrDefault()
        End Function

        Public Function Compute(ByVal expression As String, Optional ByVal filter As String = "") As Object
            Return Base.Compute(expression, If(filter, ""))
        End Function

        Public Sub DeleteFor(ByVal filter As String)
            For Each r In Base.Select(filter)
                r.Delete()
            Next
        End Sub

        Public Sub ReplaceFor(ByVal col As String, ByVal value As Object, Optional ByVal filter As String = "")
            For Each r In Base.Select(If(filter, ""))
                r(col) = If(value, DBNull.Value)
            Next
        End Sub

        ''' <summary>Commits the changes (the host's own tables live in the project).</summary>
        Public Sub Save()
            Base.AcceptChanges()
        End Sub
    End Class

    Public Class DataCol
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property Name As String
        Public Sub New(ByVal table As DataTable, ByVal name As String)
            DataTable = table
            Me.Name = name
        End Sub
        Public ReadOnly Property Base As System.Data.DataColumn
            Get
                Return DataTable.Base.Columns(Name)
            End Get
        End Property
        Public Property Caption As String
            Get
                Return Base.Caption
            End Get
            Set(ByVal value As String)
                Base.Caption = value
            End Set
        End Property
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return Array.IndexOf(New Type() {GetType(Integer), GetType(Long), GetType(Double), GetType(Decimal), GetType(Single), GetType(Short)}, Base.DataType) >= 0
            End Get
        End Property
        Public ReadOnly Property IsDate As Boolean
            Get
                Return Base.DataType Is GetType(Date)
            End Get
        End Property
        Public ReadOnly Property IsString As Boolean
            Get
                Return Base.DataType Is GetType(String)
            End Get
        End Property
        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return Base.DataType Is GetType(Boolean)
            End Get
        End Property
    End Class

    Public Class DataColCollection
        Implements IEnumerable(Of DataCol)
        Private ReadOnly table As DataTable
        Private ReadOnly cols As New List(Of DataCol)
        Public Sub New(ByVal table As DataTable)
            Me.table = table
        End Sub
        Public Sub Add(ByVal name As String, ByVal type As Type)
            table.Base.Columns.Add(name, type)
            cols.Add(New DataCol(table, name))
        End Sub
        Default Public ReadOnly Property Item(ByVal name As String) As DataCol
            Get
                Dim c = cols.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("列 " & name & " 不存在于表 " & table.Name)
                Return c
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As DataCol
            Get
                Return cols(index)
            End Get
        End Property
        Public Function Contains(ByVal name As String) As Boolean
            Return cols.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return cols.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
            Return cols.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return cols.GetEnumerator()
        End Function
    End Class

    Public Class DataRow
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Base As System.Data.DataRow
        Public Sub New(ByVal table As DataTable, ByVal row As System.Data.DataRow)
            DataTable = table
            Base = row
        End Sub

        ''' <summary>A value; Nothing for a null. Setting Nothing stores a null.</summary>
        Default Public Property Item(ByVal col As String) As Object
            Get
                Dim v As Object = Base(col)
                Return If(v Is DBNull.Value, Nothing, v)
            End Get
            Set(ByVal value As Object)
                Base(col) = ToColumn(Base.Table.Columns(col), value)
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return Item(Base.Table.Columns(index).ColumnName)
            End Get
            Set(ByVal value As Object)
                Item(Base.Table.Columns(index).ColumnName) = value
            End Set
        End Property

        Friend Shared Function ToColumn(ByVal c As System.Data.DataColumn, ByVal value As Object) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
            If TypeOf value Is String AndAlso CStr(value) = "" AndAlso c.DataType IsNot GetType(String) Then Return DBNull.Value
            Return value
        End Function

        Public Function IsNull(ByVal col As String) As Boolean
            Return Base.IsNull(col)
        End Function

        Public Sub Delete()
            Base.Delete()
        End Sub

        Public Sub Save()
            If Base.RowState <> System.Data.DataRowState.Detached Then Base.AcceptChanges()
        End Sub
    End Class

    Public Class DataTablesCollection
        Implements IEnumerable(Of DataTable)
        Private ReadOnly items As New List(Of DataTable)

        Public Sub Add(ByVal t As DataTable)
            items.RemoveAll(Function(x) String.Equals(x.Name, t.Name, StringComparison.OrdinalIgnoreCase))
            items.Add(t)
            If t.Table Is Nothing Then t.Table = New Table(t)
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As DataTable
            Get
                Dim t = items.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then Throw New ArgumentException("表 " & name & " 不存在")
                Return t
            End Get
        End Property

        Public Function Contains(ByVal name As String) As Boolean
            Return items.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DataTable) Implements IEnumerable(Of DataTable).GetEnumerator
            Return items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>The grid view of a data table: its rows in the order and filter of a DataView.</summary>
    Public Class Table
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly View As System.Data.DataView
        Private _position As Integer

        Public Sub New(ByVal dt As DataTable)
            DataTable = dt
            View = New System.Data.DataView(dt.Base)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DataTable.Name
            End Get
        End Property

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

        Public Property Filter As String
            Get
                Return View.RowFilter
            End Get
            Set(ByVal value As String)
                View.RowFilter = value
            End Set
        End Property

        Public Property Sort As String
            Get
                Return View.Sort
            End Get
            Set(ByVal value As String)
                View.Sort = value
            End Set
        End Property

        Public Property Position As Integer
            Get
                Return If(_position < View.Count, _position, View.Count - 1)
            End Get
            Set(ByVal value As Integer)
                _position = value
            End Set
        End Property

        Public ReadOnly Property Current As Row
            Get
                Dim p As Integer = Position
                If p < 0 Then Return Nothing
                Return New Row(Me, DataTable.Wrap(View(p).Row), p)
            End Get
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

        Public Function AddNew() As Row
            Dim r As DataRow = DataTable.AddNew()
            If r Is Nothing Then Return Nothing
            For i As Integer = 0 To View.Count - 1
                If View(i).Row Is r.Base Then _position = i
            Next
            Return Current
        End Function
    End Class

    Public Class Row
        Public ReadOnly Property Table As Table
        Public ReadOnly Property DataRow As DataRow
        Public ReadOnly Property Index As Integer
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
        Public Function IsNull(ByVal col As String) As Boolean
            Return DataRow.IsNull(col)
        End Function
        Public Sub Delete()
            DataRow.Delete()
        End Sub
        Public Sub Save()
            DataRow.Save()
        End Sub
    End Class

    Public Class TablesCollection
        Default Public ReadOnly Property Item(ByVal name As String) As Table
            Get
                Return DataTables(name).Table
            End Get
        End Property
        Public Function Contains(ByVal name As String) As Boolean
            Return DataTables.Contains(name)
        End Function
    End Class

    Public Class DataColEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow
        Public ReadOnly Property DataCol As DataCol
        Public ReadOnly Property NewValue As Object
        Public Sub New(ByVal t As DataTable, ByVal r As DataRow, ByVal c As DataCol, ByVal v As Object)
            DataTable = t
            DataRow = r
            DataCol = c
            NewValue = If(v Is DBNull.Value, Nothing, v)
        End Sub
    End Class

    Public Class DataRowEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow
        Public Property Cancel As Boolean
        Public Sub New(ByVal t As DataTable, ByVal r As DataRow)
            DataTable = t
            DataRow = r
        End Sub
    End Class

End Namespace
