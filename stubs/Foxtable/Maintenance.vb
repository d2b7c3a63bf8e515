' Stand-in of the host: what the maintenance forms (price systems, brands, customers, departments)
' need beyond the rest of the stand-in.
Imports System.Text.RegularExpressions

Namespace Foxtable

    Partial Public Class DataTable
        Private filledFromSource As Boolean

        ''' <summary>A table filled for editing with the rows of one table of a data source ("select * from T …")
        ''' is kept in that table: Save writes its changes there.</summary>
        Friend Sub KeepSource(ByVal sql As String, ByVal source As String, ByVal [readOnly] As Boolean)
            Dim m As Match = Regex.Match(sql, "^\s*select\s+(top\s+\d+\s+)?\*\s+from\s+[\[{]?([^\s\]}]+)[\]}]?(\s+where\s.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not [readOnly] AndAlso source <> "" AndAlso m.Success Then
                SourceName = source
                SourceTable = m.Groups(2).Value
                filledFromSource = True
            ElseIf filledFromSource Then
                SourceName = ""
                SourceTable = ""
                filledFromSource = False
            End If
        End Sub
    End Class

End Namespace

Namespace Foxtable.WinForm

    Partial Public Class Form
        ''' <summary>Whether the form is a modal one (kind Modal on its "*" line): Open returns when it is closed.</summary>
        Private Property Modal As Boolean

        Private Sub ShowModal()
            AddHandler BaseForm.Load, Sub(s, e) Raise(formHandlers, "AfterLoad", New FormEventArgs(Me))
            BaseForm.ShowDialog()
            BaseForm.Dispose()
        End Sub
    End Class

    Partial Public Class TextBox
        Private _bindingField As String
        Private showing As Boolean

        ''' <summary>Binds the box to "table.column": it shows that column of the table's current row, and
        ''' a value put in the box is written there.</summary>
        Public Property BindingField As String
            Get
                Return _bindingField
            End Get
            Set(ByVal v As String)
                If _bindingField Is Nothing Then AddHandler BaseControl.TextChanged, Sub(s, e) WriteBound()
                _bindingField = v
                Follow()
                Dim r As Row = Tables(v.Split("."c)(0)).Current
                showing = True
                Value = If(r Is Nothing, Nothing, r(v.Split("."c)(1)))
                showing = False
            End Set
        End Property

        Private Sub WriteBound()
            Dim r As Row = Tables(_bindingField.Split("."c)(0)).Current
            If Not showing AndAlso r IsNot Nothing Then r(_bindingField.Split("."c)(1)) = Value
        End Sub
    End Class

    Partial Public Class TableGrid
        ''' <summary>Gives the grid the focus: its table becomes the current table.</summary>
        Public Shadows Sub [Select]()
            MyBase.Select()
            Grid.Focus()
        End Sub
    End Class

    Partial Public Class TreeView
        ''' <summary>The node at a path of names ("a\b\c"), Nothing where there is none.</summary>
        Private Function NodeAt(ByVal path As String) As TreeNode
            Dim n As TreeNode = Nothing
            For Each name As String In path.Split("\"c)
                n = If(n Is Nothing, Nodes(name), n.Nodes(name))
                If n Is Nothing Then Return Nothing
            Next
            Return n
        End Function

        ''' <summary>A user's click on the node at a path: it is selected and NodeMouseClick is raised.</summary>
        Public Sub ClickNode(ByVal path As String)
            SelectedNode = NodeAt(path)
            Raise("NodeMouseClick", New TreeViewEventArgs(Form, Me, SelectedNode))
        End Sub

        ''' <summary>A user's double click on the node at a path.</summary>
        Public Sub DoubleClickNode(ByVal path As String)
            ClickNode(path)
            Raise("NodeMouseDoubleClick", New TreeViewEventArgs(Form, Me, SelectedNode))
        End Sub
    End Class

End Namespace
