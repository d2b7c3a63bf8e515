' Part 026: every form of the project opens from the running program and runs its AfterLoad.
Imports System.IO

Public Class FormsTests

    <Fact>
    Public Sub EveryFormOpensAndRunsItsAfterLoad()
        Dim folder As String = TestProject.Open()
        LoginTests.LogIn()
        Dim failures As New List(Of String)
        For Each def As String In Directory.GetFiles(Path.Combine(folder, "Forms"), "*.txt")
            Dim name As String = Path.GetFileNameWithoutExtension(def)
            Dim afterLoad As String = File.ReadAllLines(def).Where(Function(l) l.StartsWith("*" & vbTab)).Select(Function(l) l.Split(vbTab(0))(2)).FirstOrDefault()
            Dim handler As String = If(afterLoad, "").Split(","c).FirstOrDefault(Function(h) h.StartsWith("AfterLoad_"))
            Host.Raised.Clear()
            Dialogs.Reset()
            GlobalProperties.Forms(name).Close()
            Try
                GlobalProperties.Forms(name).Open()
                If Not GlobalProperties.Forms(name).Opened Then failures.Add(name & ": not open")
                If handler IsNot Nothing AndAlso Not Host.Raised.Contains(handler) Then failures.Add(name & ": " & handler & " not run")
            Catch ex As Exception
                failures.Add(name & ": " & ex.Message)
            End Try
            GlobalProperties.Forms(name).Close()
        Next
        Assert.True(failures.Count = 0, String.Join(vbLf, failures))
    End Sub

End Class
