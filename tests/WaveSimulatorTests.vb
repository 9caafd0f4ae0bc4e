''' <summary>
''' Runs the wave engine directly on small scenes and checks its physics as seen in the arrays. A
''' pulse spreads symmetrically and stays bounded, a damping edge removes energy, and walls reflect.
''' Scene image channels set refraction, damping and sources, image sources build up intensity, and
''' probes sample and give profiles. Every check reads the padded layout, where cell (x, y) is at (y
''' + 1) * Stride + x + 1. Run advances and samples probes at each step and then prepares a frame,
''' so the arrays hold the state after the last step.
''' </summary>
Public Class WaveSimulatorTests

    Private Shared Function Engine(scene As SceneData, track As Boolean, fourth As Boolean,
                                   ParamArray sources As SourceElement()) As WaveSimulator
        ' The scene, the tracking and Laplacian-order flags and the source list vary; the other
        ' arguments are 1.0 in every test.
        Return New WaveSimulator(scene, 1.0, 1.0, track, fourth, 1.0, 1.0, sources.ToList())
    End Function

    Private Shared Sub Run(sim As IWaveEngine, steps As Integer)
        For i = 1 To steps
            sim.AdvanceOneStep()
            sim.SampleProbes()
        Next
        ' Intensity is requested only when the engine has an intensity array.
        sim.PrepareFrame(True, sim.IntensityData IsNot Nothing)
    End Sub

    ''' <summary>The sum of u² over the padded cells whose column lies in [x0, x1).</summary>
    Private Shared Function Energy(sim As IWaveEngine, Optional x0 As Integer = 0, Optional x1 As Integer = Integer.MaxValue) As Double
        Dim e = 0.0
        For i = 0 To sim.FieldData.Length - 1
            ' Subtracting 1 undoes the one-column padding, so the left padding column maps to -1
            ' and falls outside any range starting at 0. Every row is summed, padding rows
            ' included.
            Dim x = i Mod sim.Stride - 1
            ' Squares are summed in Double so that many small values keep their precision.
            If x >= x0 AndAlso x < x1 Then e += CDbl(sim.FieldData(i)) ^ 2
        Next
        Return e
    End Function

    Private Shared Function Cell(sim As IWaveEngine, data As Single(), x As Integer, y As Integer) As Single
        ' One padding row and one padding column come first, so cell (0, 0) is at Stride + 1.
        Return data((y + 1) * sim.Stride + x + 1)
    End Function

    Private Shared Function Image(w As Integer, h As Integer, background As Color) As Bitmap
        ' Each pixel is set to the background; red 100 serves as the plain medium in these tests.
        Dim bmp As New Bitmap(w, h)
        For y = 0 To h - 1
            For x = 0 To w - 1
                bmp.SetPixel(x, y, background)
            Next
        Next
        Return bmp
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PulseFromAnObjectSourceSpreadsEvenlyAndStaysBounded(fourth As Boolean)
        ' OnWidthCycles 1 and OffWidthCycles 100 give a short burst at (20, 20), the centre of the
        ' 41 x 41 canvas.
        Dim pulse As New SourceElement With {.PosX = 20, .PosY = 20, .Amplitude = 1.0, .Mode = SourceMode.Pulsed,
                                             .OnWidthCycles = 1, .OffWidthCycles = 100}
        ' No damping edge and n = 1, run for both Laplacian orders through the theory data.
        Dim sim = Engine(SceneData.Empty(41, 41, 0, 1.0), False, fourth, pulse)
        For round = 1 To 6
            Run(sim, 50)
            Dim peak = sim.FieldData.Max(Function(v) Math.Abs(v))
            ' Over six rounds of 50 steps, the peak must neither vanish nor exceed the unit
            ' amplitude.
            Assert.InRange(peak, 0.0001F, 1.0F)
            For y = 0 To 40
                For x = 0 To 40
                    Dim v = Cell(sim, sim.FieldData, x, y)
                    ' With the source at the centre of a square canvas, mirroring in x, mirroring
                    ' in y and swapping x and y must each give the same value within 1e-4 of the
                    ' peak.
                    Assert.Equal(v, Cell(sim, sim.FieldData, 40 - x, y), peak * 0.0001F)
                    Assert.Equal(v, Cell(sim, sim.FieldData, x, 40 - y), peak * 0.0001F)
                    Assert.Equal(v, Cell(sim, sim.FieldData, y, x), peak * 0.0001F)
                Next
            Next
        Next
        ' After 300 steps the wave has reached cell (30, 20), 10 cells from the source.
        Assert.NotEqual(0.0F, Cell(sim, sim.FieldData, 30, 20))
    End Sub

    <Fact>
    Public Sub DampingEdgeLeavesLessEnergyThanNone()
        Dim energies As New List(Of Double)
        For Each edge In {0, 16}
            ' The source stops after 20 steps, so the energy left at step 400 is what the canvas
            ' kept.
            Dim burst As New SourceElement With {.PosX = 40, .PosY = 40, .Amplitude = 1.0, .DetachAfterStep = 20}
            Dim sim = Engine(SceneData.Empty(80, 80, edge, 1.0), False, False, burst)
            Run(sim, 400)
            energies.Add(Energy(sim))
        Next
        ' A 16-cell edge must leave under a fifth of the energy left with no edge.
        Assert.True(energies(1) < energies(0) * 0.2, String.Join(" / ", energies))
    End Sub

    <Fact>
    Public Sub MirrorPixelsReflectTheWave()
        ' A wall of red 0 at x = 30 in a canvas of n = 1 (red 100); the source sits left of it.
        Dim leftEnergy As New List(Of Double), rightEnergy As New List(Of Double)
        For Each wall In {False, True}
            Using bmp = Image(60, 30, Color.FromArgb(100, 0, 0))
                If wall Then
                    For y = 0 To 29
                        bmp.SetPixel(30, y, Color.FromArgb(0, 0, 0))
                    Next
                End If
                Dim sim = Engine(SceneData.FromImage(bmp, False, 0), False, False,
                                 New SourceElement With {.PosX = 15, .PosY = 15, .Amplitude = 1.0})
                Run(sim, 80)
                ' Columns 0 to 29 lie left of the wall and columns from 31 lie right of it; the
                ' wall column itself is left out.
                leftEnergy.Add(Energy(sim, 0, 30))
                rightEnergy.Add(Energy(sim, 31))
            End Using
        Next
        ' With the wall, under 1% of the open-canvas energy gets past it, and the left side gains
        ' over a fifth from the reflection.
        Assert.True(rightEnergy(1) < rightEnergy(0) * 0.01, String.Join(" / ", rightEnergy))
        Assert.True(leftEnergy(1) > leftEnergy(0) * 1.2, String.Join(" / ", leftEnergy))
    End Sub

    <Fact>
    Public Sub SceneChannelsGiveRefractionDampingAndSources()
        Using bmp = Image(4, 2, Color.FromArgb(100, 0, 0))
            bmp.SetPixel(0, 0, Color.FromArgb(0, 0, 0))
            bmp.SetPixel(1, 0, Color.FromArgb(50, 0, 0))
            bmp.SetPixel(2, 0, Color.FromArgb(150, 0, 255))
            bmp.SetPixel(3, 0, Color.FromArgb(255, 7, 0))
            bmp.SetPixel(1, 1, Color.FromArgb(100, 255, 0))
            ' True reads sources from the green channel; the False call below gives none.
            Dim scene = SceneData.FromImage(bmp, True, 0)
            ' C2 is 1/n² with n = red / 100: 150 gives 1 / 2.25 and 255 gives 1 / 6.5025. Red 0
            ' gives 1e-6, and red 50 gives 1, the same as red 100. The fifth value is cell (0, 1),
            ' plain red 100.
            Assert.Equal({1.0E-6F, 1.0F, 1.0F / 2.25F, 1.0F / 6.5025F, 1.0F}, scene.C2.Take(5).ToArray(), New SingleClose())
            ' D is 1 where nothing damps, and blue 255 at (2, 0) brings it down to 0.9 or less.
            Assert.Equal(1.0F, scene.D(0))
            Assert.InRange(scene.D(2), 0.0F, 0.9F)
            ' Green pixels become sources in row order: (3, 0) with level 7, then (1, 1) with
            ' level 255.
            Assert.Equal({3, 1}, scene.SourceX)
            Assert.Equal({0, 1}, scene.SourceY)
            Assert.Equal({7, 255}, scene.SourceLevel)
            Assert.Equal(0, SceneData.FromImage(bmp, False, 0).SourceCount)
            Assert.Equal(2, SceneData.CountSources(bmp))
        End Using
        ' No image counts as no sources.
        Assert.Equal(0, SceneData.CountSources(Nothing))

        Dim canvas = SceneData.Empty(20, 10, 4, 2.0)
        ' An empty canvas with n = 2 has C2 = 1 / 2² = 0.25 everywhere.
        Assert.All(canvas.C2, Sub(c) Assert.Equal(0.25F, c))
        ' The damping rises towards the canvas side and is absent from the fifth cell inwards.
        Dim row = Enumerable.Range(0, 20).Select(Function(x) canvas.D(5 * 20 + x)).ToArray()
        Assert.True(row(0) < row(1) AndAlso row(1) < row(2) AndAlso row(2) < row(3) AndAlso row(3) < 1.0F, String.Join(" ", row))
        Assert.Equal(1.0F, row(4))
        ' Both sides damp alike, and corner cell 0 is damped exactly as much as the side cell at x
        ' = 0 in row 5.
        Assert.Equal(row(0), row(19))
        Assert.Equal(row(0), canvas.D(0))
    End Sub

    <Fact>
    Public Sub ImageSourcesDriveTheFieldAndTheIntensityGrowsThere()
        Using bmp = Image(60, 60, Color.FromArgb(100, 0, 0))
            ' Green 120 makes (10, 10) an image source in an otherwise plain medium.
            bmp.SetPixel(10, 10, Color.FromArgb(100, 120, 0))
            ' Tracking is on, so the intensity array exists; there are no object sources.
            Dim sim = Engine(SceneData.FromImage(bmp, True, 0), True, False)
            Run(sim, 20)
            Dim early = Cell(sim, sim.IntensityData, 10, 10)
            Run(sim, 40)
            Dim later = Cell(sim, sim.IntensityData, 10, 10)
            ' The intensity at the source after 60 steps must exceed that after 20, so it keeps
            ' building.
            Assert.True(early > 0 AndAlso later > early, early & " / " & later)
            Assert.NotEqual(0.0F, Cell(sim, sim.FieldData, 12, 10))
            ' Sixty steps at about half a cell per step do not reach the far corner.
            Assert.Equal(0.0F, Cell(sim, sim.IntensityData, 59, 59))
        End Using
    End Sub

    <Fact>
    Public Sub ProbesGiveASampleEveryStepAndProfiles()
        ' Five probes: a field point, an intensity point, a field line, and two integrated
        ' intensity lines that differ only in start step, the second of which is never reached in
        ' 40 steps.
        Dim probes As New List(Of ProbeSettings) From {
            New ProbeSettings With {.PosAX = 18, .PosAY = 15},
            New ProbeSettings With {.PlaceOn = ProbePlaceOn.Intensity, .Measurement = ProbeMeasurement.Intensity, .PosAX = 15, .PosAY = 12},
            New ProbeSettings With {.Kind = ProbeKind.Line, .PosAX = 5, .PosAY = 10, .PosBX = 25, .PosBY = 10},
            New ProbeSettings With {.Kind = ProbeKind.Line, .PlaceOn = ProbePlaceOn.Intensity, .Measurement = ProbeMeasurement.IntegratedIntensity,
                                    .PosAX = 5, .PosAY = 14, .PosBX = 25, .PosBY = 16, .UseStartAfterStep = True, .StartAfterStep = 20},
            New ProbeSettings With {.Kind = ProbeKind.Line, .PlaceOn = ProbePlaceOn.Intensity, .Measurement = ProbeMeasurement.IntegratedIntensity,
                                    .PosAX = 5, .PosAY = 14, .PosBX = 25, .PosBY = 16, .UseStartAfterStep = True, .StartAfterStep = 1000}}
        ' Pixels holds each probe's cells as indices into the padded arrays, which the
        ' expectations below read directly.
        Dim sampler = ProbeSampler.Build(probes, 30, 30)
        Dim sim = Engine(SceneData.Empty(30, 30, 0, 1.0), True, False, New SourceElement With {.PosX = 15, .PosY = 15, .Amplitude = 1.0})
        ' SetProbes needs a tracking engine, as the last assert shows.
        sim.SetProbes(sampler)

        ' The integrated profile sums the intensity of every step from step 20 on.
        Dim expected(sampler.Pixels(3).Length - 1) As Double
        For stepNo = 1 To 40
            ' Run(sim, 1) also prepares a frame, so the intensity read here belongs to the step
            ' just done.
            Run(sim, 1)
            If stepNo < 20 Then Continue For
            For k = 0 To expected.Length - 1
                expected(k) += sim.IntensityData(sampler.Pixels(3)(k))
            Next
        Next

        Dim samples = sim.TakeProbeSamples()
        ' Point probes give one sample per step, 40 in all; line probes give none and report
        ' through profiles instead.
        Assert.Equal({40, 40, 0, 0, 0}, samples.Select(Function(s) s.Length))
        Assert.Equal(sim.FieldData(sampler.Pixels(0)(0)), samples(0).Last())
        Assert.Equal(sim.IntensityData(sampler.Pixels(1)(0)), samples(1).Last())
        Assert.NotEqual(0.0F, samples(1).Last())
        ' Taking samples empties them, so a second call gives nothing for the first probe.
        Assert.Empty(sim.TakeProbeSamples()(0))

        Dim profiles = sim.ReadProbeProfiles()
        ' A point probe has no profile.
        Assert.Null(profiles(0))
        ' A field line profile is the current field at each of its cells.
        Assert.Equal(sampler.Pixels(2).Select(Function(p) sim.FieldData(p)), profiles(2))
        Assert.Equal(expected.Select(Function(v) CSng(v)), profiles(3), New SingleClose())
        Assert.True(profiles(3).Max() > 0)
        ' With StartAfterStep 1000 nothing has been added yet, so every value is 0.
        Assert.All(profiles(4), Sub(v) Assert.Equal(0.0F, v))

        Dim untracked = Engine(SceneData.Empty(30, 30, 0, 1.0), False, False)
        ' With tracking off, SetProbes throws InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() untracked.SetProbes(sampler))
    End Sub

    Private NotInheritable Class SingleClose
        Implements IEqualityComparer(Of Single)

        Public Overloads Function Equals(a As Single, b As Single) As Boolean Implements IEqualityComparer(Of Single).Equals
            ' The tolerance is relative, 1e-5 of |a|, and becomes absolute below 1: for a = 100
            ' the difference may be up to 0.001.
            Return Math.Abs(a - b) <= 0.00001F * Math.Max(1.0F, Math.Abs(a))
        End Function

        Public Overloads Function GetHashCode(v As Single) As Integer Implements IEqualityComparer(Of Single).GetHashCode
            ' A constant hash sends every pair to Equals, since values that count as close could
            ' otherwise hash apart.
            Return 0
        End Function
    End Class
End Class
