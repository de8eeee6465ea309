' Stand-in for the FarPoint chart model: plot areas with axes and bubble series, and label areas, holding what the engine puts in them for SpreadChart.RenderImage to draw.
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace Global.FarPoint.Win.Chart

    ''' <summary>
    ''' Which side of the plot area an axis is drawn on: Near is the bottom (x) or left (y) side,
    ''' Far the top (x) or right (y) side.
    ''' </summary>
    Public Enum AxisLocation
        Near = 0
        Far = 1
    End Enum

    <Serializable()>
    Public Class ChartModel

        Private ReadOnly _plotAreas As New Collection(Of XYPlotArea)
        Private ReadOnly _labelAreas As New Collection(Of LabelArea)

        Public ReadOnly Property PlotAreas As Collection(Of XYPlotArea)
            Get
                Return _plotAreas
            End Get
        End Property

        Public ReadOnly Property LabelAreas As Collection(Of LabelArea)
            Get
                Return _labelAreas
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A text placed on the chart; Location is a fraction of the chart's width and height.
    ''' </summary>
    <Serializable()>
    Public Class LabelArea
        Public Property Text As String = String.Empty
        Public Property Location As PointF
    End Class

    ''' <summary>
    ''' A value axis. With AutoMinimum / AutoMaximum on, the range comes from the data.
    ''' </summary>
    <Serializable()>
    Public Class ValueAxis
        Public Property Location As AxisLocation
        Public Property AutoMinimum As Boolean = True
        Public Property AutoMaximum As Boolean = True
        Public Property Minimum As Double
        Public Property Maximum As Double = 1.0
        Public Property Title As String = String.Empty
    End Class

    ''' <summary>
    ''' A plot area with x and y axes; Location and Size are fractions of the chart's width and
    ''' height.
    ''' </summary>
    <Serializable()>
    Public Class XYPlotArea

        Private ReadOnly _series As New Collection(Of XYBubbleSeries)
        Private ReadOnly _xAxes As New Collection(Of ValueAxis)
        Private ReadOnly _yAxes As New Collection(Of ValueAxis)

        Public Sub New()
            _xAxes.Add(New ValueAxis With {.Location = AxisLocation.Near})
            _yAxes.Add(New ValueAxis With {.Location = AxisLocation.Near})
            Location = New PointF(0.1F, 0.1F)
            Size = New SizeF(0.8F, 0.8F)
        End Sub

        Public Property Location As PointF
        Public Property Size As SizeF

        Public ReadOnly Property Series As Collection(Of XYBubbleSeries)
            Get
                Return _series
            End Get
        End Property

        Public ReadOnly Property XAxes As Collection(Of ValueAxis)
            Get
                Return _xAxes
            End Get
        End Property

        Public ReadOnly Property YAxes As Collection(Of ValueAxis)
            Get
                Return _yAxes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Bubbles at (XValues(i), YValues(i)) sized by SizeValues(i). BubbleSize is the diameter of
    ''' the largest bubble as a fraction of the plot area's smaller side; with SizeRepresentsArea
    ''' the bubble's area, otherwise its diameter, is proportional to its size value.
    ''' </summary>
    <Serializable()>
    Public Class XYBubbleSeries

        Private ReadOnly _xValues As New List(Of Double)
        Private ReadOnly _yValues As New List(Of Double)
        Private ReadOnly _sizeValues As New List(Of Double)

        Public Property BubbleSize As Double = 0.25
        Public Property SizeRepresentsArea As Boolean
        Public Property LabelVisible As Boolean
        Public Property LabelContainsSeriesName As Boolean
        Public Property LabelContainsXValue As Boolean
        Public Property LabelContainsYValue As Boolean
        Public Property LabelContainsSizeValue As Boolean
        Public Property LabelFormatter As FarPoint.Win.Spread.Model.GeneralFormatter

        Public ReadOnly Property XValues As List(Of Double)
            Get
                Return _xValues
            End Get
        End Property

        Public ReadOnly Property YValues As List(Of Double)
            Get
                Return _yValues
            End Get
        End Property

        Public ReadOnly Property SizeValues As List(Of Double)
            Get
                Return _sizeValues
            End Get
        End Property

    End Class

End Namespace
