' Stand-in of the host: what the tools program (part 014) calls beyond the main program: a tree
' built from a data table, a table filled for editing saved back to the table it reads, SQL
' Server reading a workbook itself (SELECT … INTO … FROM OPENROWSET) and "+" between two columns.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable.WinForm

    Partial Public Class TreeView
        ''' <summary>One level a column ("区域", "媒体名称"), from the rows of a data table the filter finds;
        ''' a node's Name is its value. A tree whose AfterCheckNode is handled shows check boxes.</summary>
        Public Sub BuildDataTree(ByVal dt As DataTable, ByVal filter As String, ByVal ParamArray levels() As String)
            CheckBoxes = Handlers.Any(Function(h) h.StartsWith("AfterCheckNode_", StringComparison.OrdinalIgnoreCase))
            BuildTree(dt, String.Join("|", levels), filter)
        End Sub
    End Class

End Namespace

Namespace Foxtable

    Partial Public Class SqlLayer

        ''' <summary>"SELECT cols INTO table FROM OPENROWSET('…', '…;DATABASE=file', [Sheet$])", which SQL
        ''' Server runs by reading the workbook itself: the sheet's columns are laid into a new table.</summary>
        Friend Shared Function SelectIntoFromWorkbook(ByVal name As String, ByVal sql As String) As Boolean
            Dim m As Match = Regex.Match(sql, "^\s*select\s+(.+?)\s+into\s+\[?([^\s\]]+)\]?\s+from\s+OPENROWSET\(\s*'[^']*'\s*,\s*'((?:[^']|'')*)'\s*,\s*\[?([^\]]+?)\]?\s*\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return False
            Dim file As String = Regex.Match(m.Groups(3).Value.Replace("''", "'"), "DATABASE=(.*)$", RegexOptions.IgnoreCase).Groups(1).Value
            Dim sheet As System.Data.DataTable = Workbook.ReadSheets(file).Single(Function(t) String.Equals(t.TableName, m.Groups(4).Value, StringComparison.OrdinalIgnoreCase))
            Dim cols() As String = m.Groups(1).Value.Split(","c).Select(Function(c) c.Trim().Trim("["c, "]"c)).ToArray()
            Copy(Connect(name, sql), sheet.DefaultView.ToTable(False, cols), m.Groups(2).Value)
            Return True
        End Function
    End Class

    ''' <summary>T-SQL's "+" between two columns: the texts joined when both are text, else the numbers added.</summary>
    <SqliteFunction(Name:="PLUS", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class PlusFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is Nothing OrElse args(0) Is DBNull.Value OrElse args(1) Is Nothing OrElse args(1) Is DBNull.Value Then Return DBNull.Value
            If TypeOf args(0) Is String AndAlso TypeOf args(1) Is String Then Return CStr(args(0)) & CStr(args(1))
            If TypeOf args(0) Is Long AndAlso TypeOf args(1) Is Long Then Return CLng(args(0)) + CLng(args(1))
            Return Val(args(0)) + Val(args(1))
        End Function
    End Class

End Namespace
