' Stand-in for the FarPoint Spread sheet chart: a chart model of a given pixel size, drawn to a plain bitmap with System.Drawing.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports FarPoint.Win.Chart

Namespace Global.FarPoint.Win.Spread

    <Serializable()>
    Public Class SpreadChart

        Private ReadOnly _model As New ChartModel()

        Public ReadOnly Property Model As ChartModel
            Get
                Return _model
            End Get
        End Property

        ''' <summary>Pixels.</summary>
        Public Property Width As Integer = 400
        ''' <summary>Pixels.</summary>
        Public Property Height As Integer = 300

        ''' <summary>
        ''' Draws the chart at Width x Height: the label areas, then each plot area with its axes,
        ''' titles and bubbles (with their labels).
        ''' </summary>
        Public Function RenderImage() As Image
            If Width <= 0 OrElse Height <= 0 Then Throw New InvalidOperationException("The chart has no size.")
            Dim bmp As New Bitmap(Width, Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(Color.White)
                Using font As New Font(FontFamily.GenericSansSerif, 8.0F), titleFont As New Font(FontFamily.GenericSansSerif, 10.0F, FontStyle.Bold)
                    For Each plot In _model.PlotAreas
                        DrawPlot(g, plot, font)
                    Next
                    For Each label In _model.LabelAreas
                        If String.IsNullOrEmpty(label.Text) Then Continue For
                        Dim sz As SizeF = g.MeasureString(label.Text, titleFont)
                        ' The location is the label's top centre.
                        g.DrawString(label.Text, titleFont, Brushes.Black, label.Location.X * Width - sz.Width / 2, label.Location.Y * Height)
                    Next
                End Using
            End Using
            Return bmp
        End Function

        Private Shared ReadOnly SeriesColors As Color() = {Color.SteelBlue, Color.Firebrick, Color.ForestGreen, Color.DarkOrange, Color.MediumPurple}

        Private Sub DrawPlot(ByVal g As Graphics, ByVal plot As XYPlotArea, ByVal font As Font)
            Dim area As New RectangleF(plot.Location.X * Width, plot.Location.Y * Height, plot.Size.Width * Width, plot.Size.Height * Height)
            If area.Width <= 0 OrElse area.Height <= 0 Then Return
            Dim xAxis As ValueAxis = If(plot.XAxes.Count > 0, plot.XAxes(0), New ValueAxis())
            Dim yAxis As ValueAxis = If(plot.YAxes.Count > 0, plot.YAxes(0), New ValueAxis())
            Dim xs As New List(Of Double), ys As New List(Of Double)
            For Each s In plot.Series
                xs.AddRange(s.XValues)
                ys.AddRange(s.YValues)
            Next
            Dim xMin, xMax, yMin, yMax As Double
            AxisRange(xAxis, xs, xMin, xMax)
            AxisRange(yAxis, ys, yMin, yMax)

            g.DrawRectangle(Pens.Gray, area.X, area.Y, area.Width, area.Height)
            ' X axis: ticks and values along the bottom (Near) or the top (Far), title beyond them.
            Dim xAtTop As Boolean = xAxis.Location = AxisLocation.Far
            Dim yAtRight As Boolean = yAxis.Location = AxisLocation.Far
            For i = 0 To 4
                Dim xv As Double = xMin + (xMax - xMin) * i / 4
                Dim px As Single = CSng(area.Left + area.Width * i / 4)
                Dim text As String = xv.ToString("G4")
                Dim sz As SizeF = g.MeasureString(text, font)
                Dim ty As Single = If(xAtTop, area.Top - sz.Height - 2, area.Bottom + 2)
                g.DrawString(text, font, Brushes.Black, px - sz.Width / 2, ty)
                Dim yv As Double = yMin + (yMax - yMin) * i / 4
                Dim py As Single = CSng(area.Bottom - area.Height * i / 4)
                text = yv.ToString("G4")
                sz = g.MeasureString(text, font)
                Dim tx As Single = If(yAtRight, area.Right + 2, area.Left - sz.Width - 2)
                g.DrawString(text, font, Brushes.Black, tx, py - sz.Height / 2)
                g.DrawLine(Pens.Gainsboro, area.Left, py, area.Right, py)
            Next
            If Not String.IsNullOrEmpty(xAxis.Title) Then
                Dim sz As SizeF = g.MeasureString(xAxis.Title, font)
                Dim ty As Single = If(xAtTop, Math.Max(0.0F, area.Top - font.GetHeight(g) - sz.Height - 4), area.Bottom + font.GetHeight(g) + 4)
                g.DrawString(xAxis.Title, font, Brushes.Black, area.Left + (area.Width - sz.Width) / 2, ty)
            End If
            If Not String.IsNullOrEmpty(yAxis.Title) Then
                Dim sz As SizeF = g.MeasureString(yAxis.Title, font)
                g.DrawString(yAxis.Title, font, Brushes.Black, If(yAtRight, area.Right + 4, 2), area.Top - sz.Height - 2)
            End If

            Dim side As Double = Math.Min(area.Width, area.Height)
            Dim seriesIndex As Integer = 0
            For Each s In plot.Series
                Dim color As Color = SeriesColors(seriesIndex Mod SeriesColors.Length)
                seriesIndex += 1
                Dim count As Integer = Math.Min(s.XValues.Count, s.YValues.Count)
                Dim maxSize As Double = 0
                For Each v In s.SizeValues
                    maxSize = Math.Max(maxSize, Math.Abs(v))
                Next
                Using fill As New SolidBrush(Color.FromArgb(150, color)), edge As New Pen(color)
                    For i = 0 To count - 1
                        Dim x As Double = s.XValues(i), y As Double = s.YValues(i)
                        If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Double.IsInfinity(x) OrElse Double.IsInfinity(y) Then Continue For
                        Dim px As Double = area.Left + (x - xMin) / (xMax - xMin) * area.Width
                        Dim py As Double = area.Bottom - (y - yMin) / (yMax - yMin) * area.Height
                        Dim size As Double = If(i < s.SizeValues.Count, Math.Abs(s.SizeValues(i)), 0.0)
                        Dim ratio As Double = If(maxSize > 0, size / maxSize, 0.0)
                        If s.SizeRepresentsArea Then ratio = Math.Sqrt(ratio)
                        Dim r As Single = CSng(Math.Max(1.0, s.BubbleSize * side * ratio / 2))
                        g.FillEllipse(fill, CSng(px) - r, CSng(py) - r, 2 * r, 2 * r)
                        g.DrawEllipse(edge, CSng(px) - r, CSng(py) - r, 2 * r, 2 * r)
                        If s.LabelVisible Then
                            Dim parts As New List(Of String)
                            If s.LabelContainsXValue Then parts.Add(LabelText(s, x))
                            If s.LabelContainsYValue Then parts.Add(LabelText(s, y))
                            If s.LabelContainsSizeValue AndAlso i < s.SizeValues.Count Then parts.Add(LabelText(s, s.SizeValues(i)))
                            If parts.Count > 0 Then
                                Dim text As String = String.Join(", ", parts)
                                Dim sz As SizeF = g.MeasureString(text, font)
                                g.DrawString(text, font, Brushes.Black, CSng(px) - sz.Width / 2, CSng(py) - sz.Height / 2)
                            End If
                        End If
                    Next
                End Using
            Next
        End Sub

        Private Shared Function LabelText(ByVal s As XYBubbleSeries, ByVal value As Double) As String
            If s.LabelFormatter IsNot Nothing Then Return s.LabelFormatter.Format(value)
            Return value.ToString("G4")
        End Function

        ''' <summary>
        ''' The axis range: the fixed minimum / maximum, or the data's with a margin of a tenth;
        ''' an empty or flat range is widened so it is never zero.
        ''' </summary>
        Private Shared Sub AxisRange(ByVal axis As ValueAxis, ByVal values As List(Of Double), ByRef min As Double, ByRef max As Double)
            Dim finite = values.Where(Function(v) Not Double.IsNaN(v) AndAlso Not Double.IsInfinity(v)).ToList()
            Dim dataMin As Double = If(finite.Count > 0, finite.Min(), 0.0)
            Dim dataMax As Double = If(finite.Count > 0, finite.Max(), 1.0)
            Dim margin As Double = (dataMax - dataMin) / 10
            min = If(axis.AutoMinimum, dataMin - margin, axis.Minimum)
            max = If(axis.AutoMaximum, dataMax + margin, axis.Maximum)
            If max <= min Then
                max = min + If(min = 0, 1.0, Math.Abs(min) / 10)
            End If
        End Sub

    End Class

End Namespace
