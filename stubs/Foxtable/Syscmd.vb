' Stand-in of the host: its built-in commands, plain: they record what was asked so the code runs.
Namespace Foxtable

    Public Class Syscmd
        ''' <summary>The commands carried out, in order ("Project.Save" …).</summary>
        Public Shared ReadOnly Log As New List(Of String)

        Public Class Project
            Public Shared Sub Compact(Optional ByVal showMessage As Boolean = True)
                Log.Add("Project.Compact")
            End Sub
            Public Shared Sub Save()
                Log.Add("Project.Save")
            End Sub
            Public Shared Sub [Exit]()
                Log.Add("Project.Exit")
                If Host.CloseProject() Then System.Windows.Forms.Application.Exit()
            End Sub
        End Class
    End Class

End Namespace
