' Stand-in of the host: reading .xls workbooks (through NPOI) for Jet connections and imports.
Imports System.IO
Imports Mono.Data.Sqlite
Imports NPOI.SS.UserModel

Namespace Foxtable

    Public Class Workbook
        ''' <summary>Each sheet of a workbook as a table: the first row names the columns.</summary>
        Public Shared Function ReadSheets(ByVal file As String) As List(Of System.Data.DataTable)
            Dim result As New List(Of System.Data.DataTable)
            Using fs As New FileStream(FileSystem.Map(file), FileMode.Open, FileAccess.Read)
                Dim book As IWorkbook = WorkbookFactory.Create(fs)
                For i As Integer = 0 To book.NumberOfSheets - 1
                    Dim sheet As ISheet = book.GetSheetAt(i)
                    Dim t As New System.Data.DataTable(sheet.SheetName & "$")
                    Dim head As IRow = sheet.GetRow(sheet.FirstRowNum)
                    If head IsNot Nothing Then
                        For c As Integer = 0 To head.LastCellNum - 1
                            Dim name As String = If(head.GetCell(c)?.ToString(), "")
                            If name = "" OrElse t.Columns.Contains(name) Then name = "F" & (c + 1)
                            t.Columns.Add(name, ColumnType(sheet, c))
                        Next
                        For r As Integer = sheet.FirstRowNum + 1 To sheet.LastRowNum
                            Dim row As IRow = sheet.GetRow(r)
                            If row Is Nothing Then Continue For
                            Dim dr As System.Data.DataRow = t.NewRow()
                            For c As Integer = 0 To t.Columns.Count - 1
                                Dim v As Object = CellValue(row.GetCell(c))
                                If v IsNot Nothing Then dr(c) = If(t.Columns(c).DataType Is GetType(String), CStr(v), v)
                            Next
                            t.Rows.Add(dr)
                        Next
                    End If
                    result.Add(t)
                Next
            End Using
            Return result
        End Function

        ''' <summary>Double where every value of the column is a number, else String.</summary>
        Private Shared Function ColumnType(ByVal sheet As ISheet, ByVal c As Integer) As Type
            Dim any As Boolean = False
            For r As Integer = sheet.FirstRowNum + 1 To sheet.LastRowNum
                Dim cell As ICell = sheet.GetRow(r)?.GetCell(c)
                Dim v As Object = CellValue(cell)
                If v Is Nothing Then Continue For
                ' This stub makes the whole column text if any cell is not a number, dates and
                ' Booleans included, and it scans every row. Jet instead guesses each column's
                ' type from the first eight rows by the majority type and gives a date column
                ' DateTime.
                If Not TypeOf v Is Double Then Return GetType(String)
                any = True
            Next
            Return If(any, GetType(Double), GetType(String))
        End Function

        Public Shared Function CellValue(ByVal cell As ICell) As Object
            If cell Is Nothing Then Return Nothing
            Dim type As CellType = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
            Select Case type
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                    Return cell.NumericCellValue
                Case CellType.String
                    Return If(cell.StringCellValue = "", Nothing, cell.StringCellValue)
                Case CellType.Boolean
                    Return cell.BooleanCellValue
            End Select
            Return Nothing
        End Function

        ''' <summary>An in-memory database holding each sheet as table "Sheet$".</summary>
        Public Shared Function ToSqlite(ByVal file As String) As SqliteConnection
            Dim db As New SqliteConnection("Data Source=:memory:")
            db.Open()
            For Each t In ReadSheets(file)
                SqlLayer.Copy(db, t, t.TableName)
            Next
            Return db
        End Function
    End Class

End Namespace
