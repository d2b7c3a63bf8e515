' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): a workbook, read from and saved to
' its .xls file through NPOI (HSSF). Colors only holds what the code sets (the file's palette is
' left as it is).
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbook
        Friend ReadOnly Book As HSSFWorkbook
        Private ReadOnly owner As Workbooks
        Private ReadOnly file As String
        Private ReadOnly palette As New Dictionary(Of Integer, Object)
        Private ReadOnly sheetObjects As New Dictionary(Of ISheet, Worksheet)
        Private ReadOnly derivedStyles As New Dictionary(Of String, ICellStyle)

        Public ReadOnly Property Worksheets As Sheets
        Public ReadOnly Property Windows As New Windows()

        Friend Sub New(ByVal owner As Workbooks, ByVal filename As String)
            Me.owner = owner
            file = MapPath(filename)
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                Book = New HSSFWorkbook(fs)
            End Using
            Worksheets = New Sheets(Me)
        End Sub

        ''' <summary>Colour Index (1 to 56) of the workbook's palette, as an RGB value.</summary>
        Public Property Colors(ByVal Index As Object) As Object
            Get
                Dim v As Object = Nothing
                palette.TryGetValue(CInt(Index), v)
                Return v
            End Get
            Set(ByVal value As Object)
                palette(CInt(Index)) = value
            End Set
        End Property

        ''' <summary>Writes the workbook back to the file it was opened from.</summary>
        Public Sub Save()
            Using fs As New FileStream(file, FileMode.Create, FileAccess.Write)
                Book.Write(fs, False)
            End Using
        End Sub

        ''' <summary>Closes without saving (as Excel does with DisplayAlerts off).</summary>
        Public Sub Close()
            owner.Remove(Me)
            Book.Close()
        End Sub

        Friend Function SheetObject(ByVal s As ISheet) As Worksheet
            If s Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Worksheets: no such sheet")
            Dim w As Worksheet = Nothing
            If Not sheetObjects.TryGetValue(s, w) Then
                w = New Worksheet(Me, s)
                sheetObjects(s) = w
            End If
            Return w
        End Function

        ''' <summary>A cell style like the given one with one change; one new style per (style, change),
        ''' so formatting many cells does not exhaust the file's style table.</summary>
        Friend Function DerivedStyle(ByVal baseStyle As ICellStyle, ByVal key As String, ByVal change As Action(Of ICellStyle)) As ICellStyle
            Dim id As String = baseStyle.Index & "|" & key
            Dim s As ICellStyle = Nothing
            If Not derivedStyles.TryGetValue(id, s) Then
                s = Book.CreateCellStyle()
                s.CloneStyleFrom(baseStyle)
                change(s)
                derivedStyles(id) = s
                derivedStyles(s.Index & "|" & key) = s
            End If
            Return s
        End Function
    End Class

    ''' <summary>The worksheets of a workbook, by 1-based index or by name.</summary>
    Public Class Sheets
        Private ReadOnly owner As Workbook

        Friend Sub New(ByVal owner As Workbook)
            Me.owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then Return owner.SheetObject(owner.Book.GetSheet(CStr(Index)))
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > owner.Book.NumberOfSheets Then Throw New System.Runtime.InteropServices.COMException("Worksheets: no sheet " & i)
                Return owner.SheetObject(owner.Book.GetSheetAt(i - 1))
            End Get
        End Property
    End Class

End Namespace
