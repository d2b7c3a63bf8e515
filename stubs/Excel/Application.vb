' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): the Excel program, its open
' workbooks and their windows. No Excel runs and no window is shown; Caption, Visible and
' DisplayAlerts only hold what the code sets.
Imports System.Collections.Generic
Imports System.IO

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public Property Caption As String = "Microsoft Excel"
        ''' <summary>Held only: the stand-in never asks (Close never saves, Merge keeps one value).</summary>
        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks()
        End Sub

        ''' <summary>Closes every workbook still open, without saving.</summary>
        Public Sub Quit()
            Workbooks.CloseAll()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly books As New List(Of Workbook)

        Friend Sub New()
        End Sub

        ''' <summary>Opens an .xls workbook (read through NPOI's HSSF).</summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Dim book As New Workbook(Me, Filename)
            books.Add(book)
            Return book
        End Function

        Friend Sub Remove(ByVal book As Workbook)
            books.Remove(book)
        End Sub

        Friend Sub CloseAll()
            For Each b In books.ToArray()
                b.Close()
            Next
        End Sub
    End Class

    ''' <summary>The windows of a workbook: the stand-in gives each workbook one window.</summary>
    Public Class Windows
        Private ReadOnly window As New Window

        Friend Sub New()
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Window
            Get
                If CInt(Index) <> 1 Then Throw New System.Runtime.InteropServices.COMException("Windows: no window " & CStr(Index))
                Return window
            End Get
        End Property
    End Class

    Public Class Window
        Public Property Visible As Boolean = True

        Friend Sub New()
        End Sub
    End Class

    Friend Module Paths
        ''' <summary>The code builds Windows paths; on Unix the backslashes become slashes.</summary>
        Friend Function MapPath(ByVal p As String) As String
            If p IsNot Nothing AndAlso Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\"c, "/"c)
            Return p
        End Function
    End Module

End Namespace
