' Stand-in of the host: the project's forms by name (see WinForm.vb).
Namespace Foxtable

    Public Class FormsCollection
        Private ReadOnly items As New Dictionary(Of String, WinForm.Form)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As WinForm.Form
            Get
                If Not items.ContainsKey(name) Then items(name) = New WinForm.Form(name)
                Return items(name)
            End Get
        End Property

        ''' <summary>The forms asked to open, in that order.</summary>
        Public ReadOnly Property OpenLog As New List(Of String)

        ''' <summary>The forms open now, in the order they opened.</summary>
        Public Function OpenForms() As List(Of WinForm.Form)
            Return OpenLog.Distinct().Select(Function(n) items(n)).Where(Function(f) f.Opened).ToList()
        End Function

        Friend Sub CloseAll()
            For Each f As WinForm.Form In items.Values.ToList()
                If f.Opened Then f.BaseForm.Dispose()
            Next
        End Sub
    End Class

End Namespace
