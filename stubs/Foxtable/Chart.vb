' Stand-in of the host: the chart control's series, a plain object holding what the code sets.
Namespace Foxtable.WinForm

    Public Class ChartSeries
        Public Property Text As String
    End Class

End Namespace
