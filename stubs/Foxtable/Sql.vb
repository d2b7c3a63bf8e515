' Stand-in of the host: its SQL layer. An outer data source is a SQLite file; the T-SQL forms that
' the given SQL uses are rewritten for SQLite (TOP n, Convert, DatePart/DateName, GetDate, IsNull,
' UPDATE … FROM, #date#, date strings). A Jet connection to an .xls workbook reads its sheets as
' tables "Sheet$"; the data source "" queries the host's own tables, written {name}.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable

    Public Class SQLCommand
        Public Property ConnectionName As String = ""
        Public Property CommandText As String
        Public Property CommandTimeOut As Integer

        ''' <summary>The rows of a query as a new data table.</summary>
        Public Function ExecuteReader(Optional ByVal forEdit As Boolean = False) As DataTable
            Return DataTable.FromBase("查询表", SqlLayer.Query(ConnectionName, CommandText))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return SqlLayer.Execute(ConnectionName, CommandText)
        End Function

        ''' <summary>The first value of the first row, Nothing when there is none.</summary>
        Public Function ExecuteScalar() As Object
            Dim t As System.Data.DataTable = SqlLayer.Query(ConnectionName, CommandText)
            If t.Rows.Count = 0 OrElse t.Rows(0)(0) Is DBNull.Value Then Return Nothing
            Return t.Rows(0)(0)
        End Function
    End Class

    Partial Public Class SqlLayer

        ''' <summary>The T-SQL functions SQLite lacks, registered once before any connection opens.</summary>
        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(DatePartFunction))
            SqliteFunction.RegisterFunction(GetType(DateNameFunction))
            SqliteFunction.RegisterFunction(GetType(ConvertFunction))
            SqliteFunction.RegisterFunction(GetType(PlusFunction))
        End Sub

        ''' <summary>Makes sure the functions are registered (running the shared constructor).</summary>
        Friend Shared Sub RegisterFunctions()
        End Sub

        ''' <summary>Opens the SQLite connection behind a data source name.</summary>
        Public Shared Function Connect(ByVal name As String, ByVal sql As String) As SqliteConnection
            If String.IsNullOrEmpty(name) Then Return HostTables(sql)
            Dim c As Connection = Connections(name)
            If c.IsJet Then Return Workbook.ToSqlite(c.DataFile())
            Return c.Open()
        End Function

        Public Shared Function Query(ByVal name As String, ByVal sql As String) As System.Data.DataTable
            Dim db As SqliteConnection = Connect(name, sql)
            Try
                Dim t As New System.Data.DataTable()
                Using cmd As New SqliteCommand(Rewrite(sql), db), a As New SqliteDataAdapter(cmd)
                    a.Fill(t)
                End Using
                Return t
            Finally
                If String.IsNullOrEmpty(name) OrElse Connections(name).IsJet Then db.Dispose()
            End Try
        End Function

        Public Shared Function Execute(ByVal name As String, ByVal sql As String) As Integer
            If SelectIntoFromWorkbook(name, sql) Then Return 0
            Using cmd As New SqliteCommand(Rewrite(sql), Connect(name, sql))
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Runs a statement with its values as parameters (@p0, @p1 …).</summary>
        Public Shared Function Execute(ByVal name As String, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using cmd As New SqliteCommand(sql, Connect(name, sql))
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, ToDb(values(i)))
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>A value as the database keeps it: dates as ISO text.</summary>
        Public Shared Function ToDb(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
            Return v
        End Function

        ''' <summary>An in-memory database holding copies of the host's tables that the SQL names as {table}.</summary>
        Private Shared Function HostTables(ByVal sql As String) As SqliteConnection
            Dim db As New SqliteConnection("Data Source=:memory:")
            db.Open()
            For Each m As Match In Regex.Matches(sql, "\{([^}]+)\}")
                Copy(db, DataTables(m.Groups(1).Value).Base, m.Groups(1).Value)
            Next
            Return db
        End Function

        ''' <summary>Copies a table into a SQLite database, under a name.</summary>
        Friend Shared Sub Copy(ByVal db As SqliteConnection, ByVal t As System.Data.DataTable, ByVal name As String)
            Dim cols = t.Columns.Cast(Of System.Data.DataColumn)().ToList()
            Dim defs = cols.Select(Function(c) "[" & c.ColumnName & "] " & SqlType(c.DataType))
            Using cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS [" & name & "] (" & String.Join(",", defs) & ")", db)
                cmd.ExecuteNonQuery()
            End Using
            Dim insert As String = "INSERT INTO [" & name & "] VALUES (" & String.Join(",", cols.Select(Function(c, i) "@p" & i)) & ")"
            Using tr = db.BeginTransaction()
                For Each r As System.Data.DataRow In t.Rows
                    If r.RowState = System.Data.DataRowState.Deleted Then Continue For
                    Using cmd As New SqliteCommand(insert, db)
                        For i As Integer = 0 To cols.Count - 1
                            cmd.Parameters.AddWithValue("@p" & i, If(r(i) Is DBNull.Value, DBNull.Value, ToDb(r(i))))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tr.Commit()
            End Using
        End Sub

        Friend Shared Function SqlType(ByVal t As Type) As String
            If t Is GetType(Date) Then Return "DATETIME"
            If t Is GetType(Double) OrElse t Is GetType(Decimal) OrElse t Is GetType(Single) Then Return "DOUBLE"
            If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Boolean) Then Return "INTEGER"
            Return "TEXT"
        End Function

        ''' <summary>Rewrites the T-SQL forms of the given SQL for SQLite.</summary>
        Public Shared Function Rewrite(ByVal sql As String) As String
            Dim s As String = Rollup(sql)
            s = Regex.Replace(s, "\{([^}]+)\}", "[$1]")
            ' #2010-1-1# and date strings: ISO text, as the database keeps dates.
            s = Regex.Replace(s, "#(\d{4})[-/](\d{1,2})[-/](\d{1,2})#", Function(m) "'" & IsoDate(m.Value.Trim("#"c)) & "'")
            s = Regex.Replace(s, "'(\d{4}[-/]\d{1,2}[-/]\d{1,2}(?: \d{1,2}:\d{2}(?::\d{2})?)?)'", Function(m) "'" & IsoDate(m.Groups(1).Value) & "'")
            s = Regex.Replace(s, "\bGetDate\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            ' + beside a text literal joins text.
            s = Regex.Replace(s, "\+(?=\s*')|(?<=')\s*\+", "||")
            s = Regex.Replace(s, "(?<![\w.'])((?:\w+\.)?[^\W\d]\w*)\s*\+\s*((?:\w+\.)?[^\W\d]\w*)(?![\w.(])", "PLUS($1,$2)")
            s = Regex.Replace(s, "\b(Year|Month|Day)\(", Function(m) "DATEPART('" & m.Groups(1).Value.ToLower() & "',", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bStr\(", "CONVERT('varchar',", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bIsNull\(", "ifnull(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bLen\(", "length(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bDatePart\(\s*(\w+)\s*,", Function(m) "DATEPART('" & m.Groups(1).Value.ToLower() & "',", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bDateName\(\s*(\w+)\s*,", Function(m) "DATENAME('" & m.Groups(1).Value.ToLower() & "',", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bConvert\(\s*(\w+)(?:\(\d+(?:,\d+)?\))?\s*,", Function(m) "CONVERT('" & m.Groups(1).Value.ToLower() & "',", RegexOptions.IgnoreCase)
            ' SELECT TOP n … : … LIMIT n
            Dim top As Match = Regex.Match(s, "^\s*select\s+(distinct\s+)?top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then
                s = "SELECT " & top.Groups(1).Value & s.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
            End If
            ' UPDATE t SET … FROM t WHERE … : the target repeated in FROM is dropped.
            Dim upd As Match = Regex.Match(s, "^\s*update\s+(\[?[^\s\]]+\]?)\s+set\s+(.*?)\s+from\s+\1(\s+where\s+.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If upd.Success Then s = "UPDATE " & upd.Groups(1).Value & " SET " & upd.Groups(2).Value & upd.Groups(3).Value
            ' UPDATE t SET … FROM t A, u B WHERE … : the target takes the alias A, the other tables stay in FROM.
            upd = Regex.Match(s, "^\s*update\s+(\[?[^\s\]]+\]?)\s+set\s+(.*?)\s+from\s+\1\s+(\w+)\s*,\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If upd.Success Then s = "UPDATE " & upd.Groups(1).Value & " AS " & upd.Groups(3).Value & " SET " & upd.Groups(2).Value & " FROM " & upd.Groups(4).Value
            Return s
        End Function

        Private Shared Function IsoDate(ByVal text As String) As String
            Dim d As Date = Date.Parse(text.Replace("/", "-"), Globalization.CultureInfo.InvariantCulture)
            Return CStr(ToDb(d))
        End Function
    End Class

    ''' <summary>The T-SQL functions SQLite lacks, registered for every connection.</summary>
    <SqliteFunction(Name:="DATEPART", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class DatePartFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(1) Is Nothing OrElse args(1) Is DBNull.Value Then Return DBNull.Value
            Dim d As Date = CDate(args(1))
            Select Case CStr(args(0))
                Case "year", "yy", "yyyy" : Return d.Year
                Case "quarter", "qq", "q" : Return (d.Month - 1) \ 3 + 1
                Case "month", "mm", "m" : Return d.Month
                Case "day", "dd", "d" : Return d.Day
                Case "week", "wk", "ww" : Return DatePart(DateInterval.WeekOfYear, d)
                Case "weekday", "dw" : Return Weekday(d)
                Case "dayofyear", "dy" : Return d.DayOfYear
            End Select
            Return DBNull.Value
        End Function
    End Class

    ''' <summary>DateName: the weekday's name as a Chinese system gives it (星期一 … 星期日), else the part as text.</summary>
    <SqliteFunction(Name:="DATENAME", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class DateNameFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(1) Is Nothing OrElse args(1) Is DBNull.Value Then Return DBNull.Value
            If CStr(args(0)) = "weekday" OrElse CStr(args(0)) = "dw" Then
                Return New Globalization.CultureInfo("zh-CN").DateTimeFormat.GetDayName(CDate(args(1)).DayOfWeek)
            End If
            Return CStr(New DatePartFunction().Invoke(args))
        End Function
    End Class

    <SqliteFunction(Name:="CONVERT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class ConvertFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim v As Object = args(1)
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            Select Case CStr(args(0))
                Case "int", "bigint", "smallint" : Return CLng(Val(v))
                Case "float", "real", "decimal", "numeric", "money" : Return CDbl(Val(v))
                Case "datetime", "date", "smalldatetime" : Return SqlLayer.ToDb(CDate(v))
            End Select
            Return CStr(v)
        End Function
    End Class

End Namespace
