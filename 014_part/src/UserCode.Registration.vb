Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Builds the plain text from TextBox1, adding both dates separated by ㄉ when both pickers have
    ''' values. It then encrypts the text into TextBox2 and copies the result to the clipboard.
    ''' </summary>
    Public Sub Click_f414dc26(ByVal e As Foxtable.ControlEventArgs)
        '注册码加密
        Dim dtpicker1, dtpicker2 As DateTime
        Dim textstr As String
        dtpicker1 = e.Form.Controls("DateTimePicker1").Value
        dtpicker2 = e.Form.Controls("DateTimePicker2").Value
        textstr = e.Form.Controls("TextBox1").Value
        If e.Form.Controls("DateTimePicker1").Value Is Nothing = False And e.Form.Controls("DateTimePicker2").Value Is Nothing = False Then
            ' The DateTime values are turned into text by string concatenation, so their format
            ' follows the current culture settings.
            textstr = textstr & "ㄉ" & dtpicker1 & "ㄉ" & dtpicker2
        End If

        ' When the text is still empty, nothing is encrypted or copied.
        If textstr <> "" Then
            e.Form.Controls("TextBox2").Value = EncryptFunction.EncryptText(textstr, "<ENCRYPTION_PASSWORD>", "<ENCRYPTION_KEY>")
            Clipboard.SetText(e.Form.Controls("TextBox2").Value)
            MessageBox.Show("注册码已经生成, 且已复制到粘贴板! ", "信息提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Public Sub Validating_f2db00b0(ByVal e As Foxtable.ControlEventArgs)
        ' Blocks focus from leaving an empty picker, which helps make sure both dates are set
        ' before generating.
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Sub Validating_3e47c5fe(ByVal e As Foxtable.ControlEventArgs)
        If e.Sender.Value Is Nothing Then
            e.Cancel = True
        End If
    End Sub

    Public Sub Click_b33ee0a7(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

End Module
