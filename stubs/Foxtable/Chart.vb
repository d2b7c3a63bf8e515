' Stand-in of the host: the chart control and its series, plain objects holding the series the
' code builds; GetImage draws them as simple bars so they can be placed in a workbook.
Imports System.Drawing
Imports SWF = System.Windows.Forms

Namespace Foxtable

    ''' <summary>
    ''' Holds the chart's settings and series as plain properties, most of which GetImage never
    ''' reads: the type, axes, legend and labels are stored but not drawn. GetImage lays every point
    ''' of SeriesList and then SeriesList2 as one row of equal-width bars, scaled to the largest Y
    ''' value. HitBar maps an x coordinate back to a series and point using the same bar width, so
    ''' the two must change together.
    ''' </summary>
    Public Enum ChartTypeEnum
        Bar
        Column
        Line
        Pie
        XYPlot
        Area
    End Enum

    Public Enum CompassEnum
        North
        South
        East
        West
    End Enum

    Public Enum LabelCompassEnum
        Center
        North
        South
        East
        West
    End Enum

    Public Enum FitTypeEnum
        Segment
        Smooth
        Bezier
    End Enum

    Public Enum MarkShapeEnum
        None
        Circle
        Cross
        Diamond
        HLine
        VLine
        Rect
        Star
        Triangle
        InvertedTr
        XCross
        Dot
        HollowDiamond
        HollowInvertedTr
        HollowRect
        HollowTriangle
    End Enum

    Public Enum DateTimeFormatEnum
        [Date]
        Custom
    End Enum

End Namespace

Namespace Foxtable.WinForm

    Partial Public Class ChartSeries
        Public Property Text As String
        Public Property DataLabelText As String
        Public Property DataLabelCompass As LabelCompassEnum
        Public Property DataLabelVisible As Boolean
        Public Property FitType As FitTypeEnum
        Public Property MarkShape As MarkShapeEnum
        Public Property Color As Color
        Public Property LineWidth As Integer = 1
        ''' <summary>The points' X and Y values (X(i), Y(i)), or the data fields they are bound to (X.DataField).</summary>
        Public ReadOnly Property X As New SeriesValues
        Public ReadOnly Property Y As New SeriesValues
        ''' <summary>The number of points; setting it sizes X and Y.</summary>
        Public Property Length As Integer
            Get
                Return Y.Values.Count
            End Get
            Set(ByVal v As Integer)
                X.Resize(v)
                Y.Resize(v)
            End Set
        End Property
    End Class

    Public Class SeriesValues
        Public ReadOnly Values As New List(Of Object)
        Public Property DataField As String
        Public Property DataType As Type
        Default Public Property Item(ByVal i As Integer) As Object
            Get
                Return Values(i)
            End Get
            Set(ByVal v As Object)
                Values(i) = v
            End Set
        End Property
        Friend Sub Resize(ByVal n As Integer)
            While Values.Count < n
                Values.Add(Nothing)
            End While
            If Values.Count > n Then Values.RemoveRange(n, Values.Count - n)
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits List(Of ChartSeries)
        Public Overloads Function Add() As ChartSeries
            Dim s As New ChartSeries
            MyBase.Add(s)
            Return s
        End Function
    End Class

    Public Class ChartAxis
        Public Property Text As String
        Public Property AnnoRotation As Integer
        Public Property AnnoWithLabels As Boolean
        Public Property AnnoFormatString As String
        Public Property DateType As Boolean
        Public Property Min As Double
        Public Property Max As Double
        Public Property Visible As Boolean = True
        Public ReadOnly Property ValueLabels As New Dictionary(Of Double, String)
        Public Sub SetValueLabel(ByVal value As Double, ByVal text As String)
            ValueLabels(value) = text
        End Sub
        Public Sub ClearValueLabel()
            ValueLabels.Clear()
        End Sub
    End Class

    Partial Public Class Chart
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.PictureBox With {.Width = 400, .Height = 260, .BorderStyle = SWF.BorderStyle.FixedSingle})
        End Sub
        Public ReadOnly Property SeriesList As New SeriesCollection
        Public ReadOnly Property SeriesList2 As New SeriesCollection
        Public Property ChartType As ChartTypeEnum
        Public Property ChartType2 As ChartTypeEnum
        Public ReadOnly Property AxisX As New ChartAxis
        Public ReadOnly Property AxisY As New ChartAxis
        Public ReadOnly Property AxisY2 As New ChartAxis
        Public Property DataSource As Object
        Public Property DataFilter As String
        Public Property VisualEffect As Object
        Public Property Stacked As Boolean
        Public Property Stacked2 As Boolean
        Public Property InVerted As Boolean
        Public Property LegendVisible As Boolean
        Public Property LegendCompass As CompassEnum
        Public Property HeaderText As String
        Public Property FooterText As String
        Public Property PrintWidth As Integer
        Public Property PrintHeight As Integer

        Public Sub SaveImage(ByVal file As String, Optional ByVal format As System.Drawing.Imaging.ImageFormat = Nothing)
            GetImage().Save(FileSystem.Map(file), If(format Is Nothing OrElse format.Equals(System.Drawing.Imaging.ImageFormat.Wmf), System.Drawing.Imaging.ImageFormat.Png, format))
        End Sub

        Public Sub CopyImage()
            SWF.Clipboard.SetImage(GetImage())
        End Sub

        ''' <summary>Printing is not rebuilt: the request is recorded.</summary>
        Public Sub Print(Optional ByVal preview As Boolean = False, Optional ByVal showDialog As Boolean = False)
            Syscmd.Log.Add("Chart.Print")
        End Sub

        ''' <summary>The series and point under a point of the chart image, as GetImage lays the bars.</summary>
        Public Function CoordToDataIndex(ByVal x As Integer, ByVal y As Integer, ByRef series As Integer, ByRef index As Integer) As Boolean
            ' The y argument is ignored in this stub, so any point in the bar's column counts as a
            ' hit. Points in the second list are reached through CoordToDataIndex2, which skips
            ' the bars of the first list.
            Return HitBar(SeriesList, 0, x, series, index)
        End Function

        Public Function CoordToDataIndex2(ByVal x As Integer, ByVal y As Integer, ByRef series As Integer, ByRef index As Integer) As Boolean
            Return HitBar(SeriesList2, SeriesList.Sum(Function(s) s.Length), x, series, index)
        End Function

        Private Function HitBar(ByVal list As SeriesCollection, ByVal offset As Integer, ByVal x As Integer, ByRef series As Integer, ByRef index As Integer) As Boolean
            Dim n As Integer = Math.Max(SeriesList.Concat(SeriesList2).Sum(Function(s) s.Length), 1)
            Dim k As Integer = CInt(Math.Floor((x - 10) / ((Math.Max(Width, 200) - 20) / n))) - offset
            For si As Integer = 0 To list.Count - 1
                If k >= 0 AndAlso k < list(si).Length Then
                    series = si
                    index = k
                    Return True
                End If
                k -= list(si).Length
            Next
            Return False
        End Function

        ''' <summary>The series drawn as bars, one colour a series.</summary>
        Public Function GetImage() As Image
            Dim w As Integer = Math.Max(Width, 200)
            Dim h As Integer = Math.Max(Height, 120)
            Dim bmp As New Bitmap(w, h)
            Dim all = SeriesList.Concat(SeriesList2).ToList()
            Dim values = all.SelectMany(Function(s) Enumerable.Range(0, s.Length).Select(Function(i) Val(s.Y(i) & ""))).ToList()
            Dim top As Double = If(values.Count = 0, 1, Math.Max(values.Max(), 1))
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Dim colors() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple}
                Dim n As Integer = Math.Max(values.Count, 1)
                Dim bw As Single = CSng((w - 20) / n)
                Dim k As Integer = 0
                For si As Integer = 0 To all.Count - 1
                    For i As Integer = 0 To all(si).Length - 1
                        Dim v As Double = Val(all(si).Y(i) & "")
                        Dim bh As Single = CSng((h - 20) * Math.Max(v, 0) / top)
                        Using b As New SolidBrush(colors(si Mod colors.Length))
                            g.FillRectangle(b, 10 + k * bw, h - 10 - bh, Math.Max(bw - 2, 1), bh)
                        End Using
                        k += 1
                    Next
                Next
            End Using
            CType(BaseControl, SWF.PictureBox).Image = bmp
            Return bmp
        End Function
    End Class

End Namespace
