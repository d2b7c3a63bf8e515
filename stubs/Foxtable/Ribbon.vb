' Stand-in of the host: the ribbon (menu bar), the table context menus and the status bar, plain
' objects that hold what the code sets. They are read from Ribbon.txt in the project folder: one
' line an object, "path <TAB> kind <TAB> caption <TAB> handlers", the path Tab/Group/Item[/Sub]
' or @Menu/Command. Using an item raises its handlers in the part Project.ini names as RibbonEvents.
Imports System.IO

Namespace Foxtable.RibbonMenu

    Public Class RibbonItem
        Public Property Name As String
        Public Property Text As String
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Parent As RibbonItem
        Public ReadOnly Property Items As New ItemCollection
        Public ReadOnly Handlers As New List(Of String)

        ''' <summary>Raises the item's handler for an event, with the event args of its kind.</summary>
        Public Function Raise(ByVal eventName As String) As Boolean
            Dim done As Boolean = False
            For Each h As String In Handlers
                If h.StartsWith(eventName & "_", StringComparison.OrdinalIgnoreCase) Then done = Host.Raise("RibbonEvents", h, MakeArgs()) Or done
            Next
            Return done
        End Function

        Protected Overridable Function MakeArgs() As Object
            Return New RibbonButtonEventArgs(Me)
        End Function

        ''' <summary>Whether a click reaches the item: it and the group and tab it stands in are enabled.</summary>
        Friend ReadOnly Property Usable As Boolean
            Get
                Return Enabled AndAlso (Parent Is Nothing OrElse Parent.Usable)
            End Get
        End Property

        ''' <summary>Uses the item as a click would: its own Click, then the host's Click of any ribbon item.</summary>
        Public Overridable Sub PerformClick()
            If Not Usable Then Return
            Raise("Click")
            RaiseHostClick()
        End Sub

        Protected Sub RaiseHostClick()
            If TypeOf Me Is ContextCommand Then Return
            RibbonLoader.RaiseHost("Click", New RibbonEventArgs(Me))
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Items(name)
            End Get
        End Property
    End Class

    Public Class ItemCollection
        Implements IEnumerable(Of RibbonItem)
        Private ReadOnly list As New List(Of RibbonItem)
        Public ReadOnly Property Items As ItemCollection
            Get
                Return Me
            End Get
        End Property
        Public Sub Add(ByVal item As RibbonItem)
            list.Add(item)
        End Sub
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim i = list.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If i Is Nothing Then Throw New ArgumentException("菜单项 " & name & " 不存在")
                Return i
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return list(index)
            End Get
        End Property
        Public Function Contains(ByVal name As String) As Boolean
            Return list.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of RibbonItem) Implements IEnumerable(Of RibbonItem).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Tab
        Inherits RibbonItem
        Public Property Selected As Boolean
        ''' <summary>Selects the tab as a click on it would, raising SelectTab.</summary>
        Public Sub [Select]()
            For Each t As Tab In GlobalProperties.RibbonTabs
                t.Selected = t Is Me
            Next
            Raise("SelectTab")
        End Sub
        Public ReadOnly Property Groups As ItemCollection
            Get
                Return Items
            End Get
        End Property
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonTabEventArgs(Me)
        End Function
    End Class

    Public Class Group
        Inherits RibbonItem
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonGroupEventArgs(Me)
        End Function
    End Class

    Public Class Button
        Inherits RibbonItem
    End Class

    Public Class Separator
        Inherits RibbonItem
    End Class

    Public Class SplitButton
        Inherits RibbonItem
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonSplitButtonEventArgs(Me)
        End Function
    End Class

    Public Class MenuButton
        Inherits RibbonItem
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonMenuButtonEventArgs(Me)
        End Function
    End Class

    Public Class ToggleButton
        Inherits RibbonItem
        Private _pressed As Boolean
        ''' <summary>Setting it to another state raises PressedChanged.</summary>
        Public Property Pressed As Boolean
            Get
                Return _pressed
            End Get
            Set(ByVal value As Boolean)
                If value = _pressed Then Return
                _pressed = value
                Raise("PressedChanged")
            End Set
        End Property
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonToggleButtonEventArgs(Me)
        End Function
        ''' <summary>A click flips the state, then raises Click.</summary>
        Public Overrides Sub PerformClick()
            If Not Usable Then Return
            Pressed = Not Pressed
            Raise("Click")
            RaiseHostClick()
        End Sub
    End Class

    Public Class CheckBox
        Inherits RibbonItem
        Private _checked As Boolean
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(ByVal value As Boolean)
                If value = _checked Then Return
                _checked = value
                Raise("CheckedChanged")
            End Set
        End Property
        Protected Overrides Function MakeArgs() As Object
            Return New RibbonCheckBoxEventArgs(Me)
        End Function
        Public Overrides Sub PerformClick()
            If Not Usable Then Return
            Checked = Not Checked
            Raise("Click")
            RaiseHostClick()
        End Sub
    End Class

    Public Class ContextMenu
        Inherits RibbonItem
        Protected Overrides Function MakeArgs() As Object
            Return New ContextMenuEventArgs(Me)
        End Function
    End Class

    ''' <summary>A command of a context menu; one with commands of its own is a ContextCommandMenu.</summary>
    Public Class ContextCommand
        Inherits RibbonItem
        Protected Overrides Function MakeArgs() As Object
            Return New ContextCommandEventArgs(Me)
        End Function
    End Class

    Public Class ContextCommandMenu
        Inherits ContextCommand
        Public Property Delimiter As Boolean
        Protected Overrides Function MakeArgs() As Object
            Return New ContextCommandMenuEventArgs(Me)
        End Function
    End Class

    ''' <summary>The status bar: its messages and progress bar.</summary>
    Public Class StatusBar
        Public Shared Property Message As String = ""
        Public Shared Property Message1 As String = ""
        Public Shared Property Message2 As String = ""
        Public Shared Property Message3 As String = ""
        Public Shared Property DefaultMessage As String = ""
        Public Shared ReadOnly Property ProgressBar As New StatusProgressBar
        Public Shared Sub Reset()
            Message = ""
            Message2 = ""
            Message3 = ""
            ProgressBar.Visible = False
            ProgressBar.Value = 0
        End Sub
    End Class

    Public Class StatusProgressBar
        Public Property Visible As Boolean
        Public Property Maximum As Integer = 100
        Public Property Minimum As Integer
        Public Property Value As Integer
    End Class

    ''' <summary>Reads Ribbon.txt into the tabs and the context menus.</summary>
    Public Class RibbonLoader
        Friend Shared Sub Load(ByVal file As String, ByVal tabs As ItemCollection, ByVal menus As ItemCollection)
            If Not System.IO.File.Exists(file) Then Return
            Dim byPath As New Dictionary(Of String, RibbonItem)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In System.IO.File.ReadAllLines(file)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim p() As String = line.Split(ControlChars.Tab)
                Dim path As String = p(0).Trim()
                Dim kind As String = p(1).Trim()
                If kind = "Host" Then
                    HostHandlers.Clear()
                    HostHandlers.AddRange(p(3).Split(","c).Select(Function(h) h.Trim()))
                    Continue For
                End If
                Dim t As Type = GetType(RibbonItem).Assembly.GetType("Foxtable.RibbonMenu." & kind, True, True)
                Dim item As RibbonItem = CType(Activator.CreateInstance(t), RibbonItem)
                Dim cut As Integer = path.LastIndexOf("/"c)
                item.Name = path.Substring(cut + 1).TrimStart("@"c)
                item.Text = If(p.Length > 2 AndAlso p(2).Trim() <> "", p(2).Trim(), item.Name)
                If p.Length > 3 Then item.Handlers.AddRange(p(3).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) h.Trim()))
                If cut < 0 Then
                    If path.StartsWith("@") Then menus.Add(item) Else tabs.Add(item)
                Else
                    item.Parent = byPath(path.Substring(0, cut))
                    item.Parent.Items.Add(item)
                End If
                byPath(path) = item
            Next
        End Sub

        ''' <summary>The ribbon part's handlers of the host itself (SystemIdle_…, AfterSelRangeChange_…).</summary>
        Public Shared ReadOnly HostHandlers As New List(Of String)

        ''' <summary>Raises the host's own handler for an event (SystemIdle, Click …) in the ribbon part.</summary>
        Public Shared Sub RaiseHost(ByVal eventName As String, ByVal ParamArray args() As Object)
            For Each h As String In HostHandlers
                If h.StartsWith(eventName & "_", StringComparison.OrdinalIgnoreCase) Then Host.Raise("RibbonEvents", h, args)
            Next
        End Sub
    End Class

End Namespace

Namespace Foxtable

    Public Class RibbonEventArgs
        Inherits EventArgs
        Public ReadOnly Property Sender As RibbonMenu.RibbonItem
        Public Sub New(ByVal item As RibbonMenu.RibbonItem)
            Sender = item
        End Sub
    End Class

    Public Class RibbonButtonEventArgs
        Inherits RibbonEventArgs
        Public Sub New(ByVal item As RibbonMenu.RibbonItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class RibbonSplitButtonEventArgs
        Inherits RibbonEventArgs
        Public Sub New(ByVal item As RibbonMenu.RibbonItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class RibbonMenuButtonEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property MenuButton As RibbonMenu.MenuButton
        Public Sub New(ByVal item As RibbonMenu.MenuButton)
            MyBase.New(item)
            MenuButton = item
        End Sub
    End Class

    Public Class RibbonToggleButtonEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property ToggleButton As RibbonMenu.ToggleButton
        Public Sub New(ByVal item As RibbonMenu.ToggleButton)
            MyBase.New(item)
            ToggleButton = item
        End Sub
    End Class

    Public Class RibbonCheckBoxEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property CheckBox As RibbonMenu.CheckBox
        Public Sub New(ByVal item As RibbonMenu.CheckBox)
            MyBase.New(item)
            CheckBox = item
        End Sub
    End Class

    Public Class RibbonTabEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property Tab As RibbonMenu.Tab
        Public Sub New(ByVal item As RibbonMenu.Tab)
            MyBase.New(item)
            Tab = item
        End Sub
    End Class

    Public Class RibbonGroupEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property Group As RibbonMenu.Group
        Public Sub New(ByVal item As RibbonMenu.Group)
            MyBase.New(item)
            Group = item
        End Sub
    End Class

    Public Class ContextCommandEventArgs
        Inherits RibbonEventArgs
        Public Sub New(ByVal item As RibbonMenu.RibbonItem)
            MyBase.New(item)
        End Sub
    End Class

    Public Class ContextMenuEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property ContextMenu As RibbonMenu.ContextMenu
        Public Sub New(ByVal item As RibbonMenu.ContextMenu)
            MyBase.New(item)
            ContextMenu = item
        End Sub
    End Class

    Public Class ContextCommandMenuEventArgs
        Inherits RibbonEventArgs
        Public ReadOnly Property CommandMenu As RibbonMenu.ContextCommandMenu
        Public Sub New(ByVal item As RibbonMenu.ContextCommandMenu)
            MyBase.New(item)
            CommandMenu = item
        End Sub
    End Class

End Namespace
