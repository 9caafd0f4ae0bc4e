''' <summary>
''' Tests ProbeGraphPainter and ProbeOverlay on hand-built ProbeTrace data instead of a simulation.
''' Helpers feed samples and profiles into traces through ProbeUpdate, as the form does, and unpack
''' ComputeRanges' four ByRef results into one array: displayed y range first, then data extremes.
''' Graph drawing is checked by rendering into a bitmap and finding the columns that hold
''' curve-coloured pixels. Overlay burning is checked by diffing a uniform frame against its copy
''' before the burn.
''' </summary>
Public Class ProbeGraphTests

    ''' <summary>Hands an update to the traces the way the form does with each ProbeUpdate.</summary>
    Private Shared Sub Apply(traces As ProbeTrace(), update As ProbeUpdate)
        ' Only as many traces as both arrays cover are updated; the longer array is cut to the
        ' shorter.
        For i = 0 To Math.Min(update.Samples.Length, traces.Length) - 1
            traces(i).Series.Add(update.Samples(i))
            ' A Nothing profile leaves the trace's earlier profile in place.
            If update.Profiles(i) IsNot Nothing Then traces(i).SetProfile(update.Profiles(i), update.Lengths(i))
            ' StepsSampled takes the running total from the update rather than adding to it.
            traces(i).StepsSampled = update.StepsDone
        Next
    End Sub

    ''' <summary>A point probe's trace of n steps, sample j (step j + 1) holding value(j), in updates of 100.</summary>
    Private Shared Function Series(n As Integer, value As Func(Of Integer, Single)) As ProbeTrace
        Dim traces = {New ProbeTrace}
        For start = 0 To n - 1 Step 100
            ' Chunks hold 100 samples, the last one fewer. For n = 250, updates carry 100, 100 and
            ' 50 samples with StepsDone 100, 200 and 250.
            Dim chunk = Enumerable.Range(start, Math.Min(100, n - start)).Select(value).ToArray()
            Apply(traces, New ProbeUpdate({chunk}, {Nothing}, {0.0}, start + chunk.Length))
        Next
        Return traces(0)
    End Function

    Private Shared Function Ranges(p As ProbeSettings, t As ProbeTrace, runSteps As Integer) As Double()
        Dim yMin, yMax, vMin, vMax As Double
        ProbeGraphPainter.ComputeRanges(p, t, runSteps, yMin, yMax, vMin, vMax)
        Return {yMin, yMax, vMin, vMax}
    End Function

    <Fact>
    Public Sub BoxInCanvasSizesTheBoxAndKeepsItInside()
        ' Sizes are indexed by the enum's integer value, so ProbeBoxSize must run from 0 to 4,
        ' smallest first.
        Dim expected = {New Size(200, 100), New Size(300, 150), New Size(400, 200), New Size(500, 250), New Size(700, 350)}
        For Each size As ProbeBoxSize In [Enum].GetValues(GetType(ProbeBoxSize))
            Dim p As New ProbeSettings With {.BoxSize = size, .BoxX = 30, .BoxY = 40}
            Assert.Equal(New Rectangle(New Point(30, 40), expected(CInt(size))), ProbeGraphPainter.BoxInCanvas(p, 1000, 1000))
        Next
        Dim edge As New ProbeSettings With {.BoxSize = ProbeBoxSize.Medium, .BoxX = 700, .BoxY = 590}
        ' A Medium box, 400x200 at (700,590), would overrun the 800x600 canvas, so it is moved to
        ' (400,400), flush with the right and bottom edges.
        Assert.Equal(New Rectangle(400, 400, 400, 200), ProbeGraphPainter.BoxInCanvas(edge, 800, 600))
        Dim big As New ProbeSettings With {.BoxSize = ProbeBoxSize.ExtraLarge, .BoxX = 50, .BoxY = 50}
        ' An ExtraLarge 700x350 box is larger than the 640x300 canvas, so it is cut to the canvas
        ' size at the origin.
        Assert.Equal(New Rectangle(0, 0, 640, 300), ProbeGraphPainter.BoxInCanvas(big, 640, 300))
    End Sub

    <Fact>
    Public Sub ComputeRangesUsesTheWindowOfThePointProbe()
        ' Sample j holds j, so the extremes name the first and last sample used.
        Dim t = Series(1000, Function(j) CSng(j))
        Dim p As New ProbeSettings With {.ScaleMode = ProbeScaleMode.Running, .RunningWindow = 100}
        ' A running window of 100 over 1000 samples uses only the last 100, values 900 to 999,
        ' whatever runSteps is.
        Assert.Equal({900.0, 999.0, 900.0, 999.0}, Ranges(p, t, 2000))
        p.ScaleMode = ProbeScaleMode.Full
        p.AutoScaleX = False
        ' Full mode without x autoscale spans runSteps, so only the first 500 samples, values 0 to
        ' 499, count.
        Assert.Equal({0.0, 499.0, 0.0, 499.0}, Ranges(p, t, 500))
        p.AutoScaleX = True
        ' With x autoscale the window follows the data instead, so all 1000 samples count even
        ' though runSteps is 500.
        Assert.Equal({0.0, 999.0, 0.0, 999.0}, Ranges(p, t, 500))
        ' Steps before 301 are left out: the first sample used is that of step 301.
        p.UseStartAfterStep = True
        p.StartAfterStep = 301
        ' Sample j belongs to step j + 1, so start step 301 begins at sample 300.
        Assert.Equal({300.0, 999.0, 300.0, 999.0}, Ranges(p, t, 2000))
        p.StartAfterStep = 5000
        ' A start past every sample leaves no data: the displayed range falls back to -1..1 and
        ' both extremes to 0.
        Assert.Equal({-1.0, 1.0, 0.0, 0.0}, Ranges(p, t, 2000))
        ' A fixed range is kept whatever the data.
        p.UseStartAfterStep = False
        p.AutoScaleY = False
        p.YMin = -2
        p.YMax = 3
        ' With y autoscale off, YMin and YMax become the displayed range, while the extremes still
        ' come from all the data.
        Assert.Equal({-2.0, 3.0, 0.0, 999.0}, Ranges(p, t, 2000))
        ' A flat curve gets a range around it, while its extremes stay equal.
        Dim r = Ranges(New ProbeSettings, Series(50, Function(j) 0.5F), 100)
        ' Only strict inclusion is checked, not the width of the padding.
        Assert.True(r(0) < 0.5 AndAlso r(1) > 0.5)
        Assert.Equal({0.5, 0.5}, r.Skip(2))
    End Sub

    <Fact>
    Public Sub ComputeRangesOfALineProbeUsesItsProfileFromTheStartStep()
        Dim traces = {New ProbeTrace}
        ' A single update for one line probe: an empty series, a four-value profile with length
        ' 10, at step 200.
        Apply(traces, New ProbeUpdate({New Single() {}}, {New Single() {1, 5, -2, 3}}, {10.0}, 200))
        Dim p As New ProbeSettings With {.Kind = ProbeKind.Line, .ScaleMode = ProbeScaleMode.Running, .RunningWindow = 10}
        ' The range comes from the profile, not the series, and spans its extremes -2 and 5.
        Assert.Equal({-2.0, 5.0, -2.0, 5.0}, Ranges(p, traces(0), 1000))
        p.UseStartAfterStep = True
        p.StartAfterStep = 201
        ' The only profile dates from step 200, before start step 201, so the empty-data defaults
        ' appear.
        Assert.Equal({-1.0, 1.0, 0.0, 0.0}, Ranges(p, traces(0), 1000))
    End Sub

    ''' <summary>Columns x0..x1 of a drawn graph that hold curve (gold) pixels below the title.</summary>
    Private Shared Function CurveColumns(p As ProbeSettings, t As ProbeTrace, runSteps As Integer) As Integer()
        Using bmp As New Bitmap(400, 200)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                ProbeGraphPainter.DrawGraph(g, New Rectangle(0, 0, 399, 199), "Probe 1 - Amplitude", p, t, runSteps)
            End Using
            ' Scans x 5..394 and y 30..169, keeping clear of the frame and the title. A pixel
            ' counts as curve when red and green are high and blue is low.
            Return Enumerable.Range(5, 390).Where(
                Function(x) Enumerable.Range(30, 140).Any(
                    Function(y)
                        Dim c = bmp.GetPixel(x, y)
                        Return c.R > 180 AndAlso c.G > 140 AndAlso c.B < 100
                    End Function)).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub DrawGraphSpansTheCurveOverItsXWindow()
        Dim t = Series(500, Function(j) CSng(Math.Sin(j / 20.0)))
        Dim p As New ProbeSettings With {.ScaleMode = ProbeScaleMode.Full, .AutoScaleX = False}
        ' The whole run is 1000 steps, so the 500 done so far fill the left half only.
        Dim half = CurveColumns(p, t, 1000)
        Assert.NotEmpty(half)
        ' The rightmost curve column stays below 250 of a 400-pixel width, so the curve stops near
        ' the middle.
        Assert.True(half.Max() < 250)
        p.AutoScaleX = True
        ' With x autoscale the same 500 samples stretch across nearly the whole width.
        Assert.True(CurveColumns(p, t, 1000).Max() > 370)
        ' A missing trace and a trace with no samples both leave the plot area without curve
        ' pixels.
        Assert.Empty(CurveColumns(p, Nothing, 1000))
        Assert.Empty(CurveColumns(p, New ProbeTrace, 1000))
    End Sub

    <Fact>
    Public Sub BurnDrawsOnlyTheActiveProbesOfItsView()
        Dim probes As New List(Of ProbeSettings) From {
            New ProbeSettings With {.Active = True, .PosAX = 100, .PosAY = 100, .BoxX = 300, .BoxY = 20, .BoxSize = ProbeBoxSize.Small},
            New ProbeSettings With {.Active = True, .PlaceOn = ProbePlaceOn.Intensity, .Measurement = ProbeMeasurement.Intensity,
                                    .Kind = ProbeKind.Line, .PosAX = 50, .PosAY = 500, .PosBX = 150, .PosBY = 560, .BoxX = 300, .BoxY = 400,
                                    .BoxSize = ProbeBoxSize.Small},
            New ProbeSettings With {.PosAX = 700, .PosAY = 300, .BoxX = 20, .BoxY = 250, .BoxSize = ProbeBoxSize.Small}}
        Dim traces = {New ProbeTrace, New ProbeTrace, New ProbeTrace}
        ' Probe 1 gets a three-sample series. Probe 2, a line on the intensity view, gets only a
        ' three-value profile with length 116.6. Probe 3 gets a sample but is inactive.
        Apply(traces, New ProbeUpdate({New Single() {0.1F, 0.4F, -0.3F}, New Single() {}, New Single() {0.2F}},
                                      {Nothing, New Single() {0, 2, 1}, Nothing}, {0.0, 116.6, 0.0}, 3))
        ' A uniform opaque background, so every pixel Burn writes shows up as a difference.
        Dim background = Enumerable.Repeat(&HFF102040, 800 * 600).ToArray()

        For Each view In {ProbePlaceOn.Field, ProbePlaceOn.Intensity}
            ' First picks the first active probe on the view, so probe 3 on the field view is
            ' passed over because it is inactive.
            Dim own = probes.IndexOf(probes.First(Function(q) q.Active AndAlso q.PlaceOn = view))
            Dim box = ProbeGraphPainter.BoxInCanvas(probes(own), 800, 600)
            box.Inflate(2, 2)
            ' Covers both ends of the probe plus a margin of 15 to 25 pixels, so marks drawn at or
            ' beside the probe position fall inside.
            Dim around = Rectangle.FromLTRB(probes(own).PosAX - 15, Math.Min(probes(own).PosAY, probes(own).PosBY) - 20,
                                            Math.Max(probes(own).PosAX, probes(own).PosBX) + 25, Math.Max(probes(own).PosAY, probes(own).PosBY) + 15)
            Dim frame = CType(background.Clone(), Integer())
            ' Burn draws into a flat, row-major pixel array, so index k is the pixel (k Mod 800, k
            ' \ 800).
            ProbeOverlay.Burn(frame, 800, 600, probes, traces, view, 100)
            Dim changed = Enumerable.Range(0, frame.Length).Where(Function(k) frame(k) <> background(k)).
                Select(Function(k) New Point(k Mod 800, k \ 800)).ToList()
            Assert.Contains(changed, Function(pt) box.Contains(pt))
            Assert.Contains(changed, Function(pt) around.Contains(pt))
            ' Every changed pixel lies in the own probe's box or near its position, so nothing of
            ' the other view's probe or of the inactive probe is drawn.
            Assert.All(changed, Sub(pt) Assert.True(box.Contains(pt) OrElse around.Contains(pt), pt.ToString()))
        Next

        For Each p In probes
            p.Active = False
        Next
        Dim untouched = CType(background.Clone(), Integer())
        ProbeOverlay.Burn(untouched, 800, 600, probes, traces, ProbePlaceOn.Field, 100)
        ' With every probe inactive, Burn must leave every pixel as it was.
        Assert.Equal(background, untouched)
    End Sub

End Class
