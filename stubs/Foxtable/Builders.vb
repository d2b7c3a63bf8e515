' Stand-in of the host: its table builders and what they build. A grouped table (SQLGroupTableBuilder
' over a query of the outer database, GroupTableBuilder over a query or a data table), a cross table
' (SQlCrossTableBuilder), a table defined column by column (DataTableBuilder); BuildDataSource gives
' an fxDataSource, which a grid table takes as its DataSource (its columns and rows replace the
' table's). The grouping is done here over the rows: the SQL builders fetch the rows the filter
' selects (their SQL goes through SqlLayer), then group, total and compare them in memory.
' ChartBuilder draws a table's columns into an image.
Namespace Foxtable

    Public Enum DateGroupEnum
        None
        Year
        Quarter
        Month
        Week
        Day
    End Enum

    Public Enum JoinModeEnum
        Inner
    End Enum

    ''' <summary>A group of a builder: a field (optionally split by a date part) or an expression, and the column it gives.</summary>
    Public Class GroupDef
        Friend Field As String
        Friend Expression As String
        Friend DateGroup As DateGroupEnum
        Friend Name As String
        Friend Caption As String
    End Class

    Public Class GroupDefCollection
        Friend ReadOnly Items As New List(Of GroupDef)

        ''' <summary>Groups by a field ("{表}.字段" or "字段"); with a date part, by that part of the date.
        ''' The third argument names the group's column (by default the field's own name).</summary>
        Public Sub AddDef(ByVal field As String, Optional ByVal dateGroup As DateGroupEnum = DateGroupEnum.None, Optional ByVal name As String = "")
            Dim n As String = If(String.IsNullOrEmpty(name), PlainName(field), name)
            ' A name given twice (two parts of one date) takes the part's name: 日期, 日期月.
            If dateGroup <> DateGroupEnum.None AndAlso Items.Any(Function(g) String.Equals(g.Name, n, StringComparison.OrdinalIgnoreCase)) Then
                n &= Choose(dateGroup, "年", "季", "月", "周", "日").ToString()
            End If
            n = Unique(n, Items.Select(Function(g) g.Name))
            Items.Add(New GroupDef With {.Field = field, .DateGroup = dateGroup, .Name = n, .Caption = If(String.IsNullOrEmpty(name), n, name)})
        End Sub

        ''' <summary>Groups by the value of an expression, in a column of that name.</summary>
        Public Sub AddExp(ByVal name As String, ByVal expression As String)
            Items.Add(New GroupDef With {.Expression = expression, .Name = Unique(name, Items.Select(Function(g) g.Name)), .Caption = name})
        End Sub

        ''' <summary>A column name not yet taken: the name, else the name followed by 2, 3 …</summary>
        Friend Shared Function Unique(ByVal name As String, ByVal taken As IEnumerable(Of String)) As String
            Dim used As New HashSet(Of String)(taken, StringComparer.OrdinalIgnoreCase)
            Dim n As String = name
            Dim k As Integer = 2
            While used.Contains(n)
                n = name & k
                k += 1
            End While
            Return n
        End Function

        ''' <summary>"{YS_广告数据}.区域" gives 区域.</summary>
        Friend Shared Function PlainName(ByVal field As String) As String
            Dim s As String = If(field, "")
            Dim i As Integer = s.LastIndexOf("."c)
            If i >= 0 Then s = s.Substring(i + 1)
            Return s.Trim("["c, "]"c, "{"c, "}"c, " "c)
        End Function
    End Class

    ''' <summary>A total of a builder: the value (a field or an expression) aggregated over a group's rows.</summary>
    Public Class TotalDef
        Friend Expression As String
        Friend Name As String
        Friend Caption As String
        Friend Aggregate As AggregateEnum
    End Class

    Public Class TotalDefCollection
        Friend ReadOnly Items As New List(Of TotalDef)

        ''' <summary>The sum of a field, in a column of the name given (by default the field's).</summary>
        Public Sub AddDef(ByVal field As String, Optional ByVal name As String = "")
            Dim n As String = If(String.IsNullOrEmpty(name), GroupDefCollection.PlainName(field), name)
            Items.Add(New TotalDef With {.Expression = field, .Name = Unique(n), .Caption = n, .Aggregate = AggregateEnum.Sum})
        End Sub

        ''' <summary>A field aggregated, in a column of the field's name, with a caption.</summary>
        Public Sub AddDef(ByVal field As String, ByVal aggregate As AggregateEnum, Optional ByVal caption As String = "")
            Dim n As String = GroupDefCollection.PlainName(field)
            Items.Add(New TotalDef With {.Expression = field, .Name = Unique(n), .Caption = If(String.IsNullOrEmpty(caption), n, caption), .Aggregate = aggregate})
        End Sub

        ''' <summary>An expression of each row (e.g. "面积/整版面积"), aggregated, in a column of that name.</summary>
        Public Sub AddExp(ByVal name As String, ByVal expression As String, Optional ByVal caption As String = "", Optional ByVal aggregate As AggregateEnum = AggregateEnum.Sum)
            Items.Add(New TotalDef With {.Expression = expression, .Name = Unique(name), .Caption = If(String.IsNullOrEmpty(caption), name, caption), .Aggregate = aggregate})
        End Sub

        Private Function Unique(ByVal name As String) As String
            Return GroupDefCollection.Unique(name, Items.Select(Function(t) t.Name))
        End Function

        ''' <summary>As above; the third argument (False wherever the code passes it) changes nothing here: the expression is summed.</summary>
        Public Sub AddExp(ByVal name As String, ByVal expression As String, ByVal flag As Boolean)
            AddExp(name, expression)
        End Sub
    End Class

    ''' <summary>What a builder builds: a table of columns (with captions, "_" parting header levels) and rows.</summary>
    Public Class fxDataSource
        Friend ReadOnly Data As System.Data.DataTable
        ''' <summary>The computed columns (DataTableBuilder's expressions), set on the grid table's columns.</summary>
        Friend ReadOnly Expressions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal data As System.Data.DataTable)
            Me.Data = data
        End Sub

        ''' <summary>Adds the other source's columns (all but its key fields): each of its rows goes into the row
        ''' whose key fields hold the same values, or into a new row when there is none.</summary>
        Public Sub Combine(ByVal fields() As String, ByVal other As fxDataSource, ByVal otherFields() As String)
            Dim cols As New List(Of String)
            For Each c As System.Data.DataColumn In other.Data.Columns
                If otherFields.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase) Then Continue For
                If Not Data.Columns.Contains(c.ColumnName) Then Data.Columns.Add(c.ColumnName, c.DataType).Caption = c.Caption
                cols.Add(c.ColumnName)
            Next
            For Each kv In other.Expressions
                If Not Expressions.ContainsKey(kv.Key) Then Expressions(kv.Key) = kv.Value
            Next
            Dim index As New Dictionary(Of String, System.Data.DataRow)
            For Each r As System.Data.DataRow In Data.Rows
                Dim k As String = Grouping.KeyOf(fields.Select(Function(f) r(f)))
                If Not index.ContainsKey(k) Then index(k) = r
            Next
            For Each r As System.Data.DataRow In other.Data.Rows
                Dim k As String = Grouping.KeyOf(otherFields.Select(Function(f) r(f)))
                Dim target As System.Data.DataRow = Nothing
                If Not index.TryGetValue(k, target) Then
                    target = Data.NewRow()
                    For i As Integer = 0 To fields.Length - 1
                        target(fields(i)) = Grouping.ToType(r(otherFields(i)), Data.Columns(fields(i)).DataType)
                    Next
                    Data.Rows.Add(target)
                    index(k) = target
                End If
                For Each c As String In cols
                    target(c) = Grouping.ToType(r(c), Data.Columns(c).DataType)
                Next
            Next
        End Sub
    End Class

    Partial Public Class Table
        Private _dataSource As Object

        ''' <summary>Setting a data source (an fxDataSource, or a data table) replaces the table's columns and
        ''' rows by the source's, with the source's captions; the grid's column settings, filter and sort start afresh.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                Dim t As System.Data.DataTable
                Dim exprs As IDictionary(Of String, String) = New Dictionary(Of String, String)
                If TypeOf value Is fxDataSource Then
                    t = CType(value, fxDataSource).Data
                    exprs = CType(value, fxDataSource).Expressions
                ElseIf TypeOf value Is DataTable Then
                    t = CType(value, DataTable).Base
                ElseIf TypeOf value Is System.Data.DataTable Then
                    t = CType(value, System.Data.DataTable)
                Else
                    t = New System.Data.DataTable()
                End If
                _Cols = New ColCollection(Me)
                Reset()
                DataTable.Fill(t)
                For Each c As System.Data.DataColumn In t.Columns
                    Dim target As System.Data.DataColumn = DataTable.Base.Columns(c.ColumnName)
                    target.Caption = c.Caption
                    If c.DataType Is GetType(String) AndAlso c.MaxLength > 0 Then target.MaxLength = c.MaxLength
                Next
                For Each kv In exprs
                    DataTable.DataCols(kv.Key).Expression = kv.Value
                Next
            End Set
        End Property
    End Class

    ''' <summary>A grouped table over the rows of a table of the outer database (joined with others), filtered.</summary>
    Public Class SQLGroupTableBuilder
        Private ReadOnly tableName As String
        Private ReadOnly joins As New List(Of String)
        Public Property ConnectionName As String = ""
        Public Property Filter As String = ""
        Public ReadOnly Property Groups As New GroupDefCollection
        Public ReadOnly Property Totals As New TotalDefCollection
        ''' <summary>Adds a total row at the end, and a subtotal row after each group of the upper group levels.</summary>
        Public Property VerticalTotal As Boolean
        ''' <summary>Adds each total's share: of the whole ("名称gdr") with one group; of each upper group ("名称组gpr") with more.</summary>
        Public Property GroupProportion As Boolean
        ''' <summary>Adds each total's growth over the same period a year before ("名称stp"; needs a Year date group).</summary>
        Public Property SamePeriodGrowth As Boolean
        ''' <summary>Adds each total's growth over the period before ("名称cle"; needs a date group).</summary>
        Public Property CircleGrowth As Boolean

        Public Sub New(ByVal name As String, ByVal table As String)
            tableName = table
        End Sub

        ''' <summary>Joins a table: table1's fields1 equal table2's fields2.</summary>
        Public Sub AddTable(ByVal table1 As String, ByVal fields1() As String, ByVal table2 As String, ByVal fields2() As String, ByVal mode As JoinModeEnum)
            joins.Add(" INNER JOIN [" & table2 & "] ON " & String.Join(" AND ", fields1.Select(Function(f, i) "[" & table1 & "].[" & f & "]=[" & table2 & "].[" & fields2(i) & "]")))
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Dim raw As System.Data.DataTable = Grouping.Fetch(ConnectionName, "[" & tableName & "]" & String.Concat(joins), Filter, Groups.Items, Totals.Items)
            Return Grouping.GroupTable(raw, Groups.Items, Totals.Items, VerticalTotal, GroupProportion, SamePeriodGrowth, CircleGrowth)
        End Function
    End Class

    ''' <summary>A grouped table over the rows of a query (SQL and data source) or of a host data table.</summary>
    Public Class GroupTableBuilder
        Private ReadOnly source As System.Data.DataTable
        Public ReadOnly Property Groups As New GroupDefCollection
        Public ReadOnly Property Totals As New TotalDefCollection
        Public Property VerticalTotal As Boolean
        Public Property GroupProportion As Boolean
        Public Property SamePeriodGrowth As Boolean
        Public Property CircleGrowth As Boolean

        Public Sub New(ByVal name As String, ByVal sql As String, ByVal connectionName As String)
            source = SqlLayer.Query(connectionName, sql)
        End Sub

        Public Sub New(ByVal name As String, ByVal table As DataTable)
            source = table.Base
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Dim w As System.Data.DataTable = source.Copy()
            Dim raw As New System.Data.DataTable()
            Dim gs = Groups.Items, ts = Totals.Items
            For i As Integer = 0 To gs.Count - 1
                If gs(i).Expression IsNot Nothing Then
                    w.Columns.Add("__g" & i, GetType(String), gs(i).Expression)
                    raw.Columns.Add("__g" & i, GetType(String))
                Else
                    raw.Columns.Add("__g" & i, w.Columns(gs(i).Field).DataType)
                End If
            Next
            For j As Integer = 0 To ts.Count - 1
                If w.Columns.Contains(ts(j).Expression) Then
                    raw.Columns.Add("__t" & j, w.Columns(ts(j).Expression).DataType)
                Else
                    w.Columns.Add("__t" & j, GetType(Double), ts(j).Expression)
                    raw.Columns.Add("__t" & j, GetType(Double))
                End If
            Next
            For Each r As System.Data.DataRow In w.Rows
                If r.RowState = System.Data.DataRowState.Deleted Then Continue For
                raw.Rows.Add(gs.Select(Function(g, i) r(If(g.Expression IsNot Nothing, "__g" & i, g.Field))).Concat(
                             ts.Select(Function(t, j) r(If(w.Columns.Contains("__t" & j), "__t" & j, t.Expression)))).ToArray())
            Next
            Return Grouping.GroupTable(raw, gs, ts, VerticalTotal, GroupProportion, SamePeriodGrowth, CircleGrowth)
        End Function
    End Class

    ''' <summary>A cross table over the rows of a table of the outer database: a row for each value of the
    ''' horizontal groups, a column for each value of the vertical groups (and total).</summary>
    Public Class SQlCrossTableBuilder
        Private ReadOnly tableName As String
        Public Property ConnectionName As String = ""
        Public Property Filter As String = ""
        Public ReadOnly Property HGroups As New GroupDefCollection
        Public ReadOnly Property VGroups As New GroupDefCollection
        Public ReadOnly Property Totals As New TotalDefCollection
        ''' <summary>Adds a column "合计" holding each row's total.</summary>
        Public Property HorizontalTotal As Boolean
        ''' <summary>Adds a row "合计" holding each column's total.</summary>
        Public Property VerticalTotal As Boolean
        ''' <summary>Adds after each value its share of the row's total ("…hp").</summary>
        Public Property HorizontalProportion As Boolean
        Public Property HorizontalProportionCaption As String = "结构比"
        ''' <summary>Adds after each value its share of the column's total ("…vp").</summary>
        Public Property VerticalProportion As Boolean
        Public Property VerticalProportionCaption As String = "份额比"
        ''' <summary>Orders the rows by their total (of the first total), greatest first.</summary>
        Public Property OrderByTotal As Boolean

        Public Sub New(ByVal name As String, ByVal table As String)
            tableName = table
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Dim gs As New List(Of GroupDef)(HGroups.Items.Concat(VGroups.Items))
            Dim raw As System.Data.DataTable = Grouping.Fetch(ConnectionName, "[" & tableName & "]", Filter, gs, Totals.Items)
            Return Grouping.CrossTable(raw, HGroups.Items, VGroups.Items, Totals.Items, Me)
        End Function
    End Class

    ''' <summary>A table defined column by column, without rows.</summary>
    Public Class DataTableBuilder
        Private ReadOnly data As New System.Data.DataTable()
        Private ReadOnly expressions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal name As String)
            data.TableName = name
        End Sub

        ''' <summary>A column; the length is the longest text a String column takes.</summary>
        Public Sub AddDef(ByVal name As String, ByVal type As Type, Optional ByVal length As Integer = 0)
            Dim c As System.Data.DataColumn = data.Columns.Add(name, type)
            If type Is GetType(String) AndAlso length > 0 Then c.MaxLength = length
        End Sub

        ''' <summary>A column computed by an expression of the other columns.</summary>
        Public Sub AddDef(ByVal name As String, ByVal type As Type, ByVal expression As String)
            data.Columns.Add(name, type)
            expressions(name) = expression
        End Sub

        Public Function BuildDataSource() As fxDataSource
            Dim ds As New fxDataSource(data.Clone())
            For Each kv In expressions
                ds.Expressions(kv.Key) = kv.Value
            Next
            Return ds
        End Function
    End Class

    ''' <summary>The grouping itself: the rows fetched, grouped by their keys, totalled, compared.</summary>
    Friend NotInheritable Class Grouping

        ''' <summary>The rows the filter selects: for each group its field or expression (__g0 …),
        ''' for each total its field or expression (__t0 …).</summary>
        Friend Shared Function Fetch(ByVal connection As String, ByVal from As String, ByVal filter As String, ByVal gs As List(Of GroupDef), ByVal ts As List(Of TotalDef)) As System.Data.DataTable
            Dim cols As New List(Of String)
            For i As Integer = 0 To gs.Count - 1
                cols.Add(If(gs(i).Expression, gs(i).Field) & " AS [__g" & i & "]")
            Next
            For j As Integer = 0 To ts.Count - 1
                cols.Add(ts(j).Expression & " AS [__t" & j & "]")
            Next
            Dim sql As String = "SELECT " & String.Join(", ", cols) & " FROM " & from & If(String.IsNullOrWhiteSpace(filter), "", " WHERE " & filter)
            Return SqlLayer.Query(connection, sql)
        End Function

        ''' <summary>A group's value of a row: the value itself, or the date part the group takes.</summary>
        Friend Shared Function GroupValue(ByVal g As GroupDef, ByVal v As Object) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If g.DateGroup = DateGroupEnum.None Then Return If(TypeOf v Is Long, CObj(CInt(v)), v)
            Dim d As Date
            If TypeOf v Is Date Then
                d = CDate(v)
            ElseIf Not Date.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                Return DBNull.Value
            End If
            Select Case g.DateGroup
                Case DateGroupEnum.Year : Return d.Year
                Case DateGroupEnum.Quarter : Return (d.Month - 1) \ 3 + 1
                Case DateGroupEnum.Month : Return d.Month
                Case DateGroupEnum.Week : Return DatePart(DateInterval.WeekOfYear, d)
                Case Else : Return d.Day
            End Select
        End Function

        ''' <summary>The type of a group's column: Integer for a date part, else the field's type.</summary>
        Friend Shared Function GroupType(ByVal g As GroupDef, ByVal t As Type) As Type
            If g.DateGroup <> DateGroupEnum.None Then Return GetType(Integer)
            If t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Integer) Then Return GetType(Integer)
            If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) OrElse t Is GetType(Date) OrElse t Is GetType(Boolean) Then Return t
            Return GetType(String)
        End Function

        Friend Shared Function ToType(ByVal v As Object, ByVal t As Type) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If v.GetType() Is t Then Return v
            Try
                Return Convert.ChangeType(v, t, Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return DBNull.Value
            End Try
        End Function

        Friend Shared Function KeyOf(ByVal values As IEnumerable(Of Object)) As String
            Return String.Join(ChrW(1), values.Select(Function(v) If(v Is Nothing OrElse v Is DBNull.Value, ChrW(0).ToString(), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
        End Function

        Private Shared Function IsNull(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse v Is DBNull.Value
        End Function

        Private Shared Function Num(ByVal v As Object, ByRef d As Double) As Boolean
            If IsNull(v) Then Return False
            If TypeOf v Is String Then Return Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
            Try
                d = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Friend Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            If IsNull(a) OrElse IsNull(b) Then Return If(IsNull(a), 0, 1) - If(IsNull(b), 0, 1)
            Dim x, y As Double
            If Not TypeOf a Is String AndAlso Not TypeOf b Is String AndAlso Num(a, x) AndAlso Num(b, y) Then Return x.CompareTo(y)
            If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
            Return String.CompareOrdinal(Convert.ToString(a), Convert.ToString(b))
        End Function

        Private Shared Function CompareKeys(ByVal a() As Object, ByVal b() As Object) As Integer
            For i As Integer = 0 To a.Length - 1
                Dim c As Integer = CompareValues(a(i), b(i))
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        ''' <summary>A total's aggregate over values (nulls left out): Count counts them; the others need numbers.</summary>
        Friend Shared Function Aggregate(ByVal kind As AggregateEnum, ByVal values As IEnumerable(Of Object)) As Object
            Dim k As String = kind.ToString()
            If k = "Count" Then Return values.Count(Function(v) Not IsNull(v))
            Dim nums As New List(Of Double)
            For Each v In values
                Dim d As Double
                If Num(v, d) Then nums.Add(d)
            Next
            If nums.Count = 0 Then Return DBNull.Value
            Dim mean As Double = nums.Average()
            Dim sq As Double = nums.Sum(Function(x) (x - mean) ^ 2)
            Select Case k
                Case "Average" : Return mean
                Case "Max" : Return nums.Max()
                Case "Min" : Return nums.Min()
                Case "Var" : Return If(nums.Count > 1, sq / (nums.Count - 1), CObj(DBNull.Value))
                Case "VarPop" : Return sq / nums.Count
                Case "Std" : Return If(nums.Count > 1, Math.Sqrt(sq / (nums.Count - 1)), CObj(DBNull.Value))
                Case "StdPop" : Return Math.Sqrt(sq / nums.Count)
            End Select
            Return nums.Sum()
        End Function

        ''' <summary>The share of a value in another (Nothing when either is not a number or the whole is 0).</summary>
        Private Shared Function Ratio(ByVal part As Object, ByVal whole As Object) As Object
            Dim p, w As Double
            If Not Num(part, p) OrElse Not Num(whole, w) OrElse w = 0 Then Return DBNull.Value
            Return p / w
        End Function

        Private Shared Function Label(ByVal t As Type, ByVal text As String) As Object
            Return If(t Is GetType(String), CObj(text), DBNull.Value)
        End Function

        ''' <summary>A row of a grouped table: its key (group values, "小计"/"合计" on total rows), how many of
        ''' the groups it fixes (all for a data row), and the fetched rows it covers.</summary>
        Private Class OutRow
            Public Key() As Object
            Public Depth As Integer
            Public Rows As List(Of Integer)
            Public Values() As Object
        End Class

        Friend Shared Function GroupTable(ByVal raw As System.Data.DataTable, ByVal gs As List(Of GroupDef), ByVal ts As List(Of TotalDef),
                                          ByVal verticalTotal As Boolean, ByVal proportion As Boolean, ByVal samePeriod As Boolean, ByVal circle As Boolean) As fxDataSource
            Dim n As Integer = gs.Count
            Dim types As Type() = gs.Select(Function(g, i) GroupType(g, raw.Columns("__g" & i).DataType)).ToArray()
            Dim keys As New List(Of Object())
            Dim vals As New List(Of Object())
            For Each r As System.Data.DataRow In raw.Rows
                keys.Add(gs.Select(Function(g, i) ToType(GroupValue(g, r("__g" & i)), types(i))).ToArray())
                vals.Add(ts.Select(Function(t, j) r("__t" & j)).ToArray())
            Next
            ' The fetched rows of each group of each level: level k keys on the first k groups.
            Dim byPrefix(n) As Dictionary(Of String, List(Of Integer))
            For k As Integer = 0 To n
                byPrefix(k) = New Dictionary(Of String, List(Of Integer))
            Next
            For i As Integer = 0 To keys.Count - 1
                For k As Integer = 0 To n
                    Dim pk As String = KeyOf(keys(i).Take(k))
                    If Not byPrefix(k).ContainsKey(pk) Then byPrefix(k)(pk) = New List(Of Integer)
                    byPrefix(k)(pk).Add(i)
                Next
            Next
            Dim groupsOf = Function(k As Integer, key() As Object) As List(Of Integer)
                               Dim l As List(Of Integer) = Nothing
                               Return If(byPrefix(k).TryGetValue(KeyOf(key.Take(k)), l), l, New List(Of Integer))
                           End Function
            Dim distinct As List(Of Object()) = byPrefix(n).Where(Function(kv) kv.Value.Count > 0).Select(Function(kv) keys(kv.Value(0))).ToList()
            distinct.Sort(AddressOf CompareKeys)

            ' The rows: the groups in order, a subtotal after each upper group, the total at the end.
            Dim rows As New List(Of OutRow)
            For d As Integer = 0 To distinct.Count - 1
                Dim key() As Object = distinct(d)
                rows.Add(New OutRow With {.Key = key, .Depth = n, .Rows = groupsOf(n, key)})
                If Not verticalTotal Then Continue For
                For k As Integer = n - 1 To 1 Step -1
                    Dim nextKey() As Object = If(d + 1 < distinct.Count, distinct(d + 1), Nothing)
                    If nextKey IsNot Nothing AndAlso CompareKeys(key.Take(k).ToArray(), nextKey.Take(k).ToArray()) = 0 Then Continue For
                    Dim sub_() As Object = key.Select(Function(v, i) If(i < k, v, If(i = k, Label(types(i), "小计"), DBNull.Value))).ToArray()
                    rows.Add(New OutRow With {.Key = sub_, .Depth = k, .Rows = groupsOf(k, key)})
                Next
            Next
            If verticalTotal AndAlso n > 0 Then
                Dim all() As Object = Enumerable.Range(0, n).Select(Function(i) If(i = 0, Label(types(0), "合计"), DBNull.Value)).ToArray()
                rows.Add(New OutRow With {.Key = all, .Depth = 0, .Rows = Enumerable.Range(0, keys.Count).ToList()})
            End If

            ' The totals of each row; a cumulative sum runs down the group rows.
            Dim share = Function(t As TotalDef) If(t.Aggregate.ToString() = "CumulativeSum", AggregateEnum.Sum, t.Aggregate)
            For Each row In rows
                row.Values = ts.Select(Function(t, j) Aggregate(share(t), row.Rows.Select(Function(i) vals(i)(j)))).ToArray()
            Next
            For j As Integer = 0 To ts.Count - 1
                If ts(j).Aggregate.ToString() <> "CumulativeSum" Then Continue For
                Dim run As Double = 0
                For Each row In rows.Where(Function(r) r.Depth = n)
                    Dim v As Double
                    If Num(row.Values(j), v) Then run += v
                    row.Values(j) = run
                Next
            Next

            ' The date groups (of the first date field grouped by a date part), for the growths.
            Dim dateField As String = gs.Where(Function(g) g.DateGroup <> DateGroupEnum.None).Select(Function(g) g.Field).FirstOrDefault()
            Dim parts As New Dictionary(Of DateGroupEnum, Integer)
            For i As Integer = 0 To n - 1
                If gs(i).DateGroup <> DateGroupEnum.None AndAlso gs(i).Field = dateField AndAlso Not parts.ContainsKey(gs(i).DateGroup) Then parts(gs(i).DateGroup) = i
            Next
            Dim withStp As Boolean = samePeriod AndAlso parts.ContainsKey(DateGroupEnum.Year)
            Dim withCle As Boolean = circle AndAlso parts.Count > 0
            Dim rowOf As New Dictionary(Of String, OutRow)
            For Each row In rows
                Dim k As String = KeyOf(row.Key)
                If Not rowOf.ContainsKey(k) Then rowOf(k) = row
            Next
            Dim growth = Function(row As OutRow, j As Integer, prevKey() As Object) As Object
                             Dim prev As OutRow = Nothing
                             If prevKey Is Nothing OrElse Not rowOf.TryGetValue(KeyOf(prevKey), prev) Then Return DBNull.Value
                             Dim r As Object = Ratio(row.Values(j), prev.Values(j))
                             Return If(IsNull(r), r, CObj(CDbl(r) - 1))
                         End Function

            ' The table: the groups, then for each total its value, shares and growths.
            Dim data As New System.Data.DataTable()
            For i As Integer = 0 To n - 1
                data.Columns.Add(gs(i).Name, types(i)).Caption = gs(i).Caption
            Next
            Dim fills As New List(Of Func(Of OutRow, Object))
            For j0 As Integer = 0 To ts.Count - 1
                Dim j As Integer = j0
                Dim t As TotalDef = ts(j)
                data.Columns.Add(t.Name, If(t.Aggregate = AggregateEnum.Count, GetType(Integer), GetType(Double))).Caption = t.Caption
                fills.Add(Function(row) row.Values(j))
                If proportion AndAlso n <= 1 Then
                    data.Columns.Add(t.Name & "gdr", GetType(Double)).Caption = t.Caption & "_占比"
                    fills.Add(Function(row) Ratio(Aggregate(share(t), row.Rows.Select(Function(i) vals(i)(j))), Aggregate(share(t), vals.Select(Function(v) v(j)))))
                ElseIf proportion Then
                    For p0 As Integer = 0 To n - 2
                        Dim p As Integer = p0
                        data.Columns.Add(t.Name & gs(p).Name & "gpr", GetType(Double)).Caption = t.Caption & "_" & gs(p).Caption & "占比"
                        fills.Add(Function(row) If(row.Depth < p + 1, DBNull.Value,
                            Ratio(Aggregate(share(t), row.Rows.Select(Function(i) vals(i)(j))), Aggregate(share(t), groupsOf(p + 1, row.Key).Select(Function(i) vals(i)(j))))))
                    Next
                End If
                If withStp Then
                    data.Columns.Add(t.Name & "stp", GetType(Double)).Caption = t.Caption & "_同比增幅"
                    fills.Add(Function(row) growth(row, j, SamePeriodBefore(row.Key, parts)))
                End If
                If withCle Then
                    data.Columns.Add(t.Name & "cle", GetType(Double)).Caption = t.Caption & "_环比增幅"
                    fills.Add(Function(row) growth(row, j, PeriodBefore(row.Key, parts)))
                End If
            Next
            For Each row In rows
                data.Rows.Add(row.Key.Concat(fills.Select(Function(f) f(row))).ToArray())
            Next
            data.AcceptChanges()
            Return New fxDataSource(data)
        End Function

        ''' <summary>The key of the same period a year before: the year less one.</summary>
        Private Shared Function SamePeriodBefore(ByVal key() As Object, ByVal parts As Dictionary(Of DateGroupEnum, Integer)) As Object()
            Dim y As Integer = parts(DateGroupEnum.Year)
            If IsNull(key(y)) Then Return Nothing
            Dim k() As Object = CType(key.Clone(), Object())
            k(y) = CInt(key(y)) - 1
            Return k
        End Function

        ''' <summary>The key of the period before, by the finest date part: with a year, the period before
        ''' may lie in the year before (month 1 → month 12 of the year before); without, it is the part less one.</summary>
        Private Shared Function PeriodBefore(ByVal key() As Object, ByVal parts As Dictionary(Of DateGroupEnum, Integer)) As Object()
            If parts.Values.Any(Function(i) IsNull(key(i))) Then Return Nothing
            Dim k() As Object = CType(key.Clone(), Object())
            Dim part = Function(p As DateGroupEnum) CInt(key(parts(p)))
            Dim finest As DateGroupEnum = parts.Keys.Max()
            If Not parts.ContainsKey(DateGroupEnum.Year) Then
                If part(finest) <= 1 Then Return Nothing
                k(parts(finest)) = part(finest) - 1
                Return k
            End If
            Dim y As Integer = part(DateGroupEnum.Year)
            Dim d As Date
            Try
                Select Case finest
                    Case DateGroupEnum.Year
                        d = New Date(y - 1, 1, 1)
                    Case DateGroupEnum.Quarter
                        d = New Date(y, (part(finest) - 1) * 3 + 1, 1).AddMonths(-3)
                    Case DateGroupEnum.Month
                        d = New Date(y, part(finest), 1).AddMonths(-1)
                    Case DateGroupEnum.Week
                        Dim w As Integer = part(finest) - 1
                        If w < 1 Then
                            y -= 1
                            w = DatePart(DateInterval.WeekOfYear, New Date(y, 12, 31))
                        End If
                        k(parts(DateGroupEnum.Year)) = y
                        k(parts(finest)) = w
                        Return k
                    Case Else
                        If Not parts.ContainsKey(DateGroupEnum.Month) Then
                            If part(finest) <= 1 Then Return Nothing
                            k(parts(finest)) = part(finest) - 1
                            Return k
                        End If
                        d = New Date(y, part(DateGroupEnum.Month), part(finest)).AddDays(-1)
                End Select
            Catch ex As ArgumentOutOfRangeException
                Return Nothing
            End Try
            For Each p In parts
                Select Case p.Key
                    Case DateGroupEnum.Year : k(p.Value) = d.Year
                    Case DateGroupEnum.Quarter : k(p.Value) = (d.Month - 1) \ 3 + 1
                    Case DateGroupEnum.Month : k(p.Value) = d.Month
                    Case DateGroupEnum.Day : k(p.Value) = d.Day
                End Select
            Next
            Return k
        End Function

        Friend Shared Function CrossTable(ByVal raw As System.Data.DataTable, ByVal hs As List(Of GroupDef), ByVal vs As List(Of GroupDef), ByVal ts As List(Of TotalDef), ByVal b As SQlCrossTableBuilder) As fxDataSource
            Dim gs As New List(Of GroupDef)(hs.Concat(vs))
            Dim types As Type() = gs.Select(Function(g, i) GroupType(g, raw.Columns("__g" & i).DataType)).ToArray()
            Dim hRows As New Dictionary(Of String, List(Of Integer)), vRows As New Dictionary(Of String, List(Of Integer)), cells As New Dictionary(Of String, List(Of Integer))
            Dim hKeys As New List(Of Object()), vKeys As New List(Of Object())
            Dim vals As New List(Of Object())
            Dim add = Sub(d As Dictionary(Of String, List(Of Integer)), k As String, i As Integer)
                          If Not d.ContainsKey(k) Then d(k) = New List(Of Integer)
                          d(k).Add(i)
                      End Sub
            For Each r As System.Data.DataRow In raw.Rows
                Dim key() As Object = gs.Select(Function(g, i) ToType(GroupValue(g, r("__g" & i)), types(i))).ToArray()
                Dim hk() As Object = key.Take(hs.Count).ToArray(), vk() As Object = key.Skip(hs.Count).ToArray()
                If Not hRows.ContainsKey(KeyOf(hk)) Then hKeys.Add(hk)
                If Not vRows.ContainsKey(KeyOf(vk)) Then vKeys.Add(vk)
                add(hRows, KeyOf(hk), vals.Count)
                add(vRows, KeyOf(vk), vals.Count)
                add(cells, KeyOf(hk) & ChrW(2) & KeyOf(vk), vals.Count)
                vals.Add(ts.Select(Function(t, j) r("__t" & j)).ToArray())
            Next
            Dim agg = Function(l As List(Of Integer), j As Integer) If(l Is Nothing, CObj(DBNull.Value), Aggregate(ts(j).Aggregate, l.Select(Function(i) vals(i)(j))))
            Dim lookup = Function(d As Dictionary(Of String, List(Of Integer)), k As String) As List(Of Integer)
                             Dim l As List(Of Integer) = Nothing
                             Return If(d.TryGetValue(k, l), l, Nothing)
                         End Function
            vKeys.Sort(AddressOf CompareKeys)
            hKeys.Sort(AddressOf CompareKeys)
            If b.OrderByTotal AndAlso ts.Count > 0 Then
                hKeys = hKeys.OrderByDescending(Function(k) agg(hRows(KeyOf(k)), 0), Comparer(Of Object).Create(AddressOf CompareValues)).ToList()
            End If
            Dim all As List(Of Integer) = Enumerable.Range(0, vals.Count).ToList()

            ' The columns: the horizontal groups; for each vertical value and total its value and shares;
            ' then the row totals. Each fill gives a cell of a row (its fetched rows, Nothing on the total row).
            Dim data As New System.Data.DataTable()
            For i As Integer = 0 To hs.Count - 1
                data.Columns.Add(hs(i).Name, types(i)).Caption = hs(i).Caption
            Next
            Dim fills As New List(Of Func(Of String, Object))
            Dim single_ As Boolean = ts.Count = 1 AndAlso Not b.HorizontalProportion AndAlso Not b.VerticalProportion
            For c0 As Integer = 0 To vKeys.Count - 1
                Dim vk As String = KeyOf(vKeys(c0))
                Dim vCaption As String = String.Join("_", vKeys(c0).Select(Function(v) Convert.ToString(If(IsNull(v), "", v))))
                For j0 As Integer = 0 To ts.Count - 1
                    Dim j As Integer = j0
                    Dim name As String = "V" & (c0 + 1) & If(ts.Count > 1, "_" & ts(j).Name, "")
                    Dim caption As String = vCaption & If(ts.Count > 1, "_" & ts(j).Caption, "")
                    data.Columns.Add(name, If(ts(j).Aggregate = AggregateEnum.Count, GetType(Integer), GetType(Double))).Caption = If(single_ OrElse ts.Count > 1, caption, caption & "_" & ts(j).Caption)
                    fills.Add(Function(hk) If(hk Is Nothing, agg(vRows(vk), j), agg(lookup(cells, hk & ChrW(2) & vk), j)))
                    If b.HorizontalProportion Then
                        data.Columns.Add(name & "hp", GetType(Double)).Caption = caption & "_" & b.HorizontalProportionCaption
                        fills.Add(Function(hk) If(hk Is Nothing, Ratio(agg(vRows(vk), j), agg(all, j)), Ratio(agg(lookup(cells, hk & ChrW(2) & vk), j), agg(hRows(hk), j))))
                    End If
                    If b.VerticalProportion Then
                        data.Columns.Add(name & "vp", GetType(Double)).Caption = caption & "_" & b.VerticalProportionCaption
                        fills.Add(Function(hk) If(hk Is Nothing, Ratio(agg(vRows(vk), j), agg(vRows(vk), j)), Ratio(agg(lookup(cells, hk & ChrW(2) & vk), j), agg(vRows(vk), j))))
                    End If
                Next
            Next
            If b.HorizontalTotal Then
                For j0 As Integer = 0 To ts.Count - 1
                    Dim j As Integer = j0
                    Dim name As String = "合计" & If(ts.Count > 1, "_" & ts(j).Name, "")
                    data.Columns.Add(name, If(ts(j).Aggregate = AggregateEnum.Count, GetType(Integer), GetType(Double))).Caption = "合计" & If(ts.Count > 1, "_" & ts(j).Caption, "")
                    fills.Add(Function(hk) If(hk Is Nothing, agg(all, j), agg(hRows(hk), j)))
                    If b.VerticalProportion Then
                        data.Columns.Add(name & "vp", GetType(Double)).Caption = data.Columns(name).Caption & "_" & b.VerticalProportionCaption
                        fills.Add(Function(hk) Ratio(If(hk Is Nothing, agg(all, j), agg(hRows(hk), j)), agg(all, j)))
                    End If
                Next
            End If
            For Each hk() As Object In hKeys
                Dim k As String = KeyOf(hk)
                data.Rows.Add(hk.Concat(fills.Select(Function(f) f(k))).ToArray())
            Next
            If b.VerticalTotal AndAlso hs.Count > 0 Then
                Dim totalKey() As Object = Enumerable.Range(0, hs.Count).Select(Function(i) If(i = 0, Label(types(0), "合计"), DBNull.Value)).ToArray()
                data.Rows.Add(totalKey.Concat(fills.Select(Function(f) f(Nothing))).ToArray())
            End If
            data.AcceptChanges()
            Return New fxDataSource(data)
        End Function
    End Class

    ''' <summary>A chart drawn from a table's columns (or from series given point by point) into an image.</summary>
    Public Class ChartBuilder
        ''' <summary>The name of the table whose rows (those DataFilter finds, in the grid's order) the series take.</summary>
        Public Property DataSource As String
        Public Property DataFilter As String
        Public Property ChartType As ChartTypeEnum
        Public Property ChartType2 As ChartTypeEnum
        Public Property VisualEffect As Object
        Public Property Stacked As Boolean
        Public Property InVerted As Boolean
        Public Property LegendVisible As Boolean
        Public Property LegendCompass As CompassEnum
        ''' <summary>The printed size in millimetres; the image is drawn at 4 pixels a millimetre.</summary>
        Public Property PrintWidth As Integer
        Public Property PrintHeight As Integer
        Public ReadOnly Property SeriesList As New WinForm.SeriesCollection
        Public ReadOnly Property SeriesList2 As New WinForm.SeriesCollection
        Public ReadOnly Property AxisX As New WinForm.ChartAxis
        Public ReadOnly Property AxisY As New WinForm.ChartAxis
        Public ReadOnly Property AxisY2 As New WinForm.ChartAxis

        ''' <summary>Fills the series bound to fields (X.DataField, Y.DataField) from the source table's rows.
        ''' A filter on [_Locked] finds the rows locked in the grid.</summary>
        Private Sub FillSeries()
            If String.IsNullOrEmpty(DataSource) OrElse Not DataTables.Contains(DataSource) Then Return
            Dim dt As DataTable = DataTables(DataSource)
            Dim src As System.Data.DataTable = dt.Base
            Dim filter As String = If(DataFilter, "")
            If filter.IndexOf("_Locked", StringComparison.OrdinalIgnoreCase) >= 0 Then
                src = dt.Base.Copy()
                src.Columns.Add("_Locked", GetType(Boolean))
                For i As Integer = 0 To src.Rows.Count - 1
                    If src.Rows(i).RowState <> System.Data.DataRowState.Deleted Then src.Rows(i)("_Locked") = dt.Wrap(dt.Base.Rows(i)).Locked
                Next
            End If
            Dim rows() As System.Data.DataRow = src.Select(filter, If(dt.Table IsNot Nothing, dt.Table.Sort, ""))
            For Each s As WinForm.ChartSeries In SeriesList.Concat(SeriesList2)
                If String.IsNullOrEmpty(s.Y.DataField) Then Continue For
                s.Length = rows.Length
                For i As Integer = 0 To rows.Length - 1
                    s.X(i) = If(String.IsNullOrEmpty(s.X.DataField), CObj(i), If(rows(i)(s.X.DataField) Is DBNull.Value, Nothing, rows(i)(s.X.DataField)))
                    s.Y(i) = If(rows(i)(s.Y.DataField) Is DBNull.Value, Nothing, rows(i)(s.Y.DataField))
                Next
            Next
        End Sub

        Private Shared Function Value(ByVal v As Object) As Double
            Dim d As Double
            If v Is Nothing OrElse v Is DBNull.Value OrElse Not Double.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return 0
            Return d
        End Function

        ''' <summary>The chart: a pie of the points, or the first series list as bars (stacked when Stacked)
        ''' and the second as lines with points on their own scale, the X values written under the bars.</summary>
        Public Function GetImage() As System.Drawing.Image
            FillSeries()
            Dim w As Integer = If(PrintWidth > 0, PrintWidth * 4, 640)
            Dim h As Integer = If(PrintHeight > 0, PrintHeight * 4, 440)
            Dim bmp As New System.Drawing.Bitmap(w, h)
            Dim colors() As System.Drawing.Color = {System.Drawing.Color.SteelBlue, System.Drawing.Color.IndianRed, System.Drawing.Color.SeaGreen, System.Drawing.Color.Goldenrod, System.Drawing.Color.MediumPurple, System.Drawing.Color.Teal, System.Drawing.Color.Chocolate, System.Drawing.Color.SlateGray}
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                g.Clear(System.Drawing.Color.White)
                If ChartType = ChartTypeEnum.Pie Then
                    Dim parts As List(Of Double) = If(SeriesList.Count = 1, SeriesList(0).Y.Values.Select(Function(v) Value(v)).ToList(), SeriesList.Select(Function(s) If(s.Length > 0, Value(s.Y(0)), 0)).ToList())
                    Dim sum As Double = parts.Where(Function(v) v > 0).Sum()
                    Dim angle As Single = -90
                    Dim size As Integer = Math.Min(w, h) - 40
                    For i As Integer = 0 To parts.Count - 1
                        If parts(i) <= 0 OrElse sum = 0 Then Continue For
                        Dim sweep As Single = CSng(360 * parts(i) / sum)
                        Using b As New System.Drawing.SolidBrush(colors(i Mod colors.Length))
                            g.FillPie(b, (w - size) \ 2, (h - size) \ 2, size, size, angle, sweep)
                        End Using
                        angle += sweep
                    Next
                    Return bmp
                End If
                Dim left As Integer = 30, bottom As Integer = 40, top As Integer = 15
                Dim plotW As Integer = w - 2 * left, plotH As Integer = h - top - bottom
                Dim n As Integer = Math.Max(1, SeriesList.Concat(SeriesList2).Select(Function(s) s.Length).DefaultIfEmpty(0).Max())
                Dim cw As Single = CSng(plotW / n)
                Dim tops As New List(Of Double)
                For i As Integer = 0 To n - 1
                    Dim k As Integer = i
                    Dim ys = SeriesList.Where(Function(s) k < s.Length).Select(Function(s) Value(s.Y(k)))
                    tops.Add(If(Stacked, ys.Where(Function(v) v > 0).Sum(), ys.DefaultIfEmpty(0).Max()))
                Next
                Dim max1 As Double = tops.DefaultIfEmpty(0).Max()
                Dim max2 As Double = SeriesList2.SelectMany(Function(s) s.Y.Values.Select(Function(v) Value(v))).DefaultIfEmpty(0).Max()
                If max1 <= 0 Then max1 = 1
                If max2 <= 0 Then max2 = 1
                g.DrawLine(System.Drawing.Pens.Gray, left, top + plotH, left + plotW, top + plotH)
                For i As Integer = 0 To n - 1
                    Dim x0 As Single = left + i * cw
                    Dim base As Single = top + plotH
                    For si As Integer = 0 To SeriesList.Count - 1
                        If i >= SeriesList(si).Length Then Continue For
                        Dim v As Double = Math.Max(Value(SeriesList(si).Y(i)), 0)
                        Dim bh As Single = CSng(plotH * v / max1)
                        Using b As New System.Drawing.SolidBrush(colors(si Mod colors.Length))
                            If Stacked Then
                                g.FillRectangle(b, x0 + cw * 0.15F, base - bh, cw * 0.7F, bh)
                                base -= bh
                            Else
                                Dim bw As Single = cw * 0.8F / Math.Max(SeriesList.Count, 1)
                                g.FillRectangle(b, x0 + cw * 0.1F + si * bw, top + plotH - bh, Math.Max(bw - 1, 1), bh)
                            End If
                        End Using
                    Next
                    Dim label As Object = SeriesList.Concat(SeriesList2).Where(Function(s) i < s.Length AndAlso s.X(i) IsNot Nothing).Select(Function(s) s.X(i)).FirstOrDefault()
                    If label IsNot Nothing Then
                        Try
                            g.DrawString(Convert.ToString(label), System.Drawing.SystemFonts.DefaultFont, System.Drawing.Brushes.Black, New System.Drawing.RectangleF(x0, top + plotH + 2, cw, bottom - 2))
                        Catch ex As Exception
                        End Try
                    End If
                Next
                For si As Integer = 0 To SeriesList2.Count - 1
                    Dim s As WinForm.ChartSeries = SeriesList2(si)
                    Dim pts = Enumerable.Range(0, s.Length).Select(Function(i) New System.Drawing.PointF(left + (i + 0.5F) * cw, CSng(top + plotH - plotH * Math.Max(Value(s.Y(i)), 0) / max2))).ToArray()
                    Using p As New System.Drawing.Pen(colors((SeriesList.Count + si) Mod colors.Length), 2)
                        If pts.Length > 1 Then g.DrawLines(p, pts)
                        For Each pt In pts
                            g.DrawEllipse(p, pt.X - 3, pt.Y - 3, 6, 6)
                        Next
                    End Using
                Next
            End Using
            Return bmp
        End Function
    End Class

End Namespace
