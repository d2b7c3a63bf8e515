' Stand-in of the host: what the query, statistics and report forms need of it beyond the other files.
' The SQL layer's GROUP BY … WITH ROLLUP (the customer-flow statistics) as SQLite has no ROLLUP.
Imports System.Text.RegularExpressions

Namespace Foxtable

    Partial Public Class SqlLayer

        ''' <summary>Each "SELECT … GROUP BY a, b WITH ROLLUP" becomes the union of its groupings (a, b), (a) and
        ''' the grand total, grouping(x) reading 1 where x is rolled up.</summary>
        Friend Shared Function Rollup(ByVal sql As String) As String
            Dim s As String = sql
            Dim m As Match = Regex.Match(s, "\bgroup\s+by\s+([^()]+?)\s+with\s+rollup\b", RegexOptions.IgnoreCase)
            While m.Success
                ' The select the clause ends: from the "(" that opens it (or the start) to its ")" (or the end).
                Dim start As Integer = 0, depth As Integer = 0
                For i As Integer = m.Index - 1 To 0 Step -1
                    If s(i) = ")"c Then depth += 1
                    If s(i) = "("c Then
                        If depth = 0 Then start = i + 1 : Exit For
                        depth -= 1
                    End If
                Next
                Dim [end] As Integer = s.Length
                depth = 0
                For i As Integer = m.Index + m.Length To s.Length - 1
                    If s(i) = "("c Then depth += 1
                    If s(i) = ")"c Then
                        If depth = 0 Then [end] = i : Exit For
                        depth -= 1
                    End If
                Next
                Dim cols() As String = m.Groups(1).Value.Split(","c).Select(Function(c) c.Trim()).ToArray()
                Dim head As String = s.Substring(start, m.Index - start)
                Dim tail As String = s.Substring(m.Index + m.Length, [end] - m.Index - m.Length)
                Dim parts As New List(Of String)
                For n As Integer = cols.Length To 0 Step -1
                    Dim kept As Integer = n
                    Dim part As String = Regex.Replace(head, "\bgrouping\(\s*([^()]+?)\s*\)", Function(g) If(Array.IndexOf(cols, g.Groups(1).Value) < kept, "0", "1"), RegexOptions.IgnoreCase)
                    parts.Add(part & If(n > 0, "group by " & String.Join(",", cols.Take(n)), "") & tail)
                Next
                s = s.Substring(0, start) & String.Join(" union all ", parts) & s.Substring([end])
                m = Regex.Match(s, "\bgroup\s+by\s+([^()]+?)\s+with\s+rollup\b", RegexOptions.IgnoreCase)
            End While
            Return s
        End Function

    End Class

End Namespace

Namespace Foxtable.WinForm

    ''' <summary>What 图系 sets on a series of the output's charts.</summary>
    Partial Public Class ChartSeries
        Public Property MarkColor As System.Drawing.Color
        Public Property FillColor As System.Drawing.Color
        Public Property DataLabelForeColor As System.Drawing.Color
        Public Property DataLabelConnected As Boolean
        Public Property LineThickNess As Integer
        Public Property Offset As Integer
    End Class

End Namespace
