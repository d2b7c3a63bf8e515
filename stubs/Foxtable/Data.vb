' Stand-in of the host: its data tables (DataTable/DataRow/DataCol) and their grid views
' (Table/Row/Col), over System.Data. Changes raise the table's events into the part that
' Tables.ini binds to that table.
Imports System.IO

Namespace Foxtable

    Partial Public Class DataModel
        ''' <summary>Tables.ini of the open project.</summary>
        Friend Shared TablesIni As IniFile

        ''' <summary>Builds the host's own tables from Tables.ini: [name], Columns=A,B:Double,…, Rows=n, Data=file, Part=NNN_part,
        ''' Window=form; then the tables of the forms' grids (Forms/*.txt, kind Table), which exist from the open too.</summary>
        Friend Shared Sub LoadProjectTables()
            TablesIni = New IniFile(Path.Combine(FileSystem.Map(ProjectPath), "Tables.ini"))
            For Each name As String In TablesIni.Sections
                Dim dt As New DataTable(name, TablesIni.Value(name, "Part"))
                dt.Window = TablesIni.Value(name, "Window")
                Lay(dt)
                DataTables.Add(dt)
            Next
            Dim forms As String = Path.Combine(FileSystem.Map(ProjectPath), "Forms")
            If Not Directory.Exists(forms) Then Return
            For Each def As String In Directory.GetFiles(forms, "*.txt")
                For Each p() As String In File.ReadAllLines(def).Select(Function(l) l.Split(ControlChars.Tab))
                    Dim name As String = Path.GetFileNameWithoutExtension(def) & "_" & p(0).Trim()
                    If p.Length > 1 AndAlso p(1).Trim() = "Table" AndAlso Not p(0).StartsWith("#") AndAlso Not DataTables.Contains(name) Then DataTables.Add(New DataTable(name))
                Next
            Next
        End Sub

        ''' <summary>Lays a table as Tables.ini defines it (its columns, blank rows and kept rows, the outer table it is
        ''' kept in), replacing what it holds; a table kept in an outer table loads its rows once the sources are connected.</summary>
        Friend Shared Sub Lay(ByVal dt As DataTable)
            Dim name As String = dt.Name
            Dim laid As New DataTable(name)
            For Each c As String In TablesIni.List(name, "Columns")
                Dim p() As String = c.Split(":"c)
                laid.DataCols.Add(p(0), If(p.Length > 1, Type.GetType("System." & p(1)), GetType(String)))
            Next
            Dim n As Integer = Val(TablesIni.Value(name, "Rows"))
            For i As Integer = 1 To n
                laid.Base.Rows.Add(laid.Base.NewRow())
            Next
            LoadRows(laid, TablesIni.Value(name, "Data"))
            dt.Fill(laid.Base)
            Dim src() As String = TablesIni.Value(name, "Source").Split(":"c)
            dt.SourceName = If(src.Length = 2, src(0), "")
            dt.SourceTable = If(src.Length = 2, src(1), "")
            dt.LoadFilter = TablesIni.Value(name, "LoadFilter")
            If src.Length = 2 AndAlso Connections.Contains(src(0)) Then dt.Load()
        End Sub

        ''' <summary>Loads the tables kept in an outer data source, once the sources are connected.</summary>
        Friend Shared Sub LoadOuterTables()
            For Each dt As DataTable In DataTables
                If dt.SourceName <> "" Then dt.Load()
            Next
        End Sub
    End Class

    Partial Public Class DataTable
        Public ReadOnly Base As System.Data.DataTable
        Public ReadOnly Property Name As String
        ''' <summary>The part that serves this table's events ("" for none).</summary>
        Public Property Part As String
        Public ReadOnly Property DataCols As DataColCollection
        Private ReadOnly wrappers As New Dictionary(Of System.Data.DataRow, DataRow)
        Public Property Table As Table
        ''' <summary>For a table kept in an outer data source: the source, its table, and which rows are loaded.</summary>
        Public Property SourceName As String = ""
        Public Property SourceTable As String = ""
        Public Property LoadFilter As String = ""
        ''' <summary>The rows a page loads: a number, or "" (or 0) to load them all.</summary>
        Public Property LoadTop As Object = 0
        Public Property LoadOrder As String = ""
        ''' <summary>The form kept in the table's window: it shows when the table becomes the main table.</summary>
        Public Property Window As String = ""

        ''' <summary>The grid styles: only the colours the code sets are held.</summary>
        Public ReadOnly Property SysStyles As New StyleCollection
        Public Property LoadPage As Integer
        ''' <summary>For a table loaded a page at a time (LoadTop rows a page): the number of pages less one.</summary>
        Public ReadOnly Property TotalPages As Integer
            Get
                If SourceName = "" OrElse PageRows <= 0 Then Return 0
                Dim n As Integer = CInt(SqlLayer.Query(SourceName, "select count(*) from [" & SourceTable & "]" & If(LoadFilter <> "", " where " & LoadFilter, "")).Rows(0)(0))
                Return Math.Max(0, (n - 1) \ PageRows)
            End Get
        End Property

        Public ReadOnly Property HasChanges As Boolean
            Get
                Return Base.GetChanges() IsNot Nothing
            End Get
        End Property

        Public Sub BuildHeader()
        End Sub

        ''' <summary>The distinct values of a column among the rows a filter finds.</summary>
        Public Function GetUniqueValues(ByVal filter As String, ByVal col As String) As List(Of String)
            Return GetComboListString(col, filter).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Function

        ''' <summary>Loads the rows of the outer table that LoadFilter (and LoadTop, LoadPage) select.</summary>
        Public Sub Load(Optional ByVal async As Boolean = False)
            If SourceName = "" Then Return
            Dim sql As String = "select * from [" & SourceTable & "]" &
                If(LoadFilter <> "", " where " & LoadFilter, "") & If(LoadOrder <> "", " order by " & LoadOrder, "") &
                If(PageRows > 0, " limit " & PageRows & " offset " & (PageRows * LoadPage), "")
            Fill(SqlLayer.Query(SourceName, sql))
        End Sub

        Private ReadOnly Property PageRows As Integer
            Get
                Return CInt(Val(Convert.ToString(LoadTop)))
            End Get
        End Property

        Public Sub New(ByVal name As String, Optional ByVal part As String = "")
            Me.Name = name
            Me.Part = part
            Base = New System.Data.DataTable(name)
            DataCols = New DataColCollection(Me)
            AddHandler Base.ColumnChanging, AddressOf OnColumnChanging
            AddHandler Base.ColumnChanged, AddressOf OnColumnChanged
            AddHandler Base.RowChanged, AddressOf OnRowChanged
            AddHandler Base.RowDeleted, AddressOf OnRowDeleted
        End Sub

        ''' <summary>A data table holding the columns and rows of a query result.</summary>
        Public Shared Function FromBase(ByVal name As String, ByVal t As System.Data.DataTable) As DataTable
            Dim dt As New DataTable(name)
            dt.Fill(t)
            Return dt
        End Function

        ''' <summary>Replaces the columns and rows by those of a query result.</summary>
        Public Sub Fill(ByVal t As System.Data.DataTable)
            ' The view's sort and filter name the old columns: they go first.
            If Table IsNot Nothing Then Table.Reset()
            Base.Rows.Clear()
            Base.Columns.Clear()
            DataCols.Clear()
            wrappers.Clear()
            For Each c As System.Data.DataColumn In t.Columns
                ' A column of nulls only ("null as x") is an integer one, as in the database the SQL was written for.
                Dim nulls As Boolean = c.DataType Is GetType(Object) AndAlso t.Rows.Cast(Of System.Data.DataRow)().All(Function(r) r.IsNull(c))
                DataCols.Add(c.ColumnName, If(c.DataType Is GetType(Long) OrElse nulls, GetType(Integer), c.DataType))
            Next
            ' Loading rows raises no add events.
            RemoveHandler Base.RowChanged, AddressOf OnRowChanged
            For Each r As System.Data.DataRow In t.Rows
                Base.Rows.Add(r.ItemArray.Select(Function(v) If(TypeOf v Is Long, CObj(CInt(v)), v)).ToArray())
            Next
            AddHandler Base.RowChanged, AddressOf OnRowChanged
            Base.AcceptChanges()
            If Table IsNot Nothing Then Table.Rebind()
        End Sub

        ''' <summary>The distinct values of a column, "a|b|c", in order.</summary>
        Public Function GetComboListString(ByVal col As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "") As String
            Dim values As New List(Of String)
            For Each r In Base.Select(If(filter, ""), If(sort = "", col, sort))
                Dim v As String = If(r(col) Is DBNull.Value, "", CStr(r(col)))
                If v <> "" AndAlso Not values.Contains(v) Then values.Add(v)
            Next
            Return String.Join("|", values)
        End Function

        ''' <summary>Raises an event of this table in its part.</summary>
        Public Function RaiseEvent_(ByVal method As String, ByVal e As Object) As Boolean
            If String.IsNullOrEmpty(Part) OrElse Not Host.Parts.ContainsKey(Part) Then Return False
            Return Host.Invoke(Host.Parts(Part), method, New Object() {e})
        End Function

        Private Sub OnColumnChanging(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If e.Row.RowState = System.Data.DataRowState.Detached OrElse Not DataCols.Contains(e.Column.ColumnName) Then Return
            RaiseEvent_("DataColChanging", New DataColEventArgs(Me, Wrap(e.Row), DataCols(e.Column.ColumnName), e.ProposedValue))
        End Sub

        Private Sub OnColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If e.Row.RowState = System.Data.DataRowState.Detached OrElse Not DataCols.Contains(e.Column.ColumnName) Then Return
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

        Public ReadOnly Property DataRows As DataRowList
            Get
                Dim l As New DataRowList(Me)
                l.AddRange(From r As System.Data.DataRow In Base.Rows Where r.RowState <> System.Data.DataRowState.Deleted Select Wrap(r))
                Return l
            End Get
        End Property

        ''' <summary>A user style of the grid (name, colours): held.</summary>
        Public Sub AddUserStyle(ByVal name As String, ByVal backColor As System.Drawing.Color, Optional ByVal foreColor As System.Drawing.Color = Nothing)
            SysStyles(name).BackColor = backColor
            SysStyles(name).ForeColor = foreColor
        End Sub

        ''' <summary>Adds rows (the host's count argument; the last one added is returned).</summary>
        Public Function AddNew(ByVal count As Integer) As DataRow
            Dim r As DataRow = Nothing
            For i As Integer = 1 To count
                r = AddNew()
            Next
            Return r
        End Function

        Public Function AddNew() As DataRow
            Dim r As System.Data.DataRow = Base.NewRow()
            Dim e As New DataRowEventArgs(Me, New DataRow(Me, r))
            RaiseEvent_("BeforeAddDataRow", e)
            If e.Cancel Then Return Nothing
            RaiseEvent_("DataRowAdding", e)
            Base.Rows.Add(r)
            Return Wrap(r)
        End Function

        Public Function [Select](ByVal filter As String, Optional ByVal sort As String = "") As List(Of DataRow)
            Return (From r In Base.Select(If(filter, ""), If(sort, "")) Select Wrap(r)).ToList()
        End Function

        ''' <summary>The row at a position (0 the first) among those the filter finds.</summary>
        Public Function Find(ByVal filter As String, Optional ByVal sort As String = "", Optional ByVal index As Integer = 0) As DataRow
            Return [Select](filter, sort).Skip(index).FirstOrDefault()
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

        ''' <summary>Commits the changes; a table kept in an outer data source writes them there, by its key _Identify.</summary>
        Public Sub Save()
            If SourceName <> "" Then
                For Each r As System.Data.DataRow In Base.Rows.Cast(Of System.Data.DataRow)().ToList()
                    ' A value being set (Save called from its DataColChanged) is saved with the row.
                    If r.HasVersion(System.Data.DataRowVersion.Proposed) Then r.EndEdit()
                    SaveRow(r)
                Next
            End If
            Base.AcceptChanges()
        End Sub

        Friend Sub SaveRow(ByVal r As System.Data.DataRow)
            If SourceName = "" Then Return
            Dim cols = Base.Columns.Cast(Of System.Data.DataColumn)().Where(Function(c) c.ColumnName <> "_Identify" AndAlso c.Expression = "" AndAlso DataCols.Contains(c.ColumnName)).ToList()
            Select Case r.RowState
                Case System.Data.DataRowState.Added
                    SqlLayer.Execute(SourceName, "INSERT INTO [" & SourceTable & "] (" & String.Join(",", cols.Select(Function(c) "[" & c.ColumnName & "]")) & ") VALUES (" &
                        String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")", cols.Select(Function(c) r(c)).Select(Function(v) If(v Is DBNull.Value, Nothing, v)).ToArray())
                    If Base.Columns.Contains("_Identify") Then
                        ' The host stores the new key without raising the column's events.
                        RemoveHandler Base.ColumnChanged, AddressOf OnColumnChanged
                        r("_Identify") = CInt(SqlLayer.Query(SourceName, "select last_insert_rowid()").Rows(0)(0))
                        AddHandler Base.ColumnChanged, AddressOf OnColumnChanged
                    End If
                Case System.Data.DataRowState.Modified
                    Dim values = cols.Select(Function(c) If(r(c) Is DBNull.Value, Nothing, r(c))).ToList()
                    values.Add(r("_Identify"))
                    SqlLayer.Execute(SourceName, "UPDATE [" & SourceTable & "] SET " & String.Join(",", cols.Select(Function(c, i) "[" & c.ColumnName & "]=@p" & i)) &
                        " WHERE _Identify=@p" & cols.Count, values.ToArray())
                Case System.Data.DataRowState.Deleted
                    SqlLayer.Execute(SourceName, "DELETE FROM [" & SourceTable & "] WHERE _Identify=@p0", r("_Identify", System.Data.DataRowVersion.Original))
            End Select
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
                DataTable.Table?.ShowCols()
            End Set
        End Property
        Public ReadOnly Property DataType As Type
            Get
                Return Base.DataType
            End Get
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
        ''' <summary>How the host extends the column (cached values, pictures); held only.</summary>
        Public Property ExtendType As ExtendTypeEnum
        Public Property DateTimeFormat As DateTimeFormatEnum
        Public Sub SetDateTimeFormat(ByVal f As DateTimeFormatEnum, Optional ByVal custom As String = "")
            DateTimeFormat = f
        End Sub
        ''' <summary>For a picture column: whether its files are on an FTP site, the site, or the local folder.</summary>
        Public Property Remote As Boolean
        Public ReadOnly Property FTPClient As New FTPClient
        Public Property DefaultFolder As String
        ''' <summary>The display format of a numeric column ("0.00", "0.00%").</summary>
        Public Property Format As String
        Public Sub SetFormat(ByVal f As String)
            Format = f
            DataTable.Table?.ShowCols()
        End Sub
        Public Property Expression As String
            Get
                Return Base.Expression
            End Get
            Set(ByVal value As String)
                Base.Expression = value
            End Set
        End Property
        ''' <summary>The longest text the column takes (its MaxLength, or 255 where it sets none).</summary>
        Public ReadOnly Property MaxLength As Integer
            Get
                Return If(Base.MaxLength > 0, Base.MaxLength, 255)
            End Get
        End Property
        ''' <summary>Raises DataColChanged for a row as if its value had just been set.</summary>
        Public Sub RaiseDataColChanged(ByVal r As DataRow)
            DataTable.RaiseEvent_("DataColChanged", New DataColEventArgs(DataTable, r, Me, r(Name)))
        End Sub

        ''' <summary>Raises DataColChanged for every row.</summary>
        Public Sub RaiseDataColChanged()
            For Each r As DataRow In DataTable.DataRows
                RaiseDataColChanged(r)
            Next
        End Sub
    End Class

    Public Enum AggregateEnum
        Count
        Sum
        Average
        Max
        Min
        CumulativeSum
        Std
        StdPop
        Var
        VarPop
    End Enum

    Public Enum ExtendTypeEnum
        无
        数据缓存
        Img
        CheckedListBox
    End Enum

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
        ''' <summary>A column computed by an expression (the DataColumn expression syntax).</summary>
        Public Sub Add(ByVal name As String, ByVal type As Type, ByVal expression As String)
            table.Base.Columns.Add(name, type, expression)
            cols.Add(New DataCol(table, name))
        End Sub
        Public Sub Remove(ByVal name As String)
            cols.RemoveAll(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            table.Base.Columns.Remove(name)
        End Sub
        Friend Sub Clear()
            cols.Clear()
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

        ''' <summary>A value; a null reads as 0 in a numeric column, False in a logical one, "" in a text
        ''' one, Nothing in a date one (IsNull tells a null). Setting Nothing stores a null.</summary>
        Default Public Property Item(ByVal col As String) As Object
            Get
                Dim v As Object = Base(col)
                If v IsNot DBNull.Value Then Return v
                Dim t As Type = Base.Table.Columns(col).DataType
                If t Is GetType(String) Then Return ""
                Return If(t.IsValueType AndAlso t IsNot GetType(Date), Activator.CreateInstance(t), Nothing)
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

        Public ReadOnly Property RowState As DataRowState
            Get
                Return CType(Base.RowState, DataRowState)
            End Get
        End Property

        Public Sub RejectChanges()
            Base.RejectChanges()
        End Sub

        ''' <summary>A locked row refuses edits in the grid.</summary>
        Public Property Locked As Boolean

        Public Sub Delete()
            Base.Delete()
        End Sub

        Public Sub Save()
            If Base.RowState = System.Data.DataRowState.Detached Then Return
            DataTable.SaveRow(Base)
            Base.AcceptChanges()
        End Sub
    End Class

    ''' <summary>The rows of a data table; Clear(True) deletes them all from the table.</summary>
    Public Class DataRowList
        Inherits List(Of DataRow)
        Private ReadOnly table As DataTable
        Public Sub New(ByVal t As DataTable)
            table = t
        End Sub
        Public Overloads Sub Clear(ByVal deleteRows As Boolean)
            If deleteRows Then
                For Each r As DataRow In Me
                    r.Delete()
                Next
            End If
            MyBase.Clear()
        End Sub
    End Class

    Public Enum DataRowState
        Detached = 1
        Unchanged = 2
        Added = 4
        Deleted = 8
        Modified = 16
    End Enum

    Public Class GridStyle
        Public Property BackColor As System.Drawing.Color
        Public Property ForeColor As System.Drawing.Color
    End Class

    Public Class StyleCollection
        Private ReadOnly items As New Dictionary(Of String, GridStyle)
        Default Public ReadOnly Property Item(ByVal name As String) As GridStyle
            Get
                If Not items.ContainsKey(name) Then items(name) = New GridStyle
                Return items(name)
            End Get
        End Property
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
