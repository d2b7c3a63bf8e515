' Test helper: opens a fresh copy of a project folder (Project/ or Tools/) in a temp folder
' through the host stand-in, the way the start command does.
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestProject
    Public Shared ReadOnly Root As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))

    ''' <summary>The SQLite connection string the tests give in the connection dialog.</summary>
    Public Const ConnectionString As String = "Data Source=监测数据库.db"

    ''' <summary>A fresh copy of the folder; returns its path.</summary>
    Public Shared Function Copy(Optional ByVal name As String = "Project") As String
        ' Windows left by the test before are finalized now, while no test touches the display.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim target As String = Path.Combine(Path.GetTempPath(), "fx-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        For Each d In Directory.GetDirectories(Path.Combine(Root, name), "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(d.Replace(Path.Combine(Root, name), target))
        Next
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(Path.Combine(Root, name), "*", SearchOption.AllDirectories)
            File.Copy(f, f.Replace(Path.Combine(Root, name), target), True)
        Next
        Return target
    End Function

    ''' <summary>Runs a statement on the outer database, with its values as parameters @p0, @p1 ….</summary>
    Public Shared Sub Sql(ByVal statement As String, ByVal ParamArray values() As Object)
        SqlLayer.Execute("监测数据库", statement, values)
    End Sub

    ''' <summary>The first value a query on the outer database gives.</summary>
    Public Shared Function Scalar(ByVal query As String) As Object
        Return New SQLCommand With {.ConnectionName = "监测数据库", .CommandText = query}.ExecuteScalar()
    End Function

    ''' <summary>Opens a fresh copy, answering the connection check with Yes and the test database.</summary>
    Public Shared Function Open(Optional ByVal name As String = "Project") As String
        Dim folder As String = Copy(name)
        Dialogs.Reset("Yes", "=" & ConnectionString)
        Assert.True(Host.OpenProject(folder))
        Return folder
    End Function
End Class
