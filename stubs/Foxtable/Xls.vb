' Stand-in of the host: its .xls writer (XLS.Book/Sheet/Style/Picture), through NPOI's HSSF.
' Build fills a report template: a sheet marks "<HeaderRow>", "<table,…>" with "[column]" cells,
' "<FooterRow>" and "<End>" rows; the table's rows are written in place of the data row.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Foxtable.XLS

    Public Enum AlignHorzEnum
        General = 0
        Left = 1
        Center = 2
        Right = 3
    End Enum

    Public Enum AlignVertEnum
        Top = 0
        Center = 1
        Bottom = 2
    End Enum

    Public Enum LineStyleEnum
        None = 0
        Thin = 1
        Medium = 2
        Thick = 5
    End Enum

    Public Class Book
        Public ReadOnly Base As HSSFWorkbook
        Public ReadOnly Property Sheets As New SheetCollection(Me)
        Private ReadOnly file As String

        Public Sub New()
            Base = New HSSFWorkbook()
            Base.CreateSheet("Sheet1")
        End Sub

        Public Sub New(ByVal file As String)
            Me.file = FileSystem.Map(file)
            If System.IO.File.Exists(Me.file) Then
                Using fs As New FileStream(Me.file, FileMode.Open, FileAccess.Read)
                    Base = New HSSFWorkbook(fs)
                End Using
            Else
                Base = New HSSFWorkbook()
                Base.CreateSheet("Sheet1")
            End If
        End Sub

        ''' <summary>
        ''' In this stub the default font is only held and is never applied to the workbook or any
        ''' cell, unlike the host, where it sets the workbook's default font.
        ''' </summary>
        Public Property DefaultFont As System.Drawing.Font

        Public Function NewStyle() As Style
            Return New Style(Base)
        End Function

        Public Sub Save(ByVal target As String)
            Dim f As String = FileSystem.Map(target)
            Dim dir As String = Path.GetDirectoryName(f)
            If dir <> "" Then Directory.CreateDirectory(dir)
            Using fs As New FileStream(f, FileMode.Create, FileAccess.Write)
                Base.Write(fs)
            End Using
        End Sub

        ''' <summary>Fills the template sheets (all, or the one given) with their tables' rows.</summary>
        Public Sub Build(Optional ByVal sheetIndex As Integer = -1)
            For i As Integer = 0 To Base.NumberOfSheets - 1
                If sheetIndex < 0 OrElse i = sheetIndex Then BuildSheet(Base.GetSheetAt(i))
            Next
        End Sub

        Private Sub BuildSheet(ByVal sh As ISheet)
            Dim r As Integer = sh.FirstRowNum
            While r <= sh.LastRowNum
                Dim row As IRow = sh.GetRow(r)
                Dim mark As String = If(row?.GetCell(0)?.ToString(), "")
                If mark.StartsWith("<") AndAlso mark.EndsWith(">") AndAlso mark.Contains(",") OrElse (mark.StartsWith("<") AndAlso mark.EndsWith(">") AndAlso DataTables.Contains(mark.Trim("<"c, ">"c))) Then
                    Dim tableName As String = mark.Trim("<"c, ">"c).Split(","c)(0)
                    Dim t As Table = Tables(tableName)
                    Dim fields As New List(Of KeyValuePair(Of Integer, String))
                    For c As Integer = 1 To row.LastCellNum - 1
                        Dim v As String = If(row.GetCell(c)?.ToString(), "")
                        If v.StartsWith("[") AndAlso v.EndsWith("]") Then fields.Add(New KeyValuePair(Of Integer, String)(c, v.Trim("["c, "]"c)))
                    Next
                    Dim rows As List(Of Row) = t.Rows
                    If rows.Count > 1 AndAlso r < sh.LastRowNum Then sh.ShiftRows(r + 1, sh.LastRowNum, rows.Count - 1)
                    For k As Integer = 0 To rows.Count - 1
                        Dim target As IRow = If(sh.GetRow(r + k), sh.CreateRow(r + k))
                        For Each f In fields
                            Dim target_cell As ICell = If(target.GetCell(f.Key), target.CreateCell(f.Key))
                            target_cell.CellStyle = row.GetCell(f.Key).CellStyle
                            XLS.Cell.SetValue(target_cell, rows(k)(f.Value))
                        Next
                        target.CreateCell(0).SetCellValue("")
                    Next
                    If rows.Count = 0 Then sh.RemoveRow(row)
                    r += Math.Max(rows.Count, 1)
                    Continue While
                End If
                If mark = "<HeaderRow>" OrElse mark = "<FooterRow>" OrElse mark = "<End>" Then row.GetCell(0).SetCellValue("")
                For Each c As ICell In If(row?.Cells, New List(Of ICell))
                    Dim v As String = c.ToString()
                    If v = "<End>" OrElse v = "<ALL>" Then c.SetCellValue("")
                Next
                r += 1
            End While
        End Sub
    End Class

    Public Class SheetCollection
        Private ReadOnly book As Book
        Public Sub New(ByVal b As Book)
            book = b
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Sheet
            Get
                Return New Sheet(book, book.Base.GetSheetAt(index))
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal name As String) As Sheet
            Get
                Dim s As ISheet = book.Base.GetSheet(name)
                If s Is Nothing Then Throw New ArgumentException("工作表 " & name & " 不存在")
                Return New Sheet(book, s)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return book.Base.NumberOfSheets
            End Get
        End Property
        Public Function Add(ByVal name As String) As Sheet
            Return New Sheet(book, book.Base.CreateSheet(name))
        End Function
        Public Function Contains(ByVal name As String) As Boolean
            Return book.Base.GetSheet(name) IsNot Nothing
        End Function
    End Class

    Public Class Sheet
        Public ReadOnly Base As ISheet
        Private ReadOnly book As Book
        Public Sub New(ByVal b As Book, ByVal s As ISheet)
            book = b
            Base = s
        End Sub
        Public Property Name As String
            Get
                Return Base.SheetName
            End Get
            Set(ByVal v As String)
                book.Base.SetSheetName(book.Base.GetSheetIndex(Base), v)
            End Set
        End Property
        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal col As Integer) As Cell
            Get
                Return New Cell(Me, row, col)
            End Get
        End Property
        Public Property ShowGridLines As Boolean
            Get
                Return Base.DisplayGridlines
            End Get
            Set(ByVal v As Boolean)
                Base.DisplayGridlines = v
            End Set
        End Property
        Public ReadOnly Property PrintSetting As New PrintSetting
        Public ReadOnly Property Rows As New SheetRows(Me)
        Public ReadOnly Property Cols As New SheetCols(Me)
        Public Sub MergeCell(ByVal row As Integer, ByVal col As Integer, ByVal rowCount As Integer, ByVal colCount As Integer)
            If rowCount <= 1 AndAlso colCount <= 1 Then Return
            Base.AddMergedRegion(New CellRangeAddress(row, row + Math.Max(rowCount, 1) - 1, col, col + Math.Max(colCount, 1) - 1))
        End Sub
        Public Sub ClearMergedCells()
            While Base.NumMergedRegions > 0
                Base.RemoveMergedRegion(0)
            End While
        End Sub
        Friend Function GetCell(ByVal row As Integer, ByVal col As Integer) As ICell
            Dim r As IRow = If(Base.GetRow(row), Base.CreateRow(row))
            Return If(r.GetCell(col), r.CreateCell(col))
        End Function
        Friend Sub AddPicture(ByVal p As Picture, ByVal row As Integer, ByVal col As Integer)
            Using ms As New MemoryStream()
                p.Image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Dim index As Integer = book.Base.AddPicture(ms.ToArray(), PictureType.PNG)
                Dim drawing = Base.CreateDrawingPatriarch()
                Dim anchor As New HSSFClientAnchor(0, 0, 0, 0, col, row, col + 6, row + 12)
                drawing.CreatePicture(anchor, index)
            End Using
        End Sub
    End Class

    Public Class SheetRows
        Private ReadOnly sheet As Sheet
        Public Sub New(ByVal s As Sheet)
            sheet = s
        End Sub
        ''' <summary>The number of rows up to the last one written.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return If(sheet.Base.PhysicalNumberOfRows = 0, 0, sheet.Base.LastRowNum + 1)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As SheetRow
            Get
                Return New SheetRow(sheet, index)
            End Get
        End Property
        Public Sub RemoveAt(ByVal index As Integer)
            Dim r As IRow = sheet.Base.GetRow(index)
            If r IsNot Nothing Then sheet.Base.RemoveRow(r)
            If index < sheet.Base.LastRowNum Then sheet.Base.ShiftRows(index + 1, sheet.Base.LastRowNum, -1)
        End Sub
    End Class

    Public Class SheetRow
        Private ReadOnly sheet As Sheet
        Private ReadOnly index As Integer
        Public Sub New(ByVal s As Sheet, ByVal i As Integer)
            sheet = s
            index = i
        End Sub
        Private ReadOnly Property Base As IRow
            Get
                Return If(sheet.Base.GetRow(index), sheet.Base.CreateRow(index))
            End Get
        End Property
        ''' <summary>The height in points.</summary>
        Public Property Height As Integer
            Get
                Return CInt(Base.HeightInPoints)
            End Get
            Set(ByVal v As Integer)
                Base.HeightInPoints = v
            End Set
        End Property
        Public Property PageBreak As Boolean
            Get
                Return sheet.Base.IsRowBroken(index)
            End Get
            Set(ByVal v As Boolean)
                If v Then sheet.Base.SetRowBreak(index) Else sheet.Base.RemoveRowBreak(index)
            End Set
        End Property
    End Class

    Public Class SheetCols
        Private ReadOnly sheet As Sheet
        Public Sub New(ByVal s As Sheet)
            sheet = s
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As SheetCol
            Get
                Return New SheetCol(sheet, index)
            End Get
        End Property
    End Class

    Public Class SheetCol
        Private ReadOnly sheet As Sheet
        Private ReadOnly index As Integer
        Public Sub New(ByVal s As Sheet, ByVal i As Integer)
            sheet = s
            index = i
        End Sub
        ''' <summary>The width in pixels.</summary>
        Public Property Width As Integer
            Get
                Return sheet.Base.GetColumnWidth(index) \ 36
            End Get
            Set(ByVal v As Integer)
                sheet.Base.SetColumnWidth(index, Math.Min(v * 36, 255 * 256))
            End Set
        End Property
    End Class

    Public Class Cell
        Private ReadOnly sheet As Sheet
        Private ReadOnly row As Integer
        Private ReadOnly col As Integer
        Public Sub New(ByVal s As Sheet, ByVal r As Integer, ByVal c As Integer)
            sheet = s
            row = r
            col = c
        End Sub
        ''' <summary>The cell's value; a Picture is placed at the cell.</summary>
        Public Property Value As Object
            Get
                Return Workbook.CellValue(sheet.Base.GetRow(row)?.GetCell(col))
            End Get
            Set(ByVal v As Object)
                If TypeOf v Is Picture Then
                    sheet.AddPicture(CType(v, Picture), row, col)
                Else
                    SetValue(sheet.GetCell(row, col), v)
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter in this stub always gives Nothing, whatever style the cell has, unlike the
        ''' host, which returns the cell's style.
        ''' </summary>
        Public Property Style As Style
            Get
                Return Nothing
            End Get
            Set(ByVal v As Style)
                If v IsNot Nothing Then sheet.GetCell(row, col).CellStyle = v.Base
            End Set
        End Property
        Friend Shared Sub SetValue(ByVal c As ICell, ByVal v As Object)
            If v Is Nothing OrElse v Is DBNull.Value Then
                c.SetCellValue(CStr(Nothing))
            ElseIf TypeOf v Is Date Then
                ' A date is written here as "yyyy-MM-dd" text rather than as a date value, so
                ' reading Value back gives a String; the host stores a real date.
                c.SetCellValue(CDate(v).ToString("yyyy-MM-dd"))
            ElseIf TypeOf v Is Boolean Then
                c.SetCellValue(CBool(v))
            ElseIf TypeOf v Is String Then
                c.SetCellValue(CStr(v))
            ElseIf IsNumeric(v) Then
                c.SetCellValue(CDbl(v))
            Else
                c.SetCellValue(CStr(v))
            End If
        End Sub
    End Class

    Public Class Style
        Public ReadOnly Base As ICellStyle
        Private ReadOnly book As IWorkbook
        Public Sub New(ByVal b As IWorkbook)
            book = b
            Base = b.CreateCellStyle()
        End Sub
        Public Property AlignHorz As AlignHorzEnum
            Get
                Return CType(CInt(Base.Alignment), AlignHorzEnum)
            End Get
            Set(ByVal v As AlignHorzEnum)
                Base.Alignment = CType(CInt(v), HorizontalAlignment)
            End Set
        End Property
        Public Property AlignVert As AlignVertEnum
            Get
                Return CType(CInt(Base.VerticalAlignment), AlignVertEnum)
            End Get
            Set(ByVal v As AlignVertEnum)
                Base.VerticalAlignment = CType(CInt(v), VerticalAlignment)
            End Set
        End Property
        Public Property BorderTop As LineStyleEnum
            Get
                Return CType(CInt(Base.BorderTop), LineStyleEnum)
            End Get
            Set(ByVal v As LineStyleEnum)
                Base.BorderTop = CType(CInt(v), BorderStyle)
            End Set
        End Property
        Public Property BorderBottom As LineStyleEnum
            Get
                Return CType(CInt(Base.BorderBottom), LineStyleEnum)
            End Get
            Set(ByVal v As LineStyleEnum)
                Base.BorderBottom = CType(CInt(v), BorderStyle)
            End Set
        End Property
        Public Property BorderLeft As LineStyleEnum
            Get
                Return CType(CInt(Base.BorderLeft), LineStyleEnum)
            End Get
            Set(ByVal v As LineStyleEnum)
                Base.BorderLeft = CType(CInt(v), BorderStyle)
            End Set
        End Property
        Public Property BorderRight As LineStyleEnum
            Get
                Return CType(CInt(Base.BorderRight), LineStyleEnum)
            End Get
            Set(ByVal v As LineStyleEnum)
                Base.BorderRight = CType(CInt(v), BorderStyle)
            End Set
        End Property
        Public Property WordWrap As Boolean
            Get
                Return Base.WrapText
            End Get
            Set(ByVal v As Boolean)
                Base.WrapText = v
            End Set
        End Property
        ''' <summary>A number format such as "0.00" or "0.00%".</summary>
        Public Property Format As String
            Get
                Return Base.GetDataFormatString()
            End Get
            Set(ByVal v As String)
                Base.DataFormat = book.CreateDataFormat().GetFormat(v)
            End Set
        End Property
        ''' <summary>
        ''' In this stub the getter always gives Nothing, and the setter keeps only the name, size
        ''' and bold, dropping italic, underline and strikeout; the host keeps the whole font.
        ''' </summary>
        Public Property Font As System.Drawing.Font
            Get
                Return Nothing
            End Get
            Set(ByVal v As System.Drawing.Font)
                Dim f As IFont = book.CreateFont()
                f.FontName = v.Name
                f.FontHeightInPoints = v.SizeInPoints
                f.IsBold = v.Bold
                Base.SetFont(f)
            End Set
        End Property
        ''' <summary>
        ''' The colors in this stub are only held and are never copied to the cell style, unlike the
        ''' host, where they color the font, fill and borders of the styled cells.
        ''' </summary>
        Public Property ForeColor As System.Drawing.Color
        Public Property BackColor As System.Drawing.Color
        Public Property BorderColorTop As System.Drawing.Color
        Public Property BorderColorBottom As System.Drawing.Color
        Public Property BorderColorLeft As System.Drawing.Color
        Public Property BorderColorRight As System.Drawing.Color
    End Class

    ''' <summary>A picture to place at a cell.</summary>
    Public Class Picture
        Public ReadOnly Property Image As System.Drawing.Image
        ''' <summary>
        ''' This stub ignores left, top, width and height, and places every picture over a fixed
        ''' area from its cell to 6 columns right and 12 rows down; the host uses the given position
        ''' and size.
        ''' </summary>
        Public Sub New(ByVal image As System.Drawing.Image, Optional ByVal left As Integer = 0, Optional ByVal top As Integer = 0, Optional ByVal width As Integer = 0, Optional ByVal height As Integer = 0)
            Me.Image = image
        End Sub
        Public Sub New(ByVal file As String)
            Image = System.Drawing.Image.FromFile(FileSystem.Map(file))
        End Sub
    End Class

    ''' <summary>The sheet's print settings: held only.</summary>
    Public Class PrintSetting
        Public Property PaperKind As Integer
        Public Property Landscape As Boolean
        Public Property MarginLeft As Double
        Public Property MarginRight As Double
        Public Property MarginTop As Double
        Public Property MarginBottom As Double
        Public Property Header As String
        Public Property Footer As String
        Public Property PrintTitleRows As String
        Public Property FitToPagesWide As Integer
        Public Property FitToPagesTall As Integer
        Public Property MarginHeader As Double
        Public Property MarginFooter As Double
        Public Property CenterHorizontal As Boolean
        Public Property Zoom As Integer
    End Class

End Namespace
