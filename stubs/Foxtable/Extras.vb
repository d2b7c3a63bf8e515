' Stand-in of the host: print settings, configuration items and the other plain holders that the
' code sets and reads back; no host feature is rebuilt behind them.
Namespace Foxtable

    ''' <summary>A table's print settings: held, as the code sets them.</summary>
    Public Class PrintInfo
        Public Property PaperKind As Integer
        Public Property PaperWidth As Double
        Public Property PaperHeight As Double
        Public Property LandScape As Boolean
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property TopMargin As Double
        Public Property BottomMargin As Double
        Public Property AdjustFontSize As Boolean
        Public Property ExtendLastCol As Boolean
        Public Property FitIntoPage As Boolean
        Public Property OnlyPrintTitleOnFirstPage As Boolean
        Public Property OnlySelectedRows As Boolean
        Public Property PrintFixedCols As Boolean
        Public Property PrintHeader As Boolean
        Public Property PrintFooter As Boolean
        Public Property PrintTitle As Boolean
        Public Property Renumber As Boolean
        Public Property RepeatFixedRows As Boolean
        Public Property PageHeader As String
        Public Property PageFooter As String
        Public Property PageHeaderLine As Boolean
        Public Property PageFooterLine As Boolean
        Public Property Title As String
        Public Property SubTitle As String
        Public Property TitleFont As System.Drawing.Font
        Public Property SubtitleFont As System.Drawing.Font
        Public Property PageHeaderFont As System.Drawing.Font
        Public Property PageFooterFont As System.Drawing.Font
        Public Property SpaceAfterTitle As Double
        Public Property SpaceAfterSubtitle As Double
        Public Property SpaceAfterPagerHeader As Double
        Public Property SpaceBeforePagerFooter As Double
    End Class

    ''' <summary>A remote picture folder's account: held.</summary>
    Public Class FTPClient
        Public Property Host As String
        Public Property Account As String
        Public Property Password As String
        Public Property Port As Integer = 21
        Public Property TimeOut As Integer
        ''' <summary>The host's FTP manager window is not rebuilt: the request is recorded.</summary>
        Public Sub OpenManager()
            Syscmd.Log.Add("FTPClient.OpenManager")
        End Sub
    End Class

    ''' <summary>A program or document to start (help file, mail link).</summary>
    Public Class Process
        Public Property File As String
        Public Property Arguments As String
        Public Sub Start()
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(FileSystem.Map(File), Arguments) With {.UseShellExecute = True})
        End Sub
    End Class

End Namespace

Namespace Foxtable

    ''' <summary>What SaveExcel keeps of the grid: held.</summary>
    Public Class SaveExcelFlags
        Public Property CellStyle As Boolean
        Public Property MergedRanges As Boolean
        Public Property FixedCells As Boolean
    End Class

    Public Enum SystemEventTypeEnum
        AfterSelRangeChange
    End Enum

    Public Enum VisualStyleEnum
        Office2007Blue
        Office2007Black
        Office2007Silver
    End Enum

    ''' <summary>The host's own settings and its raising of system events into the ribbon part.</summary>
    Public Module HostSettings
        Public Property VisualStyle As VisualStyleEnum
        ''' <summary>Whether the grids mark modified cells: held.</summary>
        Public Property MarkModifedCell As Boolean
        Public Sub RaiseSystemEvent(ByVal t As Table, ByVal type As SystemEventTypeEnum)
            RibbonMenu.RibbonLoader.RaiseHost(type.ToString(), New TableEventArgs(t))
        End Sub
    End Module

End Namespace
