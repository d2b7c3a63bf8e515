' Stand-in of the database host: its part of opening a project. It reads the project folder's
' Project.ini, loads the parts' assemblies from the folder of Foxtable.exe and raises their events.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Namespace Foxtable

    Public Class Host

        ''' <summary>The parts loaded, by folder name (001_part …): their module UserCode.</summary>
        Public Shared ReadOnly Parts As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Project.ini of the open project.</summary>
        Public Shared Settings As IniFile
        Public Shared IsOpen As Boolean
        Public Shared MainWindow As MainForm
        ''' <summary>The parts' events raised, in order (handler names).</summary>
        Public Shared ReadOnly Raised As New List(Of String)

        <STAThread>
        Public Shared Sub Main(ByVal args() As String)
            Application.EnableVisualStyles()
            Dim folder As String = If(args.Length > 0, args(0), "Project")
            If Not OpenProject(folder) Then Return
            MainWindow = New MainForm()
            Application.Run(MainWindow)
        End Sub

        ''' <summary>Opens a project folder in the host's order of events; False when the project cancelled it.</summary>
        Public Shared Function OpenProject(ByVal folder As String) As Boolean
            folder = Path.GetFullPath(folder)
            ' The windows of a project opened before are closed here, not left to the finalizer.
            GlobalProperties.Forms.CloseAll()
            ' The code was written for a Chinese system: dates and numbers format as there.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("zh-CN")
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Threading.Thread.CurrentThread.CurrentCulture
            GlobalProperties.Reset(folder & Path.DirectorySeparatorChar)
            Settings = New IniFile(Path.Combine(folder, "Project.ini"))
            LoadParts()
            Dim e As New BeforeOpenProjectEventArgs With {.File = GlobalProperties.ProjectPath & "Project.ini"}
            Raise("ProjectEvents", "BeforeOpenProject", e)
            If e.Cancel Then Return False
            DataModel.LoadProjectTables()
            RibbonMenu.RibbonLoader.Load(Path.Combine(folder, "Ribbon.txt"), GlobalProperties.RibbonTabs, GlobalProperties.ContextMenus)
            For Each name As String In Settings.List("Project", "OuterDataSources")
                Dim c As New BeforeConnectOuterDataSourceEventArgs With {.Name = name, .ProjectPath = GlobalProperties.ProjectPath, .ConnectionString = Settings.Value("Connections", name)}
                Raise("ProjectEvents", "BeforeConnectOuterDataSource", c)
                GlobalProperties.Connections.Add(name, c.ConnectionString)
            Next
            DataModel.LoadOuterTables()
            Raise("ProjectEvents", "Initialize")
            IsOpen = True
            ' The tables' windows are made with the project, each with the form kept in it; the first table is the main one.
            For Each t As DataTable In DataTables.Where(Function(x) x.Window <> "").ToList()
                GlobalProperties.Forms(t.Window).Open()
            Next
            If DataModel.TablesIni.Sections.Any() Then GlobalProperties.MainTable = GlobalProperties.Tables(DataModel.TablesIni.Sections.First())
            For Each name As String In Settings.List("Project", "AutoOpen")
                GlobalProperties.Forms(name).Open()
            Next
            Raise("ProjectEvents", "AfterOpenProject")
            Return True
        End Function

        ''' <summary>The host's idle tick: SystemIdle of the ribbon part.</summary>
        Public Shared Sub Idle()
            If IsOpen Then RibbonMenu.RibbonLoader.RaiseHost("SystemIdle")
        End Sub

        ''' <summary>Raises BeforeCloseProject; True when the project let itself be closed.</summary>
        Public Shared Function CloseProject() As Boolean
            If Not IsOpen Then Return True
            Dim e As New BeforeCloseProjectEventArgs()
            Raise("ProjectEvents", "BeforeCloseProject", e)
            If e.Cancel Then Return False
            IsOpen = False
            GlobalProperties.Forms.CloseAll()
            GlobalProperties.Connections.CloseAll()
            Return True
        End Function

        Private Shared Sub LoadParts()
            Parts.Clear()
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            For Each f As String In Directory.GetFiles(dir, "*.dll")
                Dim n As String = Path.GetFileNameWithoutExtension(f)
                If Not (n.EndsWith("_part") OrElse n.EndsWith("_My")) Then Continue For
                Dim t As Type = Assembly.LoadFrom(f).GetType("UserCode")
                If t IsNot Nothing Then Parts(n) = t
            Next
        End Sub

        ''' <summary>The parts that Project.ini names under a key of [Project] (ProjectEvents, GlobalCode …).</summary>
        Public Shared Function PartsOf(ByVal key As String) As List(Of Type)
            Dim l As New List(Of Type)
            If Settings Is Nothing Then Return l
            For Each n As String In Settings.List("Project", key)
                If Parts.ContainsKey(n) Then l.Add(Parts(n))
            Next
            Return l
        End Function

        ''' <summary>Calls the public sub of that name in the parts named under key, if a part holds it.</summary>
        Public Shared Function Raise(ByVal key As String, ByVal method As String, ByVal ParamArray args() As Object) As Boolean
            Dim done As Boolean = False
            For Each t As Type In PartsOf(key)
                done = Invoke(t, method, args) Or done
            Next
            Return done
        End Function

        ''' <summary>Calls a public shared method of a part's module; False when it has none of that name.</summary>
        Public Shared Function Invoke(ByVal t As Type, ByVal method As String, ByVal args() As Object) As Boolean
            If t Is Nothing Then Return False
            Dim m As MethodInfo = t.GetMethod(method, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
            If m Is Nothing Then Return False
            Raised.Add(method)
            Try
                m.Invoke(Nothing, If(m.GetParameters().Length = 0, Nothing, args))
            Catch ex As TargetInvocationException
                Throw New HostEventException(t.Assembly.GetName().Name & "." & method, ex.InnerException)
            End Try
            Return True
        End Function

    End Class

    ''' <summary>An error thrown inside a part's event, with the part and event named.</summary>
    Public Class HostEventException
        Inherits Exception
        Public Sub New(ByVal where As String, ByVal inner As Exception)
            MyBase.New(where & ": " & inner.Message, inner)
        End Sub
    End Class

    ''' <summary>A plain INI file: [section] and key=value lines; values listed with commas.</summary>
    Public Class IniFile
        Private ReadOnly data As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal file As String)
            Dim sec As Dictionary(Of String, String) = Nothing
            If Not System.IO.File.Exists(file) Then Return
            For Each raw As String In System.IO.File.ReadAllLines(file)
                Dim line As String = raw.Trim()
                If line = "" OrElse line.StartsWith("#") OrElse line.StartsWith(";") Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    sec = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    data(line.Substring(1, line.Length - 2)) = sec
                ElseIf sec IsNot Nothing AndAlso line.Contains("=") Then
                    Dim i As Integer = line.IndexOf("="c)
                    sec(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                End If
            Next
        End Sub

        Public ReadOnly Property Sections As IEnumerable(Of String)
            Get
                Return data.Keys
            End Get
        End Property

        Public Function Section(ByVal name As String) As Dictionary(Of String, String)
            Return If(data.ContainsKey(name), data(name), New Dictionary(Of String, String))
        End Function

        Public Function Value(ByVal sectionName As String, ByVal key As String) As String
            Dim s = Section(sectionName)
            Return If(s.ContainsKey(key), s(key), "")
        End Function

        Public Function List(ByVal sectionName As String, ByVal key As String) As String()
            Return Value(sectionName, key).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).ToArray()
        End Function
    End Class

End Namespace
