' Stand-in of the host: its built-in commands, plain: each records that it was asked (in Log)
' so the code runs; no host feature is rebuilt behind them.
Namespace Foxtable

    ''' <summary>
    ''' Every command here except Project.Exit only adds its name to Log and ignores its argument.
    ''' In Foxtable the same calls act on the project and the current table; for example,
    ''' Project.Save writes the project to disk and Edit.Copy copies the selected cells.
    ''' Project.Exit also ignores its force argument, but it does more than log: it asks
    ''' Host.CloseProject and ends the application when that returns True.
    ''' </summary>
    Public Class Syscmd
        ''' <summary>The commands carried out, in order ("Project.Save" …).</summary>
        Public Shared ReadOnly Log As New List(Of String)

        Public Class Column
            Public Shared Sub Freeze(Optional ByVal arg As Object = Nothing)
                Log.Add("Column.Freeze")
            End Sub
            Public Shared Sub Hide(Optional ByVal arg As Object = Nothing)
                Log.Add("Column.Hide")
            End Sub
            Public Shared Sub UnFreeze(Optional ByVal arg As Object = Nothing)
                Log.Add("Column.UnFreeze")
            End Sub
            Public Shared Sub UnHide(Optional ByVal arg As Object = Nothing)
                Log.Add("Column.UnHide")
            End Sub
        End Class
        Public Class Edit
            Public Shared Sub Copy(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Copy")
            End Sub
            Public Shared Sub Cut(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Cut")
            End Sub
            Public Shared Sub [Delete](Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Delete")
            End Sub
            Public Shared Sub Find(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Find")
            End Sub
            Public Shared Sub Paste(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Paste")
            End Sub
            Public Shared Sub Reject(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Reject")
            End Sub
            Public Shared Sub RepeatFill(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.RepeatFill")
            End Sub
            Public Shared Sub [Replace](Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Replace")
            End Sub
            Public Shared Sub SerialFill(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.SerialFill")
            End Sub
            Public Shared Sub Symbol(Optional ByVal arg As Object = Nothing)
                Log.Add("Edit.Symbol")
            End Sub
        End Class
        Public Class Filter
            Public Shared Sub [Like](Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Like")
            End Sub
            Public Shared Sub Advanced(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Advanced")
            End Sub
            Public Shared Sub Between(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Between")
            End Sub
            Public Shared Sub Contains(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Contains")
            End Sub
            Public Shared Sub EndsWith(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.EndsWith")
            End Sub
            Public Shared Sub Equal(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Equal")
            End Sub
            Public Shared Sub FilterBoolean(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.FilterBoolean")
            End Sub
            Public Shared Sub FilterByMonth(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.FilterByMonth")
            End Sub
            Public Shared Sub FilterByQuarter(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.FilterByQuarter")
            End Sub
            Public Shared Sub HideSameValues(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.HideSameValues")
            End Sub
            Public Shared Sub LessThan(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.LessThan")
            End Sub
            Public Shared Sub MoreThan(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.MoreThan")
            End Sub
            Public Shared Sub NotBetween(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotBetween")
            End Sub
            Public Shared Sub NotContains(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotContains")
            End Sub
            Public Shared Sub NotEndsWith(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotEndsWith")
            End Sub
            Public Shared Sub NotLessThan(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotLessThan")
            End Sub
            Public Shared Sub NotLike(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotLike")
            End Sub
            Public Shared Sub NotMoreThan(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotMoreThan")
            End Sub
            Public Shared Sub NotStartsWith(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.NotStartsWith")
            End Sub
            Public Shared Sub SameDay(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameDay")
            End Sub
            Public Shared Sub SameHour(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameHour")
            End Sub
            Public Shared Sub SameMinute(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameMinute")
            End Sub
            Public Shared Sub SameMonth(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameMonth")
            End Sub
            Public Shared Sub SameQuarter(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameQuarter")
            End Sub
            Public Shared Sub SameWeek(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameWeek")
            End Sub
            Public Shared Sub SameYear(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.SameYear")
            End Sub
            Public Shared Sub ShowRedundantValues(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.ShowRedundantValues")
            End Sub
            Public Shared Sub ShowSameValues(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.ShowSameValues")
            End Sub
            Public Shared Sub StartsWith(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.StartsWith")
            End Sub
            Public Shared Sub StateFilter(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.StateFilter")
            End Sub
            Public Shared Sub UnFilter(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.UnFilter")
            End Sub
            Public Shared Sub Unequal(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Unequal")
            End Sub
            Public Shared Sub Values(Optional ByVal arg As Object = Nothing)
                Log.Add("Filter.Values")
            End Sub
        End Class
        Public Class Project
            Public Shared Sub Compact(Optional ByVal arg As Object = Nothing)
                Log.Add("Project.Compact")
            End Sub
            Public Shared Sub [Exit](Optional ByVal force As Boolean = False)
                Log.Add("Project.Exit")
                If Host.CloseProject() Then System.Windows.Forms.Application.Exit()
            End Sub
            Public Shared Sub Save(Optional ByVal arg As Object = Nothing)
                Log.Add("Project.Save")
            End Sub
        End Class
        Public Class Row
            Public Shared Sub [Delete](Optional ByVal arg As Object = Nothing)
                Log.Add("Row.Delete")
            End Sub
            Public Shared Sub HideSelectedRows(Optional ByVal arg As Object = Nothing)
                Log.Add("Row.HideSelectedRows")
            End Sub
            Public Shared Sub HideUnSelectedRows(Optional ByVal arg As Object = Nothing)
                Log.Add("Row.HideUnSelectedRows")
            End Sub
        End Class
        Public Class Sort
            Public Shared Sub Ascending(Optional ByVal arg As Object = Nothing)
                Log.Add("Sort.Ascending")
            End Sub
            Public Shared Sub Descending(Optional ByVal arg As Object = Nothing)
                Log.Add("Sort.Descending")
            End Sub
            Public Shared Sub UnSort(Optional ByVal arg As Object = Nothing)
                Log.Add("Sort.UnSort")
            End Sub
        End Class
        Public Class Table
            Public Shared Sub NewSubtotalMode(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.NewSubtotalMode")
            End Sub
            Public Shared Sub ReSubtotal(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.ReSubtotal")
            End Sub
            Public Shared Sub Recyle(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.Recyle")
            End Sub
            Public Shared Sub SetMergeMode(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.SetMergeMode")
            End Sub
            Public Shared Sub SetSubtotalMode(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.SetSubtotalMode")
            End Sub
            Public Shared Sub ToggleMergeMode(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.ToggleMergeMode")
            End Sub
            Public Shared Sub ToggleSortAndFilter(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.ToggleSortAndFilter")
            End Sub
            Public Shared Sub ToggleSubtotalMode(Optional ByVal arg As Object = Nothing)
                Log.Add("Table.ToggleSubtotalMode")
            End Sub
        End Class
    End Class

    Public Enum StateFilterEnum
        All
        Added
        Modified
        Unchanged
        Locked
        UnLocked
    End Enum

End Namespace
