' Stand-in of the host: the rows it kept for its own tables, a grid cell's button, the table an
' editable fill saves to, and a tree built from a table named.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Foxtable

    Partial Public Class DataModel
        ''' <summary>Adds the rows a data file of the project holds (Tables.ini: Data=file): one row a line,
        ''' the values in column order separated by tabs; lines starting with # are notes.</summary>
        Friend Shared Sub LoadRows(ByVal dt As DataTable, ByVal file As String)
            If file = "" Then Return
            For Each line As String In System.IO.File.ReadAllLines(Path.Combine(FileSystem.Map(ProjectPath), file))
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim r As System.Data.DataRow = dt.Base.NewRow()
                Dim v() As String = line.Split(ControlChars.Tab)
                For i As Integer = 0 To Math.Min(v.Length, dt.Base.Columns.Count) - 1
                    r(i) = DataRow.ToColumn(dt.Base.Columns(i), v(i))
                Next
                dt.Base.Rows.Add(r)
            Next
        End Sub
    End Class

    Partial Public Class Table
        ''' <summary>A click on the button of a cell (a column whose ComboList is "..."): the table becomes the
        ''' current table and the cell the current one, then CellButtonClick is raised.</summary>
        Public Sub PressCellButton(ByVal row As Integer, ByVal col As String)
            CurrentTable = Me
            Position = row
            ColSel = Cols.IndexOf(col)
            DataTable.RaiseEvent_("CellButtonClick", New RowColEventArgs(Me, Rows(row), Cols(col)))
        End Sub

        ''' <summary>An editable fill with all the columns of one table of a data source saves its changes back
        ''' to that table.</summary>
    End Class

End Namespace

Namespace Foxtable.WinForm

    Partial Public Class TreeView
        ''' <summary>BuildTree over a data table given by its name.</summary>
        Public Sub BuildTree(ByVal tableName As String, ByVal levels As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "")
            BuildTree(CObj(DataTables(tableName)), levels, filter, sort)
        End Sub
    End Class

End Namespace

Namespace Foxtable

    ''' <summary>A link of a topic bar (TopicBar.ClickLink): its name tells which one.</summary>
    Public Class TopicLink
        Public Property Name As String
        Public Property Text As String
    End Class

End Namespace
