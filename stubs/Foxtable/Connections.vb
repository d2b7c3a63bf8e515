' Stand-in of the host: outer data sources and the global functions' dispatch.
' An outer database is a SQLite file (Mono.Data.Sqlite); it is created from the project's
' <name>.sql schema the first time it is opened.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Foxtable

    Public Class Connection
        Public ReadOnly Property Name As String
        Public ReadOnly Property ConnectionString As String
        Private db As SqliteConnection

        Public Sub New(ByVal name As String, ByVal connectionString As String)
            Me.Name = name
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>A Jet connection string to an .xls workbook (one to an Access .mdb file is a SQLite file here).</summary>
        Public ReadOnly Property IsJet As Boolean
            Get
                Return (If(ConnectionString, "").IndexOf("Microsoft.Jet", StringComparison.OrdinalIgnoreCase) >= 0 OrElse If(ConnectionString, "").IndexOf("Microsoft.ACE", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso
                    If(ConnectionString, "").IndexOf(".mdb", StringComparison.OrdinalIgnoreCase) < 0
            End Get
        End Property

        ''' <summary>The file a "Data Source=…" string names, relative to the project folder.</summary>
        Public Function DataFile() As String
            For Each part As String In If(ConnectionString, "").Split(";"c)
                Dim kv() As String = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Replace(" ", "").ToLower() = "datasource" Then
                    Dim f As String = FileSystem.Map(kv(1).Trim())
                    Return If(Path.IsPathRooted(f), f, Path.Combine(FileSystem.Map(ProjectPath), f))
                End If
            Next
            Throw New ArgumentException("连接字符串无效: " & ConnectionString)
        End Function

        ''' <summary>The open SQLite connection; the schema is laid when the file is new.</summary>
        Public Function Open() As SqliteConnection
            If db IsNot Nothing Then Return db
            Dim file As String = DataFile()
            Dim isNew As Boolean = Not System.IO.File.Exists(file)
            SqlLayer.RegisterFunctions()
            db = New SqliteConnection("Data Source=" & file & ";Version=3")
            db.Open()
            Dim schemaName As String = Host.Settings?.Value("Schemas", Name)
            Dim schema As String = Path.Combine(FileSystem.Map(ProjectPath), If(String.IsNullOrEmpty(schemaName), Name & ".sql", schemaName))
            If isNew AndAlso System.IO.File.Exists(schema) Then
                Using cmd As New SqliteCommand(System.IO.File.ReadAllText(schema), db)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return db
        End Function

        Public Sub Close()
            If db IsNot Nothing Then db.Dispose()
            db = Nothing
        End Sub

        ''' <summary>The rows of a query, its text rewritten by the SQL layer (the OleDb stand-in hands on to it).</summary>
        Public Function Query(ByVal sql As String) As System.Data.DataTable
            Dim t As New System.Data.DataTable()
            Using cmd As New SqliteCommand(SqlLayer.Rewrite(sql), Open()), a As New SqliteDataAdapter(cmd)
                a.Fill(t)
            End Using
            Return t
        End Function
    End Class

    Public Class ConnectionsCollection
        Private ReadOnly items As New Dictionary(Of String, Connection)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(ByVal name As String, ByVal connectionString As String)
            If items.ContainsKey(name) Then items(name).Close()
            items(name) = New Connection(name, connectionString)
        End Sub

        Public Function Contains(ByVal name As String) As Boolean
            Return items.ContainsKey(name)
        End Function

        Public Sub Delete(ByVal name As String)
            If items.ContainsKey(name) Then items(name).Close()
            items.Remove(name)
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Connection
            Get
                If Not items.ContainsKey(name) Then Throw New ArgumentException("数据源 " & name & " 不存在")
                Return items(name)
            End Get
        End Property

        Friend Sub CloseAll()
            For Each c As Connection In items.Values
                c.Close()
            Next
        End Sub
    End Class

    ''' <summary>The global functions: Execute("Name", args…) calls UserCode.A&lt;NAME&gt; of the global-code parts,
    ''' or a function added at run time (Add, then Complie).</summary>
    Public Class FunctionsCollection
        Private ReadOnly added As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly compiled As New Dictionary(Of String, System.Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds a function from its code (the body of a function taking Args()).</summary>
        Public Sub Add(ByVal name As String, ByVal code As String)
            added(name) = code
        End Sub

        Public Sub Remove(ByVal name As String)
            added.Remove(name)
            compiled.Remove(name)
        End Sub

        ''' <summary>Compiles the functions added, together, with the Visual Basic compiler.</summary>
        Public Sub Complie()
            For Each kv In ScriptCompiler.Compile(added)
                compiled(kv.Key) = kv.Value
            Next
        End Sub

        Public Function Execute(ByVal name As String, ByVal ParamArray args() As Object) As Object
            Dim m As System.Reflection.MethodInfo = If(compiled.ContainsKey(name), compiled(name), Find(name))
            If m Is Nothing Then
                Console.Error.WriteLine("Functions.Execute: the function " & name & " is missing")
                Return Nothing
            End If
            Try
                Return m.Invoke(Nothing, New Object() {args})
            Catch ex As System.Reflection.TargetInvocationException
                Throw New HostEventException("Functions." & name, ex.InnerException)
            End Try
        End Function

        ''' <summary>The part that serves a name: the one [Functions] of Project.ini names, else the first of GlobalCode.</summary>
        Private Function Find(ByVal name As String) As System.Reflection.MethodInfo
            Dim method As String = "A" & name.ToUpperInvariant()
            Dim flags = System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.IgnoreCase
            Dim serving As String = Host.Settings?.Value("Functions", name)
            If Not String.IsNullOrEmpty(serving) AndAlso Host.Parts.ContainsKey(serving) Then
                Return Host.Parts(serving).GetMethod(method, flags)
            End If
            For Each t As Type In Host.PartsOf("GlobalCode")
                Dim m = t.GetMethod(method, flags)
                If m IsNot Nothing Then Return m
            Next
            Return Nothing
        End Function
    End Class

End Namespace
