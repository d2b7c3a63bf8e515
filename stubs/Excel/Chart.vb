' Stand-in of Excel automation (Microsoft.Office.Interop.Excel): embedded charts. Plain objects that
' hold what the code sets (type, source, series, axes, titles, fonts, borders, fills); no chart is
' drawn and none is written into the .xls file.
Imports System
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>The charts embedded in a worksheet, 1-based in the order they were added.</summary>
    Public Class ChartObjects
        Private ReadOnly ws As Worksheet
        Private ReadOnly list As New List(Of ChartObject)

        Friend Sub New(ByVal ws As Worksheet)
            Me.ws = ws
        End Sub

        ''' <summary>A new embedded chart at Left/Top with the given size, all in points.</summary>
        Public Function Add(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As ChartObject
            Dim o As New ChartObject(ws, Left, Top, Width, Height)
            list.Add(o)
            Return o
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As ChartObject
            Get
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > list.Count Then Throw New System.Runtime.InteropServices.COMException("ChartObjects: no object " & i)
                Return list(i - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
    End Class

    Public Class ChartObject
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public Property Shadow As Boolean
        Public Property RoundedCorners As Boolean
        Public ReadOnly Property Chart As Chart

        Friend Sub New(ByVal ws As Worksheet, ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double)
            Me.Left = left : Me.Top = top : Me.Width = width : Me.Height = height
            Chart = New Chart(ws)
        End Sub
    End Class

    Public Class Chart
        Private ReadOnly ws As Worksheet
        Private ReadOnly seriesList As New List(Of Series)
        Private ReadOnly axisMap As New Dictionary(Of String, Axis)
        Private ReadOnly groups As New Dictionary(Of XlAxisGroup, ChartGroup)

        ''' <summary>An XlChartType code (51 clustered column, 4 line, 5 pie, 1 area …).</summary>
        Public Property ChartType As Integer = 51
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public Property HasDataTable As Boolean
        Public ReadOnly Property ChartArea As New ChartArea()
        Public ReadOnly Property PlotArea As New PlotArea()
        Public ReadOnly Property Legend As New Legend()
        Public ReadOnly Property ChartTitle As New ChartTitle()

        ''' <summary>The range last given to SetSourceData, and how it was plotted.</summary>
        Public ReadOnly Property SourceData As Range
        Public ReadOnly Property PlotBy As XlRowCol

        Friend Sub New(ByVal ws As Worksheet)
            Me.ws = ws
        End Sub

        ''' <summary>Takes the chart's data from Source: one series per column (xlColumns) or per row
        ''' (xlRows). Without PlotBy, the longer side runs along each series, as Excel picks.</summary>
        Public Sub SetSourceData(ByVal Source As Range, Optional ByVal PlotBy As Object = Nothing)
            Dim cols As Integer = Source.Lines(True), rows As Integer = Source.Lines(False)
            If PlotBy Is Nothing Then
                _PlotBy = If(rows >= cols, XlRowCol.xlColumns, XlRowCol.xlRows)
            Else
                _PlotBy = CType(CInt(PlotBy), XlRowCol)
            End If
            _SourceData = Source
            seriesList.Clear()
            For i As Integer = 1 To If(_PlotBy = XlRowCol.xlColumns, cols, rows)
                seriesList.Add(New Series(Me, "Series" & i))
            Next
        End Sub

        ''' <summary>Series Index (1-based) of the chart.</summary>
        Public Function SeriesCollection(ByVal Index As Object) As Series
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > seriesList.Count Then Throw New System.Runtime.InteropServices.COMException("SeriesCollection: no series " & i)
            Return seriesList(i - 1)
        End Function

        ''' <summary>The category or value axis of the primary or secondary axis group.</summary>
        Public Function Axes(ByVal [Type] As Object, Optional ByVal AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Axis
            Dim key As String = CInt([Type]) & "|" & CInt(AxisGroup)
            Dim a As Axis = Nothing
            If Not axisMap.TryGetValue(key, a) Then
                a = New Axis()
                axisMap(key) = a
            End If
            Return a
        End Function

        Friend Function Group(ByVal axisGroup As XlAxisGroup) As ChartGroup
            Dim g As ChartGroup = Nothing
            If Not groups.TryGetValue(axisGroup, g) Then
                g = New ChartGroup()
                groups(axisGroup) = g
            End If
            Return g
        End Function
    End Class

    ''' <summary>The series of a chart that share one axis group.</summary>
    Public Class ChartGroup
        Public Property SplitValue As Object
        Public Property VaryByCategories As Boolean

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>Not an Excel type: what the formatted parts of a chart share (font, border, interior,
    ''' fill).</summary>
    Public MustInherit Class ChartElement
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Interior As New Interior()
        Public ReadOnly Property Fill As New ChartFillFormat()
    End Class

    Public Class ChartArea
        Inherits ChartElement

        Friend Sub New()
        End Sub
    End Class

    Public Class PlotArea
        Inherits ChartElement

        Friend Sub New()
        End Sub
    End Class

    Public Class Legend
        Inherits ChartElement
        Public Property Position As XlLegendPosition = XlLegendPosition.xlLegendPositionRight

        Friend Sub New()
        End Sub
    End Class

    Public Class ChartTitle
        Inherits ChartElement
        Public Property Text As String = ""

        Friend Sub New()
        End Sub
    End Class

    Public Class Series
        Inherits ChartElement
        Private ReadOnly owner As Chart
        Private ownType As Integer?

        Public Property Name As String
        ''' <summary>The category labels: here the R1C1 reference text the code gives.</summary>
        Public Property XValues As Object
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary
        Public Property HasDataLabels As Boolean
        Public ReadOnly Property DataLabels As New DataLabels()

        Friend Sub New(ByVal owner As Chart, ByVal name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        ''' <summary>The series' own XlChartType code; the chart's until one is set.</summary>
        Public Property ChartType As Integer
            Get
                Return If(ownType, owner.ChartType)
            End Get
            Set(ByVal value As Integer)
                ownType = value
            End Set
        End Property

        ''' <summary>The chart group the series belongs to (by its axis group).</summary>
        Public ReadOnly Property Parent As ChartGroup
            Get
                Return owner.Group(AxisGroup)
            End Get
        End Property

        ''' <summary>Turns the data labels on, with the label contents given.</summary>
        Public Sub ApplyDataLabels(Optional ByVal [Type] As XlDataLabelsType = XlDataLabelsType.xlDataLabelsShowValue,
                                   Optional ByVal LegendKey As Object = Nothing, Optional ByVal AutoText As Object = Nothing,
                                   Optional ByVal HasLeaderLines As Object = Nothing, Optional ByVal ShowSeriesName As Object = Nothing,
                                   Optional ByVal ShowCategoryName As Object = Nothing, Optional ByVal ShowValue As Object = Nothing,
                                   Optional ByVal ShowPercentage As Object = Nothing)
            HasDataLabels = True
            DataLabels.ShowCategoryName = ShowCategoryName IsNot Nothing AndAlso CBool(ShowCategoryName)
            DataLabels.ShowValue = If(ShowValue Is Nothing, [Type] = XlDataLabelsType.xlDataLabelsShowValue, CBool(ShowValue))
            DataLabels.ShowPercentage = ShowPercentage IsNot Nothing AndAlso CBool(ShowPercentage)
        End Sub
    End Class

    Public Class DataLabels
        Inherits ChartElement
        Public Property ShowCategoryName As Boolean
        Public Property ShowValue As Boolean
        Public Property ShowPercentage As Boolean
        Public Property NumberFormat As String = "General"

        Friend Sub New()
        End Sub

        ''' <summary>The number format in the user's language: here the same as NumberFormat.</summary>
        Public Property NumberFormatLocal As String
            Get
                Return NumberFormat
            End Get
            Set(ByVal value As String)
                NumberFormat = value
            End Set
        End Property
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public Property HasMajorGridlines As Boolean
        Public Property HasMinorGridlines As Boolean
        Public ReadOnly Property AxisTitle As New AxisTitle()
        Public ReadOnly Property TickLabels As New TickLabels()

        Friend Sub New()
        End Sub
    End Class

    Public Class AxisTitle
        Public Property Text As String = ""

        Friend Sub New()
        End Sub
    End Class

    Public Class TickLabels
        Public Property NumberFormat As String = "General"

        Friend Sub New()
        End Sub
    End Class

    ' Formats of chart parts. Colour indexes refer to the workbook's Colors; -4105 is automatic,
    ' -4142 none.

    Public Class Font
        Public Property Name As String = "Arial"
        Public Property Size As Double = 10
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property ColorIndex As Integer = -4105

        Friend Sub New()
        End Sub
    End Class

    Public Class Border
        ''' <summary>1 continuous … -4142 none.</summary>
        Public Property LineStyle As Integer = 1
        Public Property Weight As Integer = 2
        Public Property ColorIndex As Integer = -4105

        Friend Sub New()
        End Sub
    End Class

    Public Class Interior
        Public Property ColorIndex As Integer = -4105

        Friend Sub New()
        End Sub
    End Class

    Public Class ChartFillFormat
        Public Property Visible As Boolean
        Public ReadOnly Property ForeColor As New ChartColorFormat()
        Public ReadOnly Property GradientStyle As Integer
        Public ReadOnly Property GradientVariant As Integer
        Public ReadOnly Property GradientDegree As Single
        Public ReadOnly Property PresetTexture As Integer
        ''' <summary>The picture file last given to UserPicture.</summary>
        Public ReadOnly Property PictureFile As String

        Friend Sub New()
        End Sub

        Public Sub OneColorGradient(ByVal Style As Integer, ByVal [Variant] As Integer, ByVal Degree As Single)
            _GradientStyle = Style : _GradientVariant = [Variant] : _GradientDegree = Degree
        End Sub

        Public Sub PresetTextured(ByVal PresetTexture As Integer)
            _PresetTexture = PresetTexture
        End Sub

        Public Sub UserPicture(ByVal PictureFile As String)
            _PictureFile = PictureFile
        End Sub
    End Class

    Public Class ChartColorFormat
        Public Property SchemeColor As Integer

        Friend Sub New()
        End Sub
    End Class

End Namespace
