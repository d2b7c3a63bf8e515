' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): a worksheet over an NPOI sheet.
' Cells, Rows and Range address the sheet's cells for real; PageSetup and the chart objects only
' hold what the code sets; PrintPreview and PrintOut do nothing (there is no printing here).
Imports System
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Sheet As ISheet

        Public ReadOnly Property PageSetup As PageSetup
        Public ReadOnly Property ChartObjects As ChartObjects

        Friend Sub New(ByVal book As Workbook, ByVal sheet As ISheet)
            Me.Book = book
            Me.Sheet = sheet
            PageSetup = New PageSetup(sheet)
            ChartObjects = New ChartObjects(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Sheet.SheetName
            End Get
        End Property

        ''' <summary>Every cell of the sheet; Cells(row, column) is one cell.</summary>
        Public ReadOnly Property Cells As Global.Microsoft.Office.Interop.Excel.Range
            Get
                Return New Global.Microsoft.Office.Interop.Excel.Range(Me, False, New Area(1, 1, Global.Microsoft.Office.Interop.Excel.Range.MaxRows, Global.Microsoft.Office.Interop.Excel.Range.MaxCols))
            End Get
        End Property

        ''' <summary>Every row of the sheet; Rows(n) is row n.</summary>
        Public ReadOnly Property Rows As Global.Microsoft.Office.Interop.Excel.Range
            Get
                Return New Global.Microsoft.Office.Interop.Excel.Range(Me, True, New Area(1, 1, Global.Microsoft.Office.Interop.Excel.Range.MaxRows, Global.Microsoft.Office.Interop.Excel.Range.MaxCols))
            End Get
        End Property

        ''' <summary>Range("A1"), Range("B2:B11,C2:C11"), Range("1:1"), or the rectangle spanning two
        ''' cells/ranges: Range(Cells(r1, c1), Cells(r2, c2)).</summary>
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Global.Microsoft.Office.Interop.Excel.Range
            Dim a1 As Area = ToArea(Cell1)
            If Cell2 Is Nothing Then
                If TypeOf Cell1 Is Global.Microsoft.Office.Interop.Excel.Range Then Return DirectCast(Cell1, Global.Microsoft.Office.Interop.Excel.Range)
                Return New Global.Microsoft.Office.Interop.Excel.Range(Me, False, Area.ParseList(CStr(Cell1)).ToArray())
            End If
            Dim a2 As Area = ToArea(Cell2)
            Return New Global.Microsoft.Office.Interop.Excel.Range(Me, False, New Area(Math.Min(a1.R1, a2.R1), Math.Min(a1.C1, a2.C1), Math.Max(a1.R2, a2.R2), Math.Max(a1.C2, a2.C2)))
        End Function

        Private Function ToArea(ByVal cell As Object) As Area
            If TypeOf cell Is Global.Microsoft.Office.Interop.Excel.Range Then Return DirectCast(cell, Global.Microsoft.Office.Interop.Excel.Range).Bounds()
            If cell Is Nothing Then Return Nothing
            Return Area.Bounds(Area.ParseList(CStr(cell)))
        End Function

        ''' <summary>The sheet's drawing objects (1-based): here the charts added through ChartObjects.</summary>
        Public Function DrawingObjects(ByVal Index As Object) As ChartObject
            Return ChartObjects.Item(Index)
        End Function

        ''' <summary>Does nothing: there is no print preview here.</summary>
        Public Sub PrintPreview()
        End Sub

        ''' <summary>Does nothing: there is no printing here.</summary>
        Public Sub PrintOut()
        End Sub

        ' Cell access for Range (row and column 1-based).

        Friend Function GetValue(ByVal r As Integer, ByVal c As Integer) As Object
            Dim cell As ICell = Sheet.GetRow(r - 1)?.GetCell(c - 1)
            If cell Is Nothing Then Return Nothing
            Dim type As CellType = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
            Select Case type
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                    Return cell.NumericCellValue
                Case CellType.String
                    Return cell.StringCellValue
                Case CellType.Boolean
                    Return cell.BooleanCellValue
            End Select
            Return Nothing
        End Function

        Friend Sub SetValue(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                Dim existing As ICell = Sheet.GetRow(r - 1)?.GetCell(c - 1)
                If existing IsNot Nothing Then existing.SetCellType(CellType.Blank)
                Return
            End If
            Dim cell As ICell = GetCell(r, c)
            If TypeOf v Is String Then
                cell.SetCellValue(DirectCast(v, String))
            ElseIf TypeOf v Is Boolean Then
                cell.SetCellValue(DirectCast(v, Boolean))
            ElseIf TypeOf v Is Date Then
                cell.SetCellValue(DirectCast(v, Date))
                If Not DateUtil.IsCellDateFormatted(cell) Then
                    cell.CellStyle = Book.DerivedStyle(cell.CellStyle, "date", Sub(s) s.DataFormat = 14)
                End If
            ElseIf Microsoft.VisualBasic.Information.IsNumeric(v) Then
                cell.SetCellValue(CDbl(v))
            Else
                cell.SetCellValue(v.ToString())
            End If
        End Sub

        Friend Function GetCell(ByVal r As Integer, ByVal c As Integer) As ICell
            Dim row As IRow = If(Sheet.GetRow(r - 1), Sheet.CreateRow(r - 1))
            Return If(row.GetCell(c - 1), row.CreateCell(c - 1))
        End Function
    End Class

    ''' <summary>Held only: the page settings the code sets. Paper, orientation and margins start from
    ''' the sheet's own print settings.</summary>
    Public Class PageSetup
        Public Property PaperSize As Integer
        ''' <summary>1 portrait, 2 landscape.</summary>
        Public Property Orientation As Integer
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property TopMargin As Double
        Public Property BottomMargin As Double
        Public Property HeaderMargin As Double
        Public Property FooterMargin As Double
        Public Property PrintTitleRows As String = ""
        Public Property LeftHeader As String = ""
        Public Property CenterHeader As String = ""
        Public Property RightHeader As String = ""
        Public Property LeftFooter As String = ""
        Public Property CenterFooter As String = ""
        Public Property RightFooter As String = ""
        ''' <summary>A percentage, or False to use FitToPagesWide/FitToPagesTall.</summary>
        Public Property Zoom As Object = 100
        Public Property FitToPagesWide As Object = 1
        Public Property FitToPagesTall As Object = 1
        Public Property CenterVertically As Boolean
        Public Property CenterHorizontally As Boolean

        Friend Sub New(ByVal sheet As ISheet)
            PaperSize = sheet.PrintSetup.PaperSize
            Orientation = If(sheet.PrintSetup.Landscape, 2, 1)
            ' Margins are held in points; the file keeps inches.
            LeftMargin = sheet.GetMargin(MarginType.LeftMargin) * 72
            RightMargin = sheet.GetMargin(MarginType.RightMargin) * 72
            TopMargin = sheet.GetMargin(MarginType.TopMargin) * 72
            BottomMargin = sheet.GetMargin(MarginType.BottomMargin) * 72
            HeaderMargin = sheet.GetMargin(MarginType.HeaderMargin) * 72
            FooterMargin = sheet.GetMargin(MarginType.FooterMargin) * 72
        End Sub
    End Class

End Namespace
