''' <summary>
''' Draws the probes: their markers in the picture (a point at A, or a line from A to B) and their
''' graph boxes. The same drawing serves the probe tab, the previews and the exported frames.
''' </summary>
Friend NotInheritable Class ProbeGraphPainter

    ''' <summary>Colour of the markers and the curves, the gold of the probe tab's boxes.</summary>
    Private Shared ReadOnly ProbeColor As Color = Color.FromArgb(240, 255, 208, 64)

    Private Sub New()
    End Sub

    ''' <summary>Width and height of a graph box in canvas pixels, as the box size items name them.</summary>
    Private Shared Function BoxSizeOf(size As ProbeBoxSize) As Size
        Select Case size
            Case ProbeBoxSize.Tiny : Return New Size(200, 100)
            Case ProbeBoxSize.Small : Return New Size(300, 150)
            Case ProbeBoxSize.Large : Return New Size(500, 250)
            Case ProbeBoxSize.ExtraLarge : Return New Size(700, 350)
            Case Else : Return New Size(400, 200)
        End Select
    End Function

    ''' <summary>
    ''' The graph box of a probe in canvas pixels: its top left corner at (BoxX, BoxY), moved back
    ''' so the box stays inside the canvas. A box larger than the canvas is cut to the canvas size.
    ''' </summary>
    Public Shared Function BoxInCanvas(probe As ProbeSettings, canvasWidth As Integer, canvasHeight As Integer) As Rectangle
        Dim size As Size = BoxSizeOf(probe.BoxSize)
        Dim w As Integer = Math.Min(size.Width, canvasWidth)
        Dim h As Integer = Math.Min(size.Height, canvasHeight)
        ' Example: a Medium box (400 wide) at BoxX 700 on a canvas 800 wide starts at 400.
        Dim x As Integer = Math.Max(0, Math.Min(probe.BoxX, canvasWidth - w))
        Dim y As Integer = Math.Max(0, Math.Min(probe.BoxY, canvasHeight - h))
        Return New Rectangle(x, y, w, h)
    End Function

    ''' <summary>
    ''' Draws the marker of one probe: a ring with a cross at A for a point probe, a line from A to
    ''' B for a line probe, labelled with the probe's number (index + 1). Canvas positions are
    ''' scaled by sx, sy and offset by originX, originY; the marker itself keeps its pixel size.
    ''' </summary>
    Public Shared Sub DrawMarkers(g As Graphics, probe As ProbeSettings, index As Integer,
                                  originX As Single, originY As Single, sx As Single, sy As Single)
        Dim ax As Single = originX + probe.PosAX * sx
        Dim ay As Single = originY + probe.PosAY * sy
        Const radius As Single = 5.0F
        ' A dark pen under the gold one keeps the marker visible on bright pictures.
        Using shade As New Pen(Color.FromArgb(160, 0, 0, 0), 3.5F), pen As New Pen(ProbeColor, 1.5F)
            If probe.Kind = ProbeKind.Line Then
                Dim bx As Single = originX + probe.PosBX * sx
                Dim by As Single = originY + probe.PosBY * sy
                For Each p In {shade, pen}
                    g.DrawLine(p, ax, ay, bx, by)
                    g.DrawEllipse(p, ax - 2, ay - 2, 4, 4)
                    g.DrawEllipse(p, bx - 2, by - 2, 4, 4)
                Next
            Else
                For Each p In {shade, pen}
                    g.DrawEllipse(p, ax - radius, ay - radius, radius * 2, radius * 2)
                    g.DrawLine(p, ax - radius - 3, ay, ax + radius + 3, ay)
                    g.DrawLine(p, ax, ay - radius - 3, ax, ay + radius + 3)
                Next
            End If
        End Using
        Using font As New Font("Segoe UI", 11, FontStyle.Bold, GraphicsUnit.Pixel), brush As New SolidBrush(ProbeColor)
            g.DrawString((index + 1).ToString(CultureInfo.InvariantCulture), font, brush, ax + radius + 3, ay - radius - 12)
        End Using
    End Sub

    ''' <summary>
    ''' The data a graph shows and where it lies on the X axis. A point probe shows its series, sample
    ''' j being step j + 1: in Running mode the last RunningWindow steps, in Full mode the whole run
    ''' (0 to runSteps) or, with AutoScaleX, the steps done so far. A line probe shows its profile
    ''' along the line, from 0 to ProfileLength. With UseStartAfterStep nothing before StartAfterStep
    ''' is used. Returns Nothing when there is no data; otherwise first..last are the indexes used.
    ''' </summary>
    Private Shared Function DataWindow(probe As ProbeSettings, trace As ProbeTrace, runSteps As Integer,
                                       ByRef xLo As Double, ByRef xHi As Double,
                                       ByRef first As Integer, ByRef last As Integer) As Single()
        If trace Is Nothing Then Return Nothing
        If probe.Kind = ProbeKind.Line Then
            ' A profile read before the start step is not shown at all.
            If trace.Profile Is Nothing OrElse trace.Profile.Length = 0 Then Return Nothing
            If probe.UseStartAfterStep AndAlso trace.StepsSampled < probe.StartAfterStep Then Return Nothing
            xLo = 0
            xHi = If(trace.ProfileLength > 0, trace.ProfileLength, 1.0)
            first = 0
            last = trace.Profile.Length - 1
            Return trace.Profile
        End If

        Dim n As Integer = trace.Series.Count
        ' Index of the sample of step StartAfterStep, the first one used.
        Dim firstAllowed As Integer = If(probe.UseStartAfterStep, Math.Max(0, probe.StartAfterStep - 1), 0)
        If probe.ScaleMode = ProbeScaleMode.Running Then
            ' Example: 1200 samples and a window of 500 use samples 700..1199, steps 701..1200.
            first = Math.Max(firstAllowed, n - probe.RunningWindow)
            last = n - 1
            xLo = first
            xHi = first + probe.RunningWindow
        Else
            first = firstAllowed
            xLo = first
            xHi = If(probe.AutoScaleX, n, runSteps)
            If xHi <= xLo Then xHi = xLo + 1
            last = Math.Min(n, CInt(xHi)) - 1
        End If
        If last < first Then Return Nothing
        Return trace.Series.Values
    End Function

    ''' <summary>
    ''' The Y range of a probe's graph (yMin, yMax) and the extremes of the data it shows (valueMin,
    ''' valueMax) over the window described at DataWindow. With AutoScaleY the range is the data's
    ''' extremes (widened around a flat curve), otherwise YMin to YMax. Without data the extremes
    ''' are both 0.
    ''' </summary>
    Public Shared Sub ComputeRanges(probe As ProbeSettings, trace As ProbeTrace, runSteps As Integer,
                                    ByRef yMin As Double, ByRef yMax As Double,
                                    ByRef valueMin As Double, ByRef valueMax As Double)
        Dim xLo, xHi As Double
        Dim first, last As Integer
        Dim data = DataWindow(probe, trace, runSteps, xLo, xHi, first, last)
        Dim lo As Double = Double.PositiveInfinity
        Dim hi As Double = Double.NegativeInfinity
        If data IsNot Nothing Then
            For j = first To last
                ' NaN fails both tests and is left out.
                If data(j) < lo Then lo = data(j)
                If data(j) > hi Then hi = data(j)
            Next
        End If
        Dim hasData As Boolean = (hi >= lo)
        valueMin = If(hasData, lo, 0.0)
        valueMax = If(hasData, hi, 0.0)

        yMin = probe.YMin
        yMax = probe.YMax
        If probe.AutoScaleY AndAlso hasData Then
            If hi > lo Then
                yMin = lo
                yMax = hi
            Else
                ' A flat curve sits in the middle of a range half its size on each side.
                Dim half As Double = If(lo = 0, 1.0, Math.Abs(lo) * 0.5)
                yMin = lo - half
                yMax = lo + half
            End If
        End If
    End Sub

    ''' <summary>Text of a range figure.</summary>
    Private Shared Function Figure(value As Double) As String
        Return value.ToString("G4", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Draws a graph box in rect: the title, the axes with the figures of their ranges, and the
    ''' probe's curve. A trace of Nothing, or one without data, gives the box with its title only.
    ''' </summary>
    Public Shared Sub DrawGraph(g As Graphics, rect As Rectangle, title As String, probe As ProbeSettings,
                                trace As ProbeTrace, runSteps As Integer)
        Using fill As New SolidBrush(Color.FromArgb(170, 0, 0, 0)), frame As New Pen(Color.FromArgb(200, 255, 208, 64))
            g.FillRectangle(fill, rect)
            g.DrawRectangle(frame, rect)
        End Using

        ' The text follows the box size, so a box shrunk on a preview keeps its proportions.
        Dim fontPx As Single = Math.Max(7.0F, Math.Min(14.0F, rect.Height / 14.0F))
        Using font As New Font("Segoe UI", fontPx, FontStyle.Regular, GraphicsUnit.Pixel),
              titleBrush As New SolidBrush(ProbeColor),
              textBrush As New SolidBrush(Color.FromArgb(220, 230, 230, 230))
            g.DrawString(title, font, titleBrush, rect.X + 4, rect.Y + 2)

            Dim xLo, xHi As Double
            Dim first, last As Integer
            Dim data = DataWindow(probe, trace, runSteps, xLo, xHi, first, last)
            If data Is Nothing Then Return
            Dim yMin, yMax, valueMin, valueMax As Double
            ComputeRanges(probe, trace, runSteps, yMin, yMax, valueMin, valueMax)

            Dim textHeight As Single = font.GetHeight(g)
            Dim topText As String = Figure(yMax)
            Dim bottomText As String = Figure(yMin)
            Dim labelWidth As Single = Math.Max(g.MeasureString(topText, font).Width, g.MeasureString(bottomText, font).Width)
            Dim plot As New RectangleF(rect.X + labelWidth + 6, rect.Y + textHeight + 6,
                                       rect.Width - labelWidth - 14, rect.Height - 2 * textHeight - 12)
            If plot.Width < 2 OrElse plot.Height < 2 Then Return

            ' Range figures: Y at the left of the axis, X below it.
            g.DrawString(topText, font, textBrush, plot.Left - 3 - g.MeasureString(topText, font).Width, plot.Top - textHeight / 2)
            g.DrawString(bottomText, font, textBrush, plot.Left - 3 - g.MeasureString(bottomText, font).Width, plot.Bottom - textHeight / 2)
            Dim leftText As String = Figure(xLo)
            Dim rightText As String = Figure(xHi)
            g.DrawString(leftText, font, textBrush, plot.Left, plot.Bottom + 2)
            g.DrawString(rightText, font, textBrush, plot.Right - g.MeasureString(rightText, font).Width, plot.Bottom + 2)
            Using axis As New Pen(Color.FromArgb(200, 200, 200, 200))
                g.DrawLine(axis, plot.Left, plot.Top, plot.Left, plot.Bottom)
                g.DrawLine(axis, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            End Using

            ' Sample positions on the X axis: steps j + 1 for a series, equal spacing over the
            ' length for a profile.
            Dim xOf As Func(Of Integer, Double)
            If probe.Kind = ProbeKind.Line Then
                Dim count As Integer = last - first + 1
                xOf = Function(j) If(count > 1, xHi * j / (count - 1), 0.0)
            Else
                xOf = Function(j) j + 1
            End If
            Dim points As New List(Of PointF)
            Dim column As Integer = -1
            Dim colMin, colMax As Single
            ' Values outside the Y range are drawn at its edge.
            Dim toY As Func(Of Single, Single) =
                Function(v) CSng(plot.Bottom - (Math.Max(yMin, Math.Min(yMax, v)) - yMin) / (yMax - yMin) * plot.Height)
            For j = first To last
                Dim v As Single = data(j)
                If Single.IsNaN(v) Then Continue For
                Dim px As Single = CSng(plot.Left + (xOf(j) - xLo) / (xHi - xLo) * plot.Width)
                ' Samples falling on the same pixel column are drawn as one stroke from their lowest
                ' to their highest value, so a long series costs no more than the box is wide.
                Dim c As Integer = CInt(Math.Floor(px))
                If c = column Then
                    colMin = Math.Min(colMin, v)
                    colMax = Math.Max(colMax, v)
                Else
                    If column >= 0 Then AddColumn(points, column, colMin, colMax, toY)
                    column = c
                    colMin = v
                    colMax = v
                End If
            Next
            If column >= 0 Then AddColumn(points, column, colMin, colMax, toY)
            Using curve As New Pen(ProbeColor, 1.5F)
                If points.Count >= 2 Then
                    g.DrawLines(curve, points.ToArray())
                ElseIf points.Count = 1 Then
                    g.FillEllipse(titleBrush, points(0).X - 1.5F, points(0).Y - 1.5F, 3, 3)
                End If
            End Using
        End Using
    End Sub

    Private Shared Sub AddColumn(points As List(Of PointF), column As Integer, colMin As Single, colMax As Single,
                                 toY As Func(Of Single, Single))
        points.Add(New PointF(column, toY(colMin)))
        If colMax <> colMin Then points.Add(New PointF(column, toY(colMax)))
    End Sub

End Class
