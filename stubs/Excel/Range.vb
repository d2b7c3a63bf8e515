' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): a range of cells of a worksheet, in
' A1 addressing (one or more rectangular areas). Value, Merge and VerticalAlignment read and write
' the NPOI sheet for real, so a saved .xls holds them.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        ''' <summary>The size of an .xls sheet.</summary>
        Friend Const MaxRows As Integer = 65536
        Friend Const MaxCols As Integer = 256

        Private ReadOnly ws As Worksheet
        Private ReadOnly areas As Area()
        ''' <summary>True for a range got from Rows: Item(n) is then its n-th row.</summary>
        Private ReadOnly rowWise As Boolean

        Friend Sub New(ByVal ws As Worksheet, ByVal rowWise As Boolean, ByVal ParamArray areas As Area())
            Me.ws = ws
            Me.rowWise = rowWise
            Me.areas = areas
        End Sub

        Friend Function Bounds() As Area
            Return Area.Bounds(areas)
        End Function

        ''' <summary>Cells(row, column) relative to the range's top-left cell; with one index, the n-th
        ''' row of a Rows range, or the n-th cell (row by row) of any other range.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Get
                Dim a As Area = areas(0)
                Dim i As Integer = CInt(RowIndex)
                If ColumnIndex IsNot Nothing Then
                    Dim r As Integer = a.R1 + i - 1, c As Integer = a.C1 + CInt(ColumnIndex) - 1
                    Return New Range(ws, False, New Area(r, c, r, c))
                End If
                If rowWise Then
                    Dim r As Integer = a.R1 + i - 1
                    Return New Range(ws, False, New Area(r, a.C1, r, a.C2))
                End If
                Dim width As Integer = a.C2 - a.C1 + 1
                Dim rr As Integer = a.R1 + (i - 1) \ width, cc As Integer = a.C1 + (i - 1) Mod width
                Return New Range(ws, False, New Area(rr, cc, rr, cc))
            End Get
        End Property

        ''' <summary>One cell's value (Nothing when empty), or a 1-based 2-D array for more cells. Setting
        ''' writes every cell of the range (a 2-D array cell by cell).</summary>
        Public Property Value As Object
            Get
                Dim a As Area = areas(0)
                If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Return ws.GetValue(a.R1, a.C1)
                Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {a.R2 - a.R1 + 1, a.C2 - a.C1 + 1}, New Integer() {1, 1})
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        arr.SetValue(ws.GetValue(r, c), r - a.R1 + 1, c - a.C1 + 1)
                    Next
                Next
                Return arr
            End Get
            Set(ByVal value As Object)
                Dim arr As Array = TryCast(value, Array)
                If arr IsNot Nothing AndAlso arr.Rank <> 2 Then arr = Nothing
                For Each a In areas
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            If arr Is Nothing Then
                                ws.SetValue(r, c, value)
                            Else
                                Dim i As Integer = arr.GetLowerBound(0) + r - a.R1, j As Integer = arr.GetLowerBound(1) + c - a.C1
                                ws.SetValue(r, c, If(i <= arr.GetUpperBound(0) AndAlso j <= arr.GetUpperBound(1), arr.GetValue(i, j), Nothing))
                            End If
                        Next
                    Next
                Next
            End Set
        End Property

        ''' <summary>Merges each area into one cell. As Excel does, only the upper-left-most value is kept
        ''' (moved to the top-left cell) and the other cells are emptied; merged areas that overlap are
        ''' taken into the new one.</summary>
        Public Sub Merge()
            Dim sheet As ISheet = ws.Sheet
            For Each a0 In areas
                Dim a As New Area(a0.R1, a0.C1, a0.R2, a0.C2)
                Dim grown As Boolean = True
                While grown
                    grown = False
                    For i As Integer = sheet.NumMergedRegions - 1 To 0 Step -1
                        Dim m As CellRangeAddress = sheet.GetMergedRegion(i)
                        Dim b As New Area(m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1)
                        If b.R1 <= a.R2 AndAlso b.R2 >= a.R1 AndAlso b.C1 <= a.C2 AndAlso b.C2 >= a.C1 Then
                            a = Area.Bounds({a, b})
                            sheet.RemoveMergedRegion(i)
                            grown = True
                        End If
                    Next
                End While
                If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Continue For

                Dim kept As Object = Nothing
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        Dim v As Object = ws.GetValue(r, c)
                        If kept Is Nothing AndAlso v IsNot Nothing AndAlso Not (TypeOf v Is String AndAlso CStr(v) = "") Then
                            kept = v
                        End If
                        If r <> a.R1 OrElse c <> a.C1 Then ws.SetValue(r, c, Nothing)
                    Next
                Next
                If kept IsNot Nothing Then ws.SetValue(a.R1, a.C1, kept)
                sheet.AddMergedRegion(New CellRangeAddress(a.R1 - 1, a.R2 - 1, a.C1 - 1, a.C2 - 1))
            Next
        End Sub

        ''' <summary>The vertical alignment of the cells (xlCenter, xlTop, xlBottom …), written into
        ''' their cell styles.</summary>
        Public Property VerticalAlignment As Object
            Get
                Dim cell As ICell = ws.Sheet.GetRow(areas(0).R1 - 1)?.GetCell(areas(0).C1 - 1)
                Dim v As VerticalAlignment = If(cell Is Nothing, NPOI.SS.UserModel.VerticalAlignment.Bottom, cell.CellStyle.VerticalAlignment)
                For Each p In alignments
                    If p.Value = v Then Return p.Key
                Next
                Return -4107
            End Get
            Set(ByVal value As Object)
                Dim v As VerticalAlignment
                If Not alignments.TryGetValue(CInt(value), v) Then Throw New System.Runtime.InteropServices.COMException("VerticalAlignment: not an alignment: " & CStr(value))
                For Each a In areas
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            Dim cell As ICell = ws.GetCell(r, c)
                            If cell.CellStyle.VerticalAlignment <> v Then
                                cell.CellStyle = ws.Book.DerivedStyle(cell.CellStyle, "v" & CInt(v), Sub(s) s.VerticalAlignment = v)
                            End If
                        Next
                    Next
                Next
            End Set
        End Property

        ' Excel's alignment constants: xlTop, xlCenter, xlBottom, xlJustify, xlDistributed.
        Private Shared ReadOnly alignments As New Dictionary(Of Integer, VerticalAlignment) From {
            {-4160, NPOI.SS.UserModel.VerticalAlignment.Top},
            {-4108, NPOI.SS.UserModel.VerticalAlignment.Center},
            {-4107, NPOI.SS.UserModel.VerticalAlignment.Bottom},
            {-4130, NPOI.SS.UserModel.VerticalAlignment.Justify},
            {-4117, NPOI.SS.UserModel.VerticalAlignment.Distributed}}

        ''' <summary>Distance in points from the left edge of column A to the range.</summary>
        Public ReadOnly Property Left As Double
            Get
                Dim x As Double = 0
                For c As Integer = 0 To areas(0).C1 - 2
                    x += ws.Sheet.GetColumnWidthInPixels(c) * 0.75
                Next
                Return x
            End Get
        End Property

        ''' <summary>Distance in points from the top edge of row 1 to the range.</summary>
        Public ReadOnly Property Top As Double
            Get
                Dim y As Double = 0
                For r As Integer = 0 To areas(0).R1 - 2
                    Dim row As IRow = ws.Sheet.GetRow(r)
                    y += If(row Is Nothing, ws.Sheet.DefaultRowHeightInPoints, row.HeightInPoints)
                Next
                Return y
            End Get
        End Property

        ''' <summary>Absolute A1 address: "$A$1", "$B$2:$C$5", "$1:$1" for whole rows, "$A:$A" for whole
        ''' columns, areas joined by ",".</summary>
        Public ReadOnly Property Address As String
            Get
                Dim sb As New StringBuilder()
                For Each a In areas
                    If sb.Length > 0 Then sb.Append(",")
                    If a.C1 = 1 AndAlso a.C2 = MaxCols Then
                        sb.Append("$" & a.R1 & ":$" & a.R2)
                    ElseIf a.R1 = 1 AndAlso a.R2 = MaxRows Then
                        sb.Append("$" & Area.ColumnName(a.C1) & ":$" & Area.ColumnName(a.C2))
                    Else
                        sb.Append("$" & Area.ColumnName(a.C1) & "$" & a.R1)
                        If a.R1 <> a.R2 OrElse a.C1 <> a.C2 Then sb.Append(":$" & Area.ColumnName(a.C2) & "$" & a.R2)
                    End If
                Next
                Return sb.ToString()
            End Get
        End Property

        ''' <summary>For charts: the columns (or rows) the range covers, each counted once.</summary>
        Friend Function Lines(ByVal byColumns As Boolean) As Integer
            Dim seen As New HashSet(Of Integer)
            For Each a In areas
                If byColumns Then
                    For c As Integer = a.C1 To a.C2 : seen.Add(c) : Next
                Else
                    For r As Integer = a.R1 To a.R2 : seen.Add(r) : Next
                End If
            Next
            Return seen.Count
        End Function
    End Class

    ''' <summary>One rectangle of cells, rows and columns 1-based and inclusive.</summary>
    Friend Class Area
        Public ReadOnly R1, C1, R2, C2 As Integer

        Public Sub New(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            If r1 < 1 OrElse c1 < 1 OrElse r2 > Range.MaxRows OrElse c2 > Range.MaxCols Then
                Throw New System.Runtime.InteropServices.COMException("Range: outside the sheet")
            End If
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub

        Public Shared Function Bounds(ByVal list As IEnumerable(Of Area)) As Area
            Dim r1 As Integer = Integer.MaxValue, c1 As Integer = Integer.MaxValue, r2 As Integer = 0, c2 As Integer = 0
            For Each a In list
                r1 = Math.Min(r1, a.R1) : c1 = Math.Min(c1, a.C1)
                r2 = Math.Max(r2, a.R2) : c2 = Math.Max(c2, a.C2)
            Next
            Return New Area(r1, c1, r2, c2)
        End Function

        ''' <summary>"A1", "$A$1", "B2:C5", "A:B", "1:3", several joined by ",".</summary>
        Public Shared Function ParseList(ByVal text As String) As List(Of Area)
            Dim result As New List(Of Area)
            For Each part In text.Split(","c)
                Dim ends As String() = part.Trim().Split(":"c)
                If ends.Length > 2 Then Throw Bad(text)
                Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
                ParseRef(ends(0), r1, c1, text)
                If ends.Length = 2 Then ParseRef(ends(1), r2, c2, text) Else r2 = r1 : c2 = c1
                If (r1 = 0) <> (r2 = 0) OrElse (c1 = 0) <> (c2 = 0) Then Throw Bad(text)
                If r1 = 0 Then r1 = 1 : r2 = Range.MaxRows
                If c1 = 0 Then c1 = 1 : c2 = Range.MaxCols
                result.Add(New Area(r1, c1, r2, c2))
            Next
            Return result
        End Function

        ''' <summary>One end of a reference: row or column is 0 where the reference leaves it out.</summary>
        Private Shared Sub ParseRef(ByVal s As String, ByRef row As Integer, ByRef col As Integer, ByVal text As String)
            s = s.Replace("$", "").Trim().ToUpperInvariant()
            Dim i As Integer = 0
            col = 0 : row = 0
            While i < s.Length AndAlso s(i) >= "A"c AndAlso s(i) <= "Z"c
                col = col * 26 + (AscW(s(i)) - 64)
                i += 1
            End While
            If i < s.Length AndAlso (Not Integer.TryParse(s.Substring(i), row) OrElse row < 1) Then Throw Bad(text)
            If col = 0 AndAlso row = 0 Then Throw Bad(text)
        End Sub

        Private Shared Function Bad(ByVal text As String) As Exception
            Return New System.Runtime.InteropServices.COMException("Range: not an A1 reference: " & text)
        End Function

        Public Shared Function ColumnName(ByVal c As Integer) As String
            Dim s As String = ""
            While c > 0
                s = ChrW(65 + (c - 1) Mod 26) & s
                c = (c - 1) \ 26
            End While
            Return s
        End Function
    End Class

End Namespace
