' Stand-in of System.Data.OleDb (Mono's is not implemented; the OLE DB providers are Windows DLLs):
' only the members that parts 001 and 005 call. It is compiled into those two parts, where a type
' declared in the compilation wins over System.Data's of the same name. It hands on to the host
' stand-in: the "Data Source=…" of the string names the file as the host's connections find it, and
' a command's text goes through the host's SQL layer.

Namespace System.Data.OleDb

    Friend Class OleDbConnection
        Friend ReadOnly Source As Foxtable.Connection

        Public Sub New(ByVal connectionString As String)
            Source = New Foxtable.Connection("", connectionString)
        End Sub

        ''' <summary>Fails, as a provider does, when the string names no file or the file is missing.</summary>
        Public Sub Open()
            Dim file As String = Source.DataFile()
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("数据库文件不存在: " & file, file)
        End Sub

        Public Sub Close()
            Source.Close()
        End Sub
    End Class

    Friend Class OleDbCommand
        Private ReadOnly text As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            text = commandText
            Me.connection = connection
        End Sub

        ''' <summary>Runs the query; a faulty one throws.</summary>
        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(connection.Source.Query(text))
        End Function
    End Class

    ''' <summary>The rows a command read (the parts call none of a reader's members).</summary>
    Friend Class OleDbDataReader
        Private ReadOnly rows As Global.System.Data.DataTable

        Friend Sub New(ByVal rows As Global.System.Data.DataTable)
            Me.rows = rows
        End Sub
    End Class

End Namespace
