' Stand-in of the host: its main window. Closing it raises BeforeCloseProject, which may cancel.
Imports System.Windows.Forms

Namespace Foxtable

    Public Class MainForm
        Inherits Form

        Public Sub New()
            Text = IO.Path.GetFileName(FileSystem.Map(ProjectPath).TrimEnd(IO.Path.DirectorySeparatorChar))
            Width = 1000
            Height = 700
            StartPosition = FormStartPosition.CenterScreen
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If Not Host.CloseProject() Then e.Cancel = True
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
