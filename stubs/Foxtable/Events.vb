' Stand-in of the host: the event-args types that its events hand to the parts' handlers.
Imports System.Windows.Forms

Namespace Foxtable

    ''' <summary>A cell event of a grid (PrepareEdit, AfterEdit, DoubleClick, CellButtonClick …).</summary>
    Public Class RowColEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Row As Row
        Public ReadOnly Property Col As Col
        Public Property Cancel As Boolean
        Public Property IsFocusCell As Boolean
        Public Sub New(ByVal t As Table, ByVal r As Row, ByVal c As Col)
            Table = t
            Row = r
            Col = c
        End Sub
    End Class

    Public Class TableEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public Sub New(ByVal t As Table)
            Table = t
        End Sub
    End Class

    ''' <summary>A key pressed in a grid: the key event with its table.</summary>
    Public Class KeyEventArgs
        Inherits System.Windows.Forms.KeyEventArgs
        Public ReadOnly Property Table As Table
        Public Property Cancel As Boolean
        Public Sub New(ByVal t As Table, ByVal key As Keys)
            MyBase.New(key)
            Table = t
        End Sub
    End Class

    ''' <summary>A key pressed while a grid cell is being edited.</summary>
    Public Class KeyEditEventArgs
        Inherits KeyEventArgs
        Public ReadOnly Property Row As Row
        Public ReadOnly Property Col As Col
        Public Property SelectedText As String
        Public Sub New(ByVal t As Table, ByVal key As Keys, ByVal r As Row, ByVal c As Col)
            MyBase.New(t, key)
            Row = r
            Col = c
        End Sub
    End Class

    Public Class ValidateEditEventArgs
        Inherits RowColEventArgs
        Public Property Text As String
        Public Sub New(ByVal t As Table, ByVal r As Row, ByVal c As Col, ByVal text As String)
            MyBase.New(t, r, c)
            Me.Text = text
        End Sub
    End Class

    Public Class DrawCellEventArgs
        Inherits RowColEventArgs
        Public Property Text As String
        Public Property Style As String
        Public Sub New(ByVal t As Table, ByVal r As Row, ByVal c As Col, ByVal text As String)
            MyBase.New(t, r, c)
            Me.Text = text
        End Sub
    End Class

    Public Class BeforeShowContextMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public Property ContextMenu As Object
        Public Sub New(ByVal t As Table)
            Table = t
        End Sub
    End Class

    ''' <summary>An event of a form (AfterLoad, BeforeClose …).</summary>
    Public Class FormEventArgs
        Inherits EventArgs
        Public ReadOnly Property Form As WinForm.Form
        Public Property Cancel As Boolean
        Public Sub New(ByVal f As WinForm.Form)
            Form = f
        End Sub
    End Class

    ''' <summary>An event of a form's control (Click, TextChanged, Validating …).</summary>
    Public Class ControlEventArgs
        Inherits FormEventArgs
        Public ReadOnly Property Sender As Object
        Public Sub New(ByVal f As WinForm.Form, ByVal sender As Object)
            MyBase.New(f)
            Me.Sender = sender
        End Sub
    End Class

    ''' <summary>A key pressed in a form's control: a key event (KeyCode, Control) with its form and control.</summary>
    Public Class ControlKeyEventArgs
        Inherits KeyEventArgs
        Public ReadOnly Property Form As WinForm.Form
        Public ReadOnly Property Sender As Object
        Public Sub New(ByVal f As WinForm.Form, ByVal sender As Object, ByVal key As Keys)
            MyBase.New(Nothing, key)
            Form = f
            Me.Sender = sender
        End Sub
    End Class

    Public Class ControlMouseEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public Sub New(ByVal f As WinForm.Form, ByVal sender As Object, ByVal x As Integer, ByVal y As Integer)
            MyBase.New(f, sender)
            Me.X = x
            Me.Y = y
        End Sub
    End Class

    Public Class TreeViewEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Node As WinForm.TreeNode
        Public Sub New(ByVal f As WinForm.Form, ByVal sender As Object, ByVal node As WinForm.TreeNode)
            MyBase.New(f, sender)
            Me.Node = node
        End Sub
    End Class

    Public Class TopicLinkEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property Link As Object
        Public Sub New(ByVal f As WinForm.Form, ByVal sender As Object, ByVal link As Object)
            MyBase.New(f, sender)
            Me.Link = link
        End Sub
    End Class

End Namespace
