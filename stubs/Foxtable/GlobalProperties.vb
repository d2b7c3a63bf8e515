' Stand-in of the host: the global properties that the parts call (Tables, Vars, Forms …).
Imports System.IO
Imports System.Windows.Forms

Namespace Foxtable

    Public Module GlobalProperties

        Public Property ProjectPath As String = ""
        Public Property Vars As New VarsCollection
        Public Property FileSys As New FileSystem
        Public Property Forms As New FormsCollection
        Public Property Tables As New TablesCollection
        Public Property DataTables As New DataTablesCollection
        Public Property Functions As New FunctionsCollection
        Public Property Connections As New ConnectionsCollection
        Public Property RibbonTabs As New RibbonMenu.ItemCollection
        Public Property ContextMenus As New RibbonMenu.ItemCollection
        ''' <summary>The table shown in the main window; setting it makes it the current table too, and shows the
        ''' form kept in its window.</summary>
        Public Property MainTable As Table
            Get
                Return _mainTable
            End Get
            Set(ByVal value As Table)
                _mainTable = value
                CurrentTable = value
                If value IsNot Nothing AndAlso value.DataTable.Window <> "" Then Forms(value.DataTable.Window).Open()
                If Host.MainWindow IsNot Nothing Then Host.MainWindow.ShowTable(value)
            End Set
        End Property
        Private _mainTable As Table
        ''' <summary>The table that has the focus: the main table unless a form's grid has it.</summary>
        Public Property CurrentTable As Table

        ''' <summary>Starts a project afresh: its path ends with a separator, as the code appends to it.</summary>
        Friend Sub Reset(ByVal path As String)
            ProjectPath = path
            Vars = New VarsCollection
            Forms = New FormsCollection
            Tables = New TablesCollection
            DataTables = New DataTablesCollection
            Functions = New FunctionsCollection
            Connections = New ConnectionsCollection
            RibbonTabs = New RibbonMenu.ItemCollection
            ContextMenus = New RibbonMenu.ItemCollection
            _mainTable = Nothing
            CurrentTable = Nothing
        End Sub

        ''' <summary>Whether another program holds the file open (it cannot be opened for writing).</summary>
        Public Function FileIsOpened(ByVal file As String) As Boolean
            If Not System.IO.File.Exists(FileSystem.Map(file)) Then Return False
            Try
                Using fs As New FileStream(FileSystem.Map(file), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Return False
            Catch ex As IOException
                Return True
            End Try
        End Function

        ''' <summary>The tables of a data source: the sheets ("Sheet1$") of a workbook, the tables of a database.</summary>
        Public Function GetTableNamesFromConnection(ByVal name As String) As List(Of String)
            Dim c As Connection = Connections(name)
            If c.IsJet Then Return Workbook.ReadSheets(c.DataFile()).Select(Function(t) t.TableName).ToList()
            Return SqlLayer.Query(name, "select name from sqlite_master where type='table' order by name").Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CStr(r(0))).ToList()
        End Function

        ''' <summary>A project variable, as Vars.Var reads it.</summary>
        Public Property Var(ByVal name As String) As Object
            Get
                Return Vars.Var(name)
            End Get
            Set(ByVal value As Object)
                Vars.Var(name) = value
            End Set
        End Property

        ''' <summary>The host's user: the one the project logged in (Vars "User").</summary>
        Public ReadOnly Property User As New HostUser

        Public Function EncryptText(ByVal text As String, ByVal key1 As String, ByVal key2 As String) As String
            Return EncryptFunction.EncryptText(text, key1, key2)
        End Function

        Public Function DecryptText(ByVal text As String, ByVal key1 As String, ByVal key2 As String) As String
            Return EncryptFunction.DecryptText(text, key1, key2)
        End Function

        ''' <summary>An image from a file (a path relative to the project folder or absolute).</summary>
        Public Function GetImage(ByVal file As String) As System.Drawing.Image
            Dim f As String = FileSystem.Map(file)
            If Not Path.IsPathRooted(f) Then f = Path.Combine(FileSystem.Map(ProjectPath), f)
            If Not System.IO.File.Exists(f) Then Return Nothing
            Return System.Drawing.Image.FromFile(f)
        End Function

        ''' <summary>The host's input box: asks for a value of the variable's type; False on cancel or a value of another type.</summary>
        Public Function InputValue(ByRef value As Object, ByVal title As String, ByVal prompt As String) As Boolean
            Dim text As String = AskText(title, prompt, If(value Is Nothing, "", CStr(value)))
            If text Is Nothing Then Return False
            Try
                value = If(value Is Nothing, text, Convert.ChangeType(text, value.GetType()))
            Catch ex As FormatException
                Return False
            End Try
            Return True
        End Function

        Public Function InputValue(ByRef value As Integer, ByVal title As String, ByVal prompt As String) As Boolean
            Dim o As Object = value
            If Not InputValue(o, title, prompt) Then Return False
            value = CInt(o)
            Return True
        End Function

        ''' <summary>A plain dialog with a text box: what the user typed, Nothing on cancel.</summary>
        Public Function AskText(ByVal title As String, ByVal prompt As String, ByVal current As String) As String
            Using f As New Form(), l As New Label(), t As New TextBox(), ok As New Button(), cancel As New Button()
                f.Text = title
                f.Width = 480
                f.Height = 150
                l.Text = prompt
                l.SetBounds(10, 8, 440, 20)
                t.Name = "Value"
                t.Text = current
                t.SetBounds(10, 32, 440, 24)
                ok.Text = "确定"
                ok.DialogResult = DialogResult.OK
                ok.SetBounds(280, 70, 80, 26)
                cancel.Text = "取消"
                cancel.DialogResult = DialogResult.Cancel
                cancel.SetBounds(370, 70, 80, 26)
                f.Controls.AddRange(New Control() {l, t, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                f.StartPosition = FormStartPosition.CenterScreen
                If f.ShowDialog() <> DialogResult.OK Then Return Nothing
                Return t.Text.Trim()
            End Using
        End Function

        ''' <summary>The host shows no splash form here: nothing to close.</summary>
        Public Sub CloseSplashForm()
        End Sub

        ''' <summary>The host's connection dialog: what the user typed, "" on cancel.</summary>
        Public Function EditConnectionString(ByVal current As String) As String
            Return If(AskText("连接字符串", "数据源 (SQLite): Data Source=文件", current), "")
        End Function

    End Module

    ''' <summary>The project's variables: declared with Add, read and written by name.</summary>
    Public Class VarsCollection
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(ByVal name As String, ByVal type As Type)
            values(name) = If(type.IsValueType, Activator.CreateInstance(type), Nothing)
        End Sub

        Public Function Contains(ByVal name As String) As Boolean
            Return values.ContainsKey(name)
        End Function

        Default Public Property Item(ByVal name As String) As Object
            Get
                Return Var(name)
            End Get
            Set(ByVal value As Object)
                Var(name) = value
            End Set
        End Property

        ''' <summary>A variable's value: Nothing for one never set; setting one not declared declares it.</summary>
        Public Property Var(ByVal name As String) As Object
            Get
                Return If(values.ContainsKey(name), values(name), Nothing)
            End Get
            Set(ByVal value As Object)
                values(name) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return values.Count
            End Get
        End Property
    End Class

    ''' <summary>File helpers; Windows paths of the code are mapped to this system's separator.</summary>
    Public Class FileSystem
        Public Shared Function Map(ByVal p As String) As String
            If p Is Nothing Then Return p
            If Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\"c, "/"c)
            Return p
        End Function

        Public Function ReadAllText(ByVal file As String) As String
            Return System.IO.File.ReadAllText(Map(file))
        End Function

        Public Function ReadAllText(ByVal file As String, ByVal encoding As System.Text.Encoding) As String
            Return System.IO.File.ReadAllText(Map(file), encoding)
        End Function

        Public Sub WriteAllText(ByVal file As String, ByVal text As String)
            WriteAllText(file, text, False)
        End Sub

        Public Sub WriteAllText(ByVal file As String, ByVal text As String, ByVal append As Boolean)
            If append Then
                System.IO.File.AppendAllText(Map(file), text)
            Else
                System.IO.File.WriteAllText(Map(file), text)
            End If
        End Sub

        Public Sub WriteAllText(ByVal file As String, ByVal text As String, ByVal append As Boolean, ByVal encoding As System.Text.Encoding)
            If append Then
                System.IO.File.AppendAllText(Map(file), text, encoding)
            Else
                System.IO.File.WriteAllText(Map(file), text, encoding)
            End If
        End Sub

        ''' <summary>As on Windows, whatever the case of the name (MONO_IOMAP opens it so, File.Exists does not).</summary>
        Public Function FileExists(ByVal file As String) As Boolean
            Dim p As String = Map(file), dir As String = Path.GetDirectoryName(p)
            Return System.IO.File.Exists(p) OrElse (Directory.Exists(dir) AndAlso Directory.GetFiles(dir).Any(Function(f) String.Equals(f, p, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Sub DeleteFile(ByVal file As String, Optional ByVal ui As Microsoft.VisualBasic.FileIO.UIOption = 0, Optional ByVal recycle As Microsoft.VisualBasic.FileIO.RecycleOption = 0)
            System.IO.File.Delete(Map(file))
        End Sub

        Public Function DirectoryExists(ByVal dir As String) As Boolean
            Return Directory.Exists(Map(dir))
        End Function

        Public Sub CreateDirectory(ByVal dir As String)
            Directory.CreateDirectory(Map(dir))
        End Sub

        Public Sub CopyFile(ByVal source As String, ByVal target As String, Optional ByVal overwrite As Boolean = False)
            System.IO.File.Copy(Map(source), Map(target), overwrite)
        End Sub

        Public Function GetParentPath(ByVal p As String) As String
            Return Path.GetDirectoryName(Map(p).TrimEnd(Path.DirectorySeparatorChar))
        End Function
    End Class

    ''' <summary>The host's own reversible text cipher: a keyed stream over UTF-8, written as Base64.</summary>
    Public Class EncryptFunction
        Private Shared Function Stream(ByVal length As Integer, ByVal key1 As String, ByVal key2 As String) As Byte()
            Dim result(length - 1) As Byte
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Dim block As Integer = 0
                Dim pos As Integer = 0
                While pos < length
                    Dim h() As Byte = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key1 & ChrW(0) & key2 & ChrW(0) & block))
                    For Each b As Byte In h
                        If pos >= length Then Exit For
                        result(pos) = b
                        pos += 1
                    Next
                    block += 1
                End While
            End Using
            Return result
        End Function

        Public Shared Function EncryptText(ByVal text As String, ByVal key1 As String, ByVal key2 As String) As String
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
            Dim k() As Byte = Stream(data.Length, key1, key2)
            For i As Integer = 0 To data.Length - 1
                data(i) = data(i) Xor k(i)
            Next
            Return Convert.ToBase64String(data)
        End Function

        ''' <summary>The plain text, or "" where the text is no cipher of these keys' form.</summary>
        Public Shared Function DecryptText(ByVal text As String, ByVal key1 As String, ByVal key2 As String) As String
            Dim data() As Byte
            Try
                data = Convert.FromBase64String(If(text, "").Trim())
            Catch ex As FormatException
                Return ""
            End Try
            Dim k() As Byte = Stream(data.Length, key1, key2)
            For i As Integer = 0 To data.Length - 1
                data(i) = data(i) Xor k(i)
            Next
            Return System.Text.Encoding.UTF8.GetString(data)
        End Function
    End Class

    ''' <summary>The host's configuration items: values kept by name for the session.</summary>
    Public Class ProjectConfig
        Public Shared ReadOnly Items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Shared Sub ClearConfigItem()
            Items.Clear()
        End Sub
        Public Shared Function GetConfigValue(ByVal name As String, ByVal defaultValue As Object) As Object
            Return If(Items.ContainsKey(name), Items(name), defaultValue)
        End Function
        Public Shared Sub SaveConfigValue(ByVal name As String, ByVal value As Object)
            Items(name) = value
        End Sub
    End Class

    ''' <summary>The host's user: an ordinary user (Type 2) of the host; the name is the project's user.</summary>
    Public Class HostUser
        Public Property Type As Integer = 2
        Public ReadOnly Property Name As String
            Get
                Return If(Vars.Contains("User"), CStr(Vars("User") & ""), "")
            End Get
        End Property
    End Class

    Public Class BeforeOpenProjectEventArgs
        Inherits EventArgs
        Public Property File As String
        Public Property Cancel As Boolean
    End Class

    Public Class BeforeCloseProjectEventArgs
        Inherits EventArgs
        Public Property Cancel As Boolean
    End Class

    Public Class BeforeConnectOuterDataSourceEventArgs
        Inherits EventArgs
        Public Property Name As String
        Public Property ProjectPath As String
        Public Property ConnectionString As String = ""
    End Class

End Namespace
