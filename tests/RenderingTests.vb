''' <summary>
''' Checks how engine data becomes pixels. The field maps signed values around the middle
''' colour-table entry, and the intensity maps from the first entry upward. Scheme offsets shift
''' entries, overlays add and clip per channel, and the shipped schemes load with their types. A
''' stub engine supplies cells directly in the padded layout. A table whose entry i holds i lets
''' each pixel be read as the index of the entry it picked. Gray ramps make an entry's colour equal
''' its index, so shifts from ColorLut.Build can be read off the gray level.
''' </summary>
Public Class RenderingTests

    ''' <summary>A w x h engine with the padded layout (Stride = w + 2, a zero border) and settable cells.</summary>
    Private NotInheritable Class GridEngine
        Implements IWaveEngine
        Private ReadOnly _w, _h As Integer
        ''' <summary>
        ''' Both arrays hold one padding cell on each side, (w + 2) * (h + 2) values, with the
        ''' border left at zero.
        ''' </summary>
        Private ReadOnly _field, _intensity As Single()

        Public Sub New(w As Integer, h As Integer)
            _w = w : _h = h
            ' VB array bounds are upper bounds, hence the - 1; for 4 x 3 that gives 6 * 5 = 30
            ' elements.
            _field = New Single((w + 2) * (h + 2) - 1) {}
            _intensity = New Single((w + 2) * (h + 2) - 1) {}
        End Sub

        Public Sub SetCell(x As Integer, y As Integer, field As Single, intensity As Single)
            ' Cell (x, y) sits one row and one column into the padded grid: in the 4 x 3 engine,
            ' (3, 2) is index 3 * 6 + 3 + 1 = 22.
            _field((y + 1) * (_w + 2) + x + 1) = field
            _intensity((y + 1) * (_w + 2) + x + 1) = intensity
        End Sub

        Public ReadOnly Property Description As String Implements IWaveEngine.Description
        Public ReadOnly Property Width As Integer Implements IWaveEngine.Width
            Get
                Return _w
            End Get
        End Property
        Public ReadOnly Property Height As Integer Implements IWaveEngine.Height
            Get
                Return _h
            End Get
        End Property
        Public ReadOnly Property Stride As Integer Implements IWaveEngine.Stride
            Get
                Return _w + 2
            End Get
        End Property
        Public ReadOnly Property FieldData As Single() Implements IWaveEngine.FieldData
            Get
                Return _field
            End Get
        End Property
        Public ReadOnly Property IntensityData As Single() Implements IWaveEngine.IntensityData
            Get
                Return _intensity
            End Get
        End Property
        ''' <summary>
        ''' The stepping and probe members do nothing here, so the field and intensity stay as
        ''' SetCell left them.
        ''' </summary>
        Public Sub AdvanceOneStep() Implements IWaveEngine.AdvanceOneStep
        End Sub
        Public Sub PrepareFrame(needField As Boolean, needIntensity As Boolean) Implements IWaveEngine.PrepareFrame
        End Sub
        Public Sub SetProbes(sampler As ProbeSampler) Implements IWaveEngine.SetProbes
        End Sub
        Public Sub SampleProbes() Implements IWaveEngine.SampleProbes
        End Sub
        Public Function TakeProbeSamples() As Single()() Implements IWaveEngine.TakeProbeSamples
            Return Nothing
        End Function
        Public Function ReadProbeProfiles() As Single()() Implements IWaveEngine.ReadProbeProfiles
            Return Nothing
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A table whose entry i holds i, so a pixel tells which entry it took.</summary>
    Private Shared Function IndexLut() As Integer()
        ' These are integers, not colours, so a rendered pixel equals the index of the entry
        ' chosen: 127 is the middle and 254 the top, as the asserts use.
        Return Enumerable.Range(0, ColorScheme.EntryCount).ToArray()
    End Function

    ''' <summary>A scheme whose entry i is the gray (i, i, i).</summary>
    Private Shared Function GrayRamp(schemeType As String) As ColorScheme
        ' Gray i for entry i, so after a shift the gray level of an entry tells which original
        ' entry it now shows.
        Dim colors = Enumerable.Range(0, ColorScheme.EntryCount).Select(Function(i) Color.FromArgb(i, i, i)).ToList()
        Return New ColorScheme("ramp", colors) With {.SchemeType = schemeType}
    End Function

    <Fact>
    Public Sub FieldMapsAroundTheMiddleEntryAndSaturatesAtTheEnds()
        Dim engine As New GridEngine(4, 3)
        engine.SetCell(1, 0, 0.01F, 0)
        engine.SetCell(2, 0, -0.01F, 0)
        ' 5 * 30 = 150 half tables, far past either end, so these two cells saturate at entry 254
        ' and entry 0.
        engine.SetCell(3, 2, 5.0F, 0)
        engine.SetCell(0, 2, -5.0F, 0)
        ' Pixels are row-major with index y * 4 + x, so cell (3, 2) lands at 11 and (0, 2) at 8.
        Dim pixels(11) As Integer

        FrameRenderer.RenderField(engine, IndexLut(), 30.0F, pixels, 4, 3)

        ' 0.01 * 30 = 0.3 of the half table: 127 +- 38.
        Assert.Equal({127, 165, 89, 127, 127, 127, 127, 127, 0, 127, 127, 254}, pixels)
        ' Preview size: 2 x 1 out of 4 x 3 samples cells (0, 0) and (2, 0).
        Dim preview(1) As Integer
        FrameRenderer.RenderField(engine, IndexLut(), 30.0F, preview, 2, 1)
        Assert.Equal({127, 89}, preview)
    End Sub

    <Fact>
    Public Sub IntensityMapsFromTheFirstEntryUpAndItsOffsetLiftsZero()
        Dim engine As New GridEngine(3, 1)
        engine.SetCell(1, 0, 0, 0.5F)
        engine.SetCell(2, 0, 0, 9.0F)
        Dim pixels(2) As Integer
        ' With scale 1, 0.5 gives half of 254 = 127, 9 saturates at 254, and zero stays at entry
        ' 0.
        FrameRenderer.RenderIntensity(engine, IndexLut(), 1.0F, pixels, 3, 1)
        Assert.Equal({0, 127, 254}, pixels)

        ' An intensity offset of 0.1 shifts by 25.4 of the 254 steps: zero shows gray 25.
        Dim lut = ColorLut.Build(GrayRamp(ColorScheme.SchemeTypeIntensity), False, 0.1, False, False).Argb
        FrameRenderer.RenderIntensity(engine, lut, 1.0F, pixels, 3, 1)
        ' ToBitmap turns the ARGB integers into a 3 x 1 bitmap so the colours can be read back
        ' with GetPixel.
        Using bmp = FrameRenderer.ToBitmap(pixels, 3, 1)
            Assert.Equal(Color.FromArgb(25, 25, 25).ToArgb(), bmp.GetPixel(0, 0).ToArgb())
            ' The top stays at 254 because the shifted entry is clamped at the end of the table.
            Assert.Equal(Color.FromArgb(254, 254, 254).ToArgb(), bmp.GetPixel(2, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FieldOffsetShiftsTheEntryInHalfTableUnitsAndClampsAtTheEnds()
        Dim scheme = GrayRamp(ColorScheme.SchemeTypeField)
        ' A zero offset leaves the table identical to the scheme's own entries.
        Assert.Equal(scheme.Entries.Select(Function(c) c.ToArgb()), ColorLut.Build(scheme, False, 0, False, False).Argb)
        ' 0.1 of the half table is 12.7 entries: zero shows the colour at 139.7, between 139 and 140.
        Dim up = ColorLut.Build(scheme, False, 0.1, False, False).Argb
        Assert.Equal(Color.FromArgb(140, 140, 140).ToArgb(), up(127))
        ' An offset of -1 shifts by a whole half table, 127 entries: the middle shows entry 0,
        ' which is black, and the top shows gray 127.
        Dim down = ColorLut.Build(scheme, False, -1, False, False).Argb
        Assert.Equal(Color.Black.ToArgb(), down(127))
        Assert.Equal(Color.FromArgb(127, 127, 127).ToArgb(), down(254))
    End Sub

    <Fact>
    Public Sub OverlayIsScaledAddedAndClippedPerChannel()
        Dim rgb As Byte()
        Using glow As New Bitmap(2, 1)
            glow.SetPixel(0, 0, Color.FromArgb(100, 50, 10))
            glow.SetPixel(1, 0, Color.FromArgb(100, 50, 10))
            ' ToRgbBytes gives three bytes per pixel in R, G, B order, as the next assert shows.
            rgb = FrameRenderer.ToRgbBytes(glow, 2, 1)
        End Using
        Assert.Equal(New Byte() {100, 50, 10, 100, 50, 10}, rgb)
        ' Doubling gives 200, 100, 20 for each pixel.
        Dim overlay = FrameRenderer.ScaleOverlayRgb(rgb, 2.0)
        Dim frame = {Color.FromArgb(200, 0, 0).ToArgb(), Color.FromArgb(10, 20, 30).ToArgb()}

        ' Adding to (200, 0, 0) gives 400, 100, 20, and red clips to 255. Adding to (10, 20, 30)
        ' gives 210, 120, 50, with nothing to clip.
        FrameRenderer.AddOverlay(frame, overlay, 2, 1)

        Assert.Equal({Color.FromArgb(255, 100, 20).ToArgb(), Color.FromArgb(210, 120, 50).ToArgb()}, frame)
        ' A zero scale yields no overlay at all, and AddOverlay with Nothing leaves the frame
        ' unchanged.
        Assert.Null(FrameRenderer.ScaleOverlayRgb(rgb, 0))
        FrameRenderer.AddOverlay(frame, Nothing, 2, 1)
        Assert.Equal(Color.FromArgb(210, 120, 50).ToArgb(), frame(1))
    End Sub

    <Fact>
    Public Sub ShippedDefaultSchemesLoadWithTheirTypes()
        ' Four levels up from the test output folder and then into src reaches the scheme folder
        ' in the source tree, so this path depends on the build layout.
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", ColorSchemeStore.SchemeFolderName)
        Dim errors As New List(Of String)
        ' Problems are collected in errors, which must stay empty.
        Dim schemes = ColorSchemeStore.LoadFolder(folder, errors)
        Assert.Empty(errors)
        Dim settings As New SimulationSettings()
        ' Each default scheme name in a new SimulationSettings must match exactly one loaded
        ' scheme.
        Dim field = schemes.Single(Function(s) s.Name = settings.FieldColorScheme)
        Dim intensity = schemes.Single(Function(s) s.Name = settings.IntensityColorScheme)
        Assert.Equal(ColorScheme.SchemeTypeField, field.SchemeType)
        Assert.Equal(ColorScheme.SchemeTypeIntensity, intensity.SchemeType)
        ' The field scheme shows zero at its middle entry 127 as black; the intensity scheme runs
        ' from black at 0 to white at 254.
        Assert.Equal(Color.Black.ToArgb(), field.GetEntry(127).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), intensity.GetEntry(0).ToArgb())
        Assert.Equal(Color.White.ToArgb(), intensity.GetEntry(254).ToArgb())
    End Sub
End Class
