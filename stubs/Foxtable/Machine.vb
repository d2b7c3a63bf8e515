' Stand-in of the host: the running machine's environment (SysInfo, HardWareInfo), read from
' this system, and the mail sender, which hands on to System.Net.Mail.
Imports System.IO

Namespace Foxtable

    ''' <summary>
    ''' Reads facts about the running machine, mostly from Linux kernel files. The two memory
    ''' figures are read again from /proc/meminfo on each access. HardWareInfo's parts stay Nothing
    ''' until Initialize fills them and sets Ready. It takes them from the DMI files, from
    ''' /proc/cpuinfo and from the first block device whose name does not start with loop. A missing
    ''' file gives an empty string. MailSender builds one MailMessage per Send, and SendAsync blocks
    ''' until it is sent.
    ''' </summary>
    Public Class SysInfo
        Public Shared ReadOnly Property ComputerName As String = Environment.MachineName
        Public Shared ReadOnly Property UserName As String = Environment.UserName
        Public Shared ReadOnly Property OSFullName As String = Environment.OSVersion.VersionString
        Public Shared ReadOnly Property OSVersion As String = Environment.OSVersion.Version.ToString()
        Public Shared ReadOnly Property TotalPhysicalMemory As String
            Get
                Return MemInfo("MemTotal")
            End Get
        End Property
        Public Shared ReadOnly Property AvailablePhysicalMemory As String
            Get
                Return MemInfo("MemAvailable")
            End Get
        End Property
        Private Shared Function MemInfo(ByVal key As String) As String
            If Not File.Exists("/proc/meminfo") Then Return ""
            Dim line = File.ReadAllLines("/proc/meminfo").FirstOrDefault(Function(l) l.StartsWith(key & ":"))
            Return If(line Is Nothing, "", line.Substring(key.Length + 1).Trim())
        End Function
    End Class

    Public Class BaseBoard
        Public Property Manufacturer As String
        Public Property Product As String
        Public Property SerialNumber As String
    End Class

    Public Class Bios
        Public Property Manufacturer As String
        Public Property SerialNumber As String
    End Class

    Public Class CPU
        Public Property Manufacturer As String
        Public Property Name As String
        Public Property Description As String
        Public Property ProcessorId As String
    End Class

    Public Class Disk
        Public Property Model As String
        Public Property Signature As String
    End Class

    ''' <summary>The machine's hardware, read once from /proc and /sys (blank where this system does not say).</summary>
    Public Class HardWareInfo
        Public Shared Property Ready As Boolean
        Public Shared Property BaseBoard As BaseBoard
        Public Shared Property Bios As Bios
        Public Shared Property CPU As CPU
        Public Shared Property Disk As Disk

        Public Shared Sub Initialize()
            BaseBoard = New BaseBoard With {.Manufacturer = Dmi("board_vendor"), .Product = Dmi("board_name"), .SerialNumber = Dmi("board_serial")}
            Bios = New Bios With {.Manufacturer = Dmi("bios_vendor"), .SerialNumber = Dmi("product_serial")}
            Dim info As String() = If(File.Exists("/proc/cpuinfo"), File.ReadAllLines("/proc/cpuinfo"), New String() {})
            Dim cpuValue = Function(key As String) As String
                               Dim l = info.FirstOrDefault(Function(x) x.StartsWith(key))
                               Return If(l Is Nothing, "", l.Substring(l.IndexOf(":"c) + 1).Trim())
                           End Function
            CPU = New CPU With {.Manufacturer = cpuValue("vendor_id"), .Name = cpuValue("model name"), .Description = "Family " & cpuValue("cpu family") & " Model " & cpuValue("model"), .ProcessorId = cpuValue("microcode")}
            Dim block As String = If(Directory.Exists("/sys/block"), Directory.GetDirectories("/sys/block").Select(Function(d) Path.GetFileName(d)).FirstOrDefault(Function(d) Not d.StartsWith("loop")), Nothing)
            Disk = New Disk With {.Model = If(block Is Nothing, "", ReadFirst("/sys/block/" & block & "/device/model")), .Signature = If(block, "")}
            Ready = True
        End Sub

        Private Shared Function Dmi(ByVal name As String) As String
            Return ReadFirst("/sys/class/dmi/id/" & name)
        End Function

        Private Shared Function ReadFirst(ByVal file As String) As String
            Try
                Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file).Trim(), "")
            Catch ex As UnauthorizedAccessException
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>Sends a mail through an SMTP server.</summary>
    Public Class MailSender
        Public Property Host As String
        Public Property Port As Integer = 25
        Public Property Account As String
        Public Property Password As String
        Public Property From As String
        Public Property [To] As String
        Public Property Title As String
        Public Property Content As String
        Private ReadOnly receivers As New List(Of String)
        Private ReadOnly attachments As New List(Of String)

        Public Sub AddReceiver(ByVal address As String)
            If address.Trim() <> "" Then receivers.Add(address.Trim())
        End Sub

        Public Sub AddAttachments(ByVal file As String)
            attachments.Add(FileSystem.Map(file))
        End Sub

        ''' <summary>Sends the mail; the host sent it in the background, here it is sent before this returns.</summary>
        Public Sub SendAsync()
            Send()
        End Sub

        Public Sub Send()
            Using m As New System.Net.Mail.MailMessage(), client As New System.Net.Mail.SmtpClient(Host, Port)
                m.From = New System.Net.Mail.MailAddress(From)
                For Each r In If([To] Is Nothing, receivers, receivers.Concat({[To]}))
                    m.To.Add(r)
                Next
                m.Subject = Title
                m.Body = If(Content, "")
                For Each a In attachments
                    m.Attachments.Add(New System.Net.Mail.Attachment(a))
                Next
                If Not String.IsNullOrEmpty(Account) Then client.Credentials = New System.Net.NetworkCredential(Account, Password)
                client.Send(m)
            End Using
        End Sub
    End Class

End Namespace
