' Test helper: answers the message boxes and dialogs that the code shows, in the order queued,
' and keeps the text of each one it answered.
Imports System.Reflection
Imports System.Windows.Forms

Public Class Dialogs
    ''' <summary>Answers to give: a button's text ("Yes", "No", "OK", "确定" …), or "=text" to type into the
    ''' dialog's text box (a file dialog's file name) and press its OK button.</summary>
    Public Shared ReadOnly Answers As New Queue(Of String)
    ''' <summary>The texts of the dialogs answered ("caption|message"), but for the project's own forms.</summary>
    Public Shared ReadOnly Seen As New List(Of String)
    ''' <summary>What a test does on a dialog itself (sets its controls, clicks them): the answer "!" takes the next step.</summary>
    Public Shared ReadOnly Steps As New Queue(Of Action)
    Private Shared installed As Boolean
    ''' <summary>The dialogs whose step is running: a dialog that the step opens is answered meanwhile.</summary>
    Private Shared ReadOnly busy As New HashSet(Of Form)

    Public Shared Sub Reset(ByVal ParamArray answersToGive() As String)
        ' Mono's file dialog keeps the names given before and offers them as the name is typed:
        ' each test starts with none.
        IO.File.Delete(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono", "mwf_config"))
        If Not installed Then
            AddHandler Application.Idle, AddressOf OnIdle
            installed = True
        End If
        Answers.Clear()
        Seen.Clear()
        Steps.Clear()
        For Each a In answersToGive
            Answers.Enqueue(a)
        Next
    End Sub

    ''' <summary>Queues a step that the test takes on the next dialog (the answer "!").</summary>
    Public Shared Sub Act(ByVal [step] As Action)
        Answers.Enqueue("!")
        Steps.Enqueue([step])
    End Sub

    Private Shared Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse busy.Contains(f) Then Continue For
            Dim msg As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If f.Name = "" Then Seen.Add(f.Text & "|" & If(msg Is Nothing, "", CStr(msg.GetValue(f))))
            ' A form of the project that no answer is left for is closed, as its user would close it.
            If Answers.Count = 0 AndAlso f.Name <> "" Then
                f.Close()
                Continue For
            End If
            Dim answer As String = If(Answers.Count > 0, Answers.Dequeue(), "")
            If answer = "!" Then
                busy.Add(f)
                Try
                    Steps.Dequeue()()
                Finally
                    busy.Remove(f)
                End Try
                Continue For
            End If
            If answer.StartsWith("=") Then
                Dim box As Control = Controls(f).FirstOrDefault(Function(x) TypeOf x Is TextBox OrElse (TypeOf x Is ComboBox AndAlso CType(x, ComboBox).DropDownStyle = ComboBoxStyle.DropDown))
                box.Text = answer.Substring(1)
                If TypeOf f.AcceptButton Is Button Then
                    CType(f.AcceptButton, Button).PerformClick()
                    Continue For
                End If
                answer = "确定"
            End If
            Dim b As Button = Controls(f).OfType(Of Button)().FirstOrDefault(Function(x) x.Text.Replace("&", "") = answer)
            If b Is Nothing Then b = Controls(f).OfType(Of Button)().First()
            b.PerformClick()
        Next
    End Sub

    Private Shared Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function
End Class
