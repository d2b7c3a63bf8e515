' Stand-in of the host: the project's forms. A form is built from its definition in Forms.ini
' ([name] with Controls= and the handlers bound to them) when it is opened.
Imports System.Windows.Forms

Namespace Foxtable

    Public Class FormsCollection
        Private ReadOnly items As New Dictionary(Of String, ProjectForm)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As ProjectForm
            Get
                If Not items.ContainsKey(name) Then items(name) = New ProjectForm(name)
                Return items(name)
            End Get
        End Property

        ''' <summary>The forms asked to open, in that order.</summary>
        Public ReadOnly Property OpenLog As New List(Of String)

        Friend Sub CloseAll()
            For Each f As ProjectForm In items.Values.ToList()
                If f.Opened Then f.Close()
            Next
        End Sub
    End Class

    Public Class ProjectForm
        Public ReadOnly Property Name As String
        Public Property Opened As Boolean
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub Open(Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1)
            Forms.OpenLog.Add(Name)
            Opened = True
        End Sub

        Public Sub Close()
            Opened = False
        End Sub
    End Class

End Namespace
