#Region " Settings "

''' <summary>Settings of a single probe: what it measures, where it is and how its
''' display window behaves.</summary>
Partial Public NotInheritable Class ProbeSettings
    ''' <summary>
    ''' Key of the project configuration section that ListToConfig writes and ListFromConfig reads
    ''' the list of probes from.
    ''' </summary>
    Public Const SectionName As String = "probes"

    Public Const DefaultRunningWindow As Integer = 500
    ''' <summary>
    ''' Upper bound for RunningWindow, enforced both by Normalize and when reading a stored probe.
    ''' </summary>
    Public Const MaxRunningWindow As Integer = 1000000

    Public Property PlaceOn As ProbePlaceOn = ProbePlaceOn.Field
    Public Property Measurement As ProbeMeasurement = ProbeMeasurement.Amplitude
    Public Property Kind As ProbeKind = ProbeKind.Point

    ''' <summary>
    ''' Probe position A in simulation grid cells; for a line probe, B is the other end, while a
    ''' point probe uses only A.
    ''' </summary>
    Public Property PosAX As Integer = 100
    Public Property PosAY As Integer = 100
    Public Property PosBX As Integer = 300
    Public Property PosBY As Integer = 100

    Public Property BoxSize As ProbeBoxSize = ProbeBoxSize.Medium
    Public Property BoxX As Integer = 450
    Public Property BoxY As Integer = 20

    Public Property Active As Boolean = False

    ''' <summary>
    ''' ScaleMode, the auto scale flags, YMin/YMax and RunningWindow are display options only;
    ''' ProbeSampler ignores them, and CopyDisplayFrom transfers them between probes.
    ''' </summary>
    Public Property ScaleMode As ProbeScaleMode = ProbeScaleMode.Running
    Public Property AutoScaleX As Boolean = True
    Public Property AutoScaleY As Boolean = True
    Public Property YMin As Double = -1.0
    Public Property YMax As Double = 1.0
    Public Property RunningWindow As Integer = DefaultRunningWindow
    ''' <summary>
    ''' The start step only takes effect when UseStartAfterStep is set, and in the collector it only
    ''' affects point probes that accumulate integrated intensity.
    ''' </summary>
    Public Property UseStartAfterStep As Boolean = False
    Public Property StartAfterStep As Integer = 0

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, which is a full copy here because every field is a
    ''' value type.
    ''' </summary>
    Public Function Clone() As ProbeSettings
        Return DirectCast(MemberwiseClone(), ProbeSettings)
    End Function

    ''' <summary>Take over the display related settings of another probe.</summary>
    Public Sub CopyDisplayFrom(other As ProbeSettings)
        Active = other.Active
        BoxSize = other.BoxSize
        BoxX = other.BoxX
        BoxY = other.BoxY
        ScaleMode = other.ScaleMode
        AutoScaleX = other.AutoScaleX
        AutoScaleY = other.AutoScaleY
        YMin = other.YMin
        YMax = other.YMax
        RunningWindow = other.RunningWindow
        UseStartAfterStep = other.UseStartAfterStep
        StartAfterStep = other.StartAfterStep
    End Sub

    ''' <summary>Keep the settings self consistent.</summary>
    Public Sub Normalize()
        ' A probe on the field can only measure amplitude; a probe on intensity cannot, and falls
        ' back to plain intensity, so IntegratedIntensity survives only when PlaceOn is Intensity.
        If PlaceOn = ProbePlaceOn.Field Then
            Measurement = ProbeMeasurement.Amplitude
        ElseIf Measurement = ProbeMeasurement.Amplitude Then
            Measurement = ProbeMeasurement.Intensity
        End If
        ' Written as Not (YMax > YMin) rather than YMax <= YMin so that a NaN in either bound also
        ' resets the range to -1..1; equal bounds reset too.
        If Not (YMax > YMin) Then
            YMin = -1.0
            YMax = 1.0
        End If
        ' The window is clamped into 10..MaxRunningWindow, e.g. 3 becomes 10 and 2000000 becomes
        ' 1000000.
        If RunningWindow < 10 Then RunningWindow = 10
        If RunningWindow > MaxRunningWindow Then RunningWindow = MaxRunningWindow
        If StartAfterStep < 0 Then StartAfterStep = 0
    End Sub

    ''' <summary>
    ''' Any measurement other than Amplitude and IntegratedIntensity is shown as "Intensity".
    ''' </summary>
    Public Function MeasurementText() As String
        Select Case Measurement
            Case ProbeMeasurement.Amplitude
                Return "Amplitude"
            Case ProbeMeasurement.IntegratedIntensity
                Return "Integrated intensity"
            Case Else
                Return "Intensity"
        End Select
    End Function

    Public Function Title(index As Integer) As String
        ' Takes a zero-based index and shows it one-based, so index 0 gives "Probe 1 - Amplitude";
        ' invariant culture keeps the number free of locale formatting.
        Return "Probe " & (index + 1).ToString(Globalization.CultureInfo.InvariantCulture) & " - " & MeasurementText()
    End Function

    ''' <summary>
    ''' Never returns an empty list: a missing section, a missing or non-list "items" entry, or
    ''' entries that are not string-keyed dictionaries all lead to a single default probe.
    ''' </summary>
    Public Shared Function ListFromConfig(config As ProjectConfig) As List(Of ProbeSettings)
        Dim list As New List(Of ProbeSettings)
        If config.ContainsKey(SectionName) Then
            Dim section = config.GetSection(SectionName)
            Dim items As Object = Nothing
            If section.TryGetValue("items", items) Then
                Dim arr = TryCast(items, System.Collections.IEnumerable)
                ' A String is itself IEnumerable (of Char), so it is excluded explicitly;
                ' otherwise a text value under "items" would be walked character by character.
                If arr IsNot Nothing AndAlso Not (TypeOf items Is String) Then
                    For Each element In arr
                        Dim d = TryCast(element, Dictionary(Of String, Object))
                        If d IsNot Nothing Then
                            list.Add(FromDictionary(d))
                        End If
                    Next
                End If
            End If
        End If
        If list.Count = 0 Then
            list.Add(New ProbeSettings)
        End If
        Return list
    End Function

    ''' <summary>
    ''' Stores the probe count next to the items; ListFromConfig relies only on "items" and does not
    ''' read "count" back.
    ''' </summary>
    Public Shared Sub ListToConfig(probes As List(Of ProbeSettings),
                                   config As ProjectConfig)
        Dim section = config.GetSection(SectionName)
        Dim items As New List(Of Object)
        For Each probe In probes
            items.Add(probe.ToDictionary())
        Next
        section("count") = items.Count
        section("items") = items
    End Sub

    ''' <summary>
    ''' Enumerations are stored as lower-case text tokens that FromDictionary maps back; a value
    ''' matching no listed case is written with the fallback token, e.g. "medium" for the box size.
    ''' </summary>
    Private Function ToDictionary() As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        d("active") = Active
        d("place_on") = If(PlaceOn = ProbePlaceOn.Field, "field", "intensity")
        Select Case Measurement
            Case ProbeMeasurement.Amplitude
                d("measurement") = "amplitude"
            Case ProbeMeasurement.IntegratedIntensity
                d("measurement") = "integrated_intensity"
            Case Else
                d("measurement") = "intensity"
        End Select
        d("probe_type") = If(Kind = ProbeKind.Line, "line", "point")
        d("ax") = PosAX
        d("ay") = PosAY
        d("bx") = PosBX
        d("by") = PosBY
        Select Case BoxSize
            Case ProbeBoxSize.Tiny : d("box_size") = "tiny"
            Case ProbeBoxSize.Small : d("box_size") = "small"
            Case ProbeBoxSize.Large : d("box_size") = "large"
            Case ProbeBoxSize.ExtraLarge : d("box_size") = "extra_large"
            Case Else : d("box_size") = "medium"
        End Select
        d("box_x") = BoxX
        d("box_y") = BoxY
        d("scale_mode") = If(ScaleMode = ProbeScaleMode.Full, "full", "running")
        d("auto_scale_x") = AutoScaleX
        d("auto_scale_y") = AutoScaleY
        d("y_min") = YMin
        d("y_max") = YMax
        d("running_window") = RunningWindow
        d("use_start_after_step") = UseStartAfterStep
        d("start_after_step") = StartAfterStep
        Return d
    End Function

    ''' <summary>
    ''' Every value has a fallback, so a partial dictionary still yields a usable probe; Normalize
    ''' runs last because the stored measurement and placement may contradict each other.
    ''' </summary>
    Private Shared Function FromDictionary(d As Dictionary(Of String, Object)) As ProbeSettings
        Dim probe As New ProbeSettings
        ' A stored probe without a Boolean "active" entry loads as active, unlike a newly
        ' constructed probe, which starts inactive.
        probe.Active = ReadBool(d, "active", True)
        probe.PlaceOn = If(ReadText(d, "place_on", "field") = "intensity",
                           ProbePlaceOn.Intensity, ProbePlaceOn.Field)
        ' Unknown or missing measurement tokens become Amplitude, and Normalize then corrects that
        ' to Intensity when the probe is placed on intensity.
        Select Case ReadText(d, "measurement", "amplitude")
            Case "intensity" : probe.Measurement = ProbeMeasurement.Intensity
            Case "integrated_intensity" : probe.Measurement = ProbeMeasurement.IntegratedIntensity
            Case Else : probe.Measurement = ProbeMeasurement.Amplitude
        End Select
        probe.Kind = If(ReadText(d, "probe_type", "point") = "line",
                        ProbeKind.Line, ProbeKind.Point)
        probe.PosAX = ReadInt(d, "ax", 100, 0, 100000)
        probe.PosAY = ReadInt(d, "ay", 100, 0, 100000)
        probe.PosBX = ReadInt(d, "bx", 300, 0, 100000)
        probe.PosBY = ReadInt(d, "by", 100, 0, 100000)
        Select Case ReadText(d, "box_size", "medium")
            Case "tiny" : probe.BoxSize = ProbeBoxSize.Tiny
            Case "small" : probe.BoxSize = ProbeBoxSize.Small
            Case "large" : probe.BoxSize = ProbeBoxSize.Large
            Case "extra_large" : probe.BoxSize = ProbeBoxSize.ExtraLarge
            Case Else : probe.BoxSize = ProbeBoxSize.Medium
        End Select
        probe.BoxX = ReadInt(d, "box_x", 450, 0, 100000)
        probe.BoxY = ReadInt(d, "box_y", 20, 0, 100000)
        probe.ScaleMode = If(ReadText(d, "scale_mode", "running") = "full",
                             ProbeScaleMode.Full, ProbeScaleMode.Running)
        probe.AutoScaleX = ReadBool(d, "auto_scale_x", True)
        probe.AutoScaleY = ReadBool(d, "auto_scale_y", True)
        probe.YMin = ReadDouble(d, "y_min", -1.0, -1.0E30, 1.0E30)
        probe.YMax = ReadDouble(d, "y_max", 1.0, -1.0E30, 1.0E30)
        probe.RunningWindow = ReadInt(d, "running_window", DefaultRunningWindow, 10, MaxRunningWindow)
        probe.UseStartAfterStep = ReadBool(d, "use_start_after_step", False)
        probe.StartAfterStep = ReadInt(d, "start_after_step", 0, 0, 1000000000)
        probe.Normalize()
        Return probe
    End Function

    ''' <summary>
    ''' Any non-null value is turned into text with the invariant culture, so numbers stored under a
    ''' text key still compare as text; a missing key or a null value gives the fallback.
    ''' </summary>
    Private Shared Function ReadText(d As Dictionary(Of String, Object),
                                     key As String, fallback As String) As String
        Dim value As Object = Nothing
        If d.TryGetValue(key, value) AndAlso value IsNot Nothing Then
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Only a value whose runtime type is Boolean counts; a text "true" or the number 1 gives the
    ''' fallback instead.
    ''' </summary>
    Private Shared Function ReadBool(d As Dictionary(Of String, Object),
                                     key As String, fallback As Boolean) As Boolean
        Dim value As Object = Nothing
        If d.TryGetValue(key, value) AndAlso TypeOf value Is Boolean Then
            Return Convert.ToBoolean(value)
        End If
        Return fallback
    End Function

End Class

#End Region

#Region " Per run sampling "

''' <summary>Growing series of samples of one probe.</summary>
Friend NotInheritable Class ProbeSeries
    ''' <summary>
    ''' Starts with room for 1024 samples; only the first _count entries are valid.
    ''' </summary>
    Private _values(1023) As Single
    Private _count As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    ''' <summary>
    ''' Exposes the whole backing buffer, including the unused tail, so readers must stop at Count;
    ''' the array is replaced when the series grows.
    ''' </summary>
    Public ReadOnly Property Values As Single()
        Get
            Return _values
        End Get
    End Property

    Public ReadOnly Property LastValue As Single
        Get
            ' NaN signals an empty series instead of throwing.
            If _count = 0 Then Return Single.NaN
            Return _values(_count - 1)
        End Get
    End Property

    Public Sub Add(items As Single())
        If items Is Nothing OrElse items.Length = 0 Then Return
        Dim needed = _count + items.Length
        If needed > _values.Length Then
            ' Grows to at least double the old capacity, e.g. with 1000 samples stored and 100
            ' added, needed is 1100 and the buffer grows from 1024 to max(1100, 2048) = 2048
            ' entries, so repeated small additions copy rarely.
            Dim bigger(Math.Max(needed, _values.Length * 2) - 1) As Single
            Array.Copy(_values, bigger, _count)
            _values = bigger
        End If
        Array.Copy(items, 0, _values, _count, items.Length)
        _count = needed
    End Sub

    ''' <summary>
    ''' Keeps the allocated buffer; only the logical length is reset.
    ''' </summary>
    Public Sub Clear()
        _count = 0
    End Sub
End Class

''' <summary>Collected data (series or profile) belonging to one probe.</summary>
Friend NotInheritable Class ProbeTrace
    ''' <summary>
    ''' Latest profile of a line probe as handed over by SetProfile; the array reference is kept,
    ''' not copied.
    ''' </summary>
    Private _profile As Single()
    Private _profileLength As Double

    Public ReadOnly Series As New ProbeSeries
    ''' <summary>
    ''' Step count at the time of the latest sample or profile, set by ProbeCollector.
    ''' </summary>
    Public Property StepsSampled As Integer

    Public ReadOnly Property Profile As Single()
        Get
            Return _profile
        End Get
    End Property

    Public ReadOnly Property ProfileLength As Double
        Get
            Return _profileLength
        End Get
    End Property

    Public Sub SetProfile(values As Single(), length As Double)
        _profile = values
        _profileLength = length
    End Sub
End Class

''' <summary>Snapshot of probe data delivered to the GUI update loop.</summary>
Friend NotInheritable Class ProbeUpdate
    ''' <summary>
    ''' Samples, Profiles and Lengths are indexed by probe number, the same order as the probe list
    ''' given to ProbeSampler.Build.
    ''' </summary>
    Public ReadOnly Samples As Single()()
    Public ReadOnly Profiles As Single()()
    Public ReadOnly Lengths As Double()
    Public ReadOnly StepsDone As Integer

    Public Sub New(samples As Single()(), profiles As Single()(),
                   lengths As Double(), stepsDone As Integer)
        Me.Samples = samples
        Me.Profiles = profiles
        Me.Lengths = lengths
        Me.StepsDone = stepsDone
    End Sub
End Class

''' <summary>Precomputed sampling definitions of a set of probes: where each probe
''' has to be sampled each simulation step.</summary>
Friend NotInheritable Class ProbeSampler
    ''' <summary>
    ''' All arrays below are parallel and indexed by probe number; Count is the number of probes.
    ''' </summary>
    Public ReadOnly Count As Integer
    ''' <summary>
    ''' For each probe, the padded buffer indexes to read: one entry for a point probe, the cells
    ''' along the line for a line probe.
    ''' </summary>
    Public ReadOnly Pixels As Integer()()
    Public ReadOnly IsProfile As Boolean()
    Public ReadOnly UseIntensity As Boolean()
    ''' <summary>
    ''' Cumulative is set only for point probes measuring integrated intensity, Integrate only for
    ''' such line probes; ProbeCollector keeps running totals for the cumulative ones.
    ''' </summary>
    Public ReadOnly Cumulative As Boolean()
    Public ReadOnly Integrate As Boolean()
    Public ReadOnly Lengths As Double()
    ''' <summary>
    ''' These three summary flags let callers skip whole phases, e.g. ProbeCollector.Collect returns
    ''' at once when no point probe exists.
    ''' </summary>
    Public ReadOnly NeedsIntensity As Boolean
    Public ReadOnly HasSeries As Boolean
    Public ReadOnly HasProfiles As Boolean
    Public ReadOnly UseStartAfterStep As Boolean()
    Public ReadOnly StartAfterStep As Integer()

    Private Sub New(pixels As Integer()(), isProfile As Boolean(), useIntensity As Boolean(),
                    cumulative As Boolean(), integrate As Boolean(), lengths As Double(),
                    useStartAfterStep As Boolean(), startAfterStep As Integer())
        Count = pixels.Length
        Me.Pixels = pixels
        Me.IsProfile = isProfile
        Me.UseIntensity = useIntensity
        Me.Cumulative = cumulative
        Me.Integrate = integrate
        Me.Lengths = lengths
        Me.UseStartAfterStep = useStartAfterStep
        Me.StartAfterStep = startAfterStep
        ' NeedsIntensity is set if any probe reads intensity; every probe counts either as a
        ' profile or as a series, so with at least one probe at least one of HasProfiles and
        ' HasSeries is set.
        For i = 0 To Count - 1
            If useIntensity(i) Then NeedsIntensity = True
            If isProfile(i) Then
                HasProfiles = True
            Else
                HasSeries = True
            End If
        Next
    End Sub

    ''' <summary>Build the sampling definitions of the probes. w and h are the
    ''' simulation area dimensions, used to clamp the coordinates.
    ''' Data buffers carry a one pixel border, so grid cell (x, y) maps onto the
    ''' padded array index (y + 1) * (w + 2) + (x + 1).</summary>
    Public Shared Function Build(probes As IList(Of ProbeSettings),
                                 w As Integer, h As Integer) As ProbeSampler
        Dim count = probes.Count
        Dim pixels(count - 1)() As Integer
        Dim isProfile(count - 1) As Boolean
        Dim useIntensity(count - 1) As Boolean
        Dim cumulative(count - 1) As Boolean
        Dim integrate(count - 1) As Boolean
        Dim lengths(count - 1) As Double
        Dim useStartAfterStep(count - 1) As Boolean
        Dim startAfterStep(count - 1) As Integer

        ' Row stride of the padded buffers: w cells plus one border cell on each side.
        Dim stride = w + 2

        For i = 0 To count - 1
            Dim probe = probes(i)
            ' Positions are clamped into the grid, so a stored position beyond the current area
            ' lands on the last row or column instead of outside the buffer.
            Dim x0 = Clamp(probe.PosAX, w - 1)
            Dim y0 = Clamp(probe.PosAY, h - 1)
            Dim integrateProbe = (probe.Measurement = ProbeMeasurement.IntegratedIntensity)
            If probe.Kind = ProbeKind.Line Then
                Dim x1 = Clamp(probe.PosBX, w - 1)
                Dim y1 = Clamp(probe.PosBY, h - 1)
                pixels(i) = LinePixels(x0, y0, x1, y1, stride)
                isProfile(i) = True
                integrate(i) = integrateProbe
                Dim dx As Double = x1 - x0, dy As Double = y1 - y0
                ' Euclidean length of the clamped line in cells, e.g. from (0, 0) to (3, 4) gives
                ' 5, delivered with the profile.
                lengths(i) = Math.Sqrt(dx * dx + dy * dy)
            Else
                ' With w = 400 the stride is 402, so cell (10, 5) maps to index 6 * 402 + 11 =
                ' 2423.
                pixels(i) = {(y0 + 1) * stride + (x0 + 1)}
                cumulative(i) = integrateProbe
            End If
            ' Both Intensity and IntegratedIntensity read the intensity data; only Amplitude reads
            ' the field.
            useIntensity(i) = (probe.Measurement <> ProbeMeasurement.Amplitude)
            useStartAfterStep(i) = probe.UseStartAfterStep
            startAfterStep(i) = probe.StartAfterStep
        Next

        Return New ProbeSampler(pixels, isProfile, useIntensity, cumulative,
                                integrate, lengths, useStartAfterStep, startAfterStep)
    End Function

    Private Shared Function Clamp(value As Integer, maxValue As Integer) As Integer
        If value < 0 Then Return 0
        If value > maxValue Then Return maxValue
        Return value
    End Function

    ''' <summary>Grid cells of a line (Bresenham) between two points, given as
    ''' padded array indexes.</summary>
    Private Shared Function LinePixels(x0 As Integer, y0 As Integer,
                                       x1 As Integer, y1 As Integer, stride As Integer) As Integer()
        Dim list As New List(Of Integer)
        Dim dx = Math.Abs(x1 - x0)
        ' dy is kept negative so that the single error term err = dx + dy decides both steps; the
        ' walk includes both end points and yields max(|dx|, |dy|) + 1 cells.
        Dim dy = -Math.Abs(y1 - y0)
        Dim sx = If(x0 < x1, 1, -1)
        Dim sy = If(y0 < y1, 1, -1)
        Dim err = dx + dy
        Do
            list.Add((y0 + 1) * stride + (x0 + 1))
            If x0 = x1 AndAlso y0 = y1 Then Exit Do
            Dim e2 = 2 * err
            ' Example from (0, 0) to (3, 1): err starts at 2, and the walk visits (0, 0), (1, 0),
            ' (2, 1), (3, 1), stepping x each time and y once when e2 = 2 is not above dx = 3.
            If e2 >= dy Then
                err += dy
                x0 += sx
            End If
            If e2 <= dx Then
                err += dx
                y0 += sy
            End If
        Loop
        Return list.ToArray()
    End Function

    ''' <summary>Value of a single point probe from a padded data array.</summary>
    Public Function Compute(probeIndex As Integer, data As Single()) As Single
        If data Is Nothing Then Return 0.0F
        Return data(Pixels(probeIndex)(0))
    End Function
End Class

''' <summary>Accumulates probe samples and profiles between two GUI updates.</summary>
Friend NotInheritable Class ProbeCollector
    ''' <summary>
    ''' Traces hold the whole run; _pending holds point samples and _fresh marks new profiles since
    ''' the last TakeForUi.
    ''' </summary>
    Public ReadOnly Traces() As ProbeTrace
    Private ReadOnly _sampler As ProbeSampler
    ''' <summary>
    ''' Running sums of the cumulative point probes, carried across calls to Collect.
    ''' </summary>
    Private ReadOnly _totals() As Double
    Private ReadOnly _pending As New List(Of List(Of Single))
    Private ReadOnly _fresh() As Boolean
    ''' <summary>
    ''' Step count recorded by the latest Collect or CollectProfiles; Collect numbers its new
    ''' samples from it.
    ''' </summary>
    Private _lastStepsDone As Integer

    Public Sub New(sampler As ProbeSampler)
        _sampler = sampler
        ReDim Traces(sampler.Count - 1)
        ReDim _totals(sampler.Count - 1)
        ReDim _fresh(sampler.Count - 1)
        For i = 0 To sampler.Count - 1
            Traces(i) = New ProbeTrace
            _pending.Add(New List(Of Single))
        Next
    End Sub

    ''' <summary>Read the point probe samples gathered by the engine.</summary>
    Public Sub Collect(engine As IWaveEngine, stepsDone As Integer)
        ' TakeProbeSamples is not called at all without a point probe, so any samples the engine
        ' holds stay there.
        If Not _sampler.HasSeries Then Return
        Dim samples = engine.TakeProbeSamples()
        Dim baseStep = _lastStepsDone
        For i = 0 To _sampler.Count - 1
            If _sampler.IsProfile(i) OrElse i >= samples.Length Then Continue For
            Dim values = samples(i)
            If values Is Nothing OrElse values.Length = 0 Then Continue For
            If _sampler.Cumulative(i) Then
                Dim mask = _sampler.UseStartAfterStep(i)
                Dim after = _sampler.StartAfterStep(i)
                For j = 0 To values.Length - 1
                    ' Sample j is taken as step baseStep + j + 1; with baseStep 100 and a start
                    ' step of 103, the samples of steps 101 and 102 are zeroed and reset the
                    ' total, and accumulation starts at step 103.
                    If mask AndAlso baseStep + j + 1 < after Then
                        _totals(i) = 0.0
                        values(j) = 0.0F
                    Else
                        _totals(i) += values(j)
                        ' Cumulative values are overwritten in the engine's array with the running
                        ' total, so both the series and the pending list receive sums rather than
                        ' raw samples.
                        values(j) = CSng(_totals(i))
                    End If
                Next
            End If
            ' Series.Add and AddRange both copy the values, so the engine's array is not retained.
            Traces(i).Series.Add(values)
            Traces(i).StepsSampled = stepsDone
            _pending(i).AddRange(values)
        Next
        _lastStepsDone = stepsDone
    End Sub

    ''' <summary>Read the current profile of the line probes.</summary>
    Public Sub CollectProfiles(engine As IWaveEngine, stepsDone As Integer)
        If Not _sampler.HasProfiles Then Return
        Dim profiles = engine.ReadProbeProfiles()
        For i = 0 To _sampler.Count - 1
            ' Skips point probes, probes the engine returned no profile for, and missing entries;
            ' the And/Or grouping keeps profiles(i) from being read when i is out of range.
            If Not (_sampler.IsProfile(i) AndAlso i < profiles.Length) OrElse profiles(i) Is Nothing Then Continue For
            Traces(i).SetProfile(profiles(i), _sampler.Lengths(i))
            Traces(i).StepsSampled = stepsDone
            _fresh(i) = True
        Next
        ' Also moves the base step that the next Collect numbers its samples from.
        _lastStepsDone = stepsDone
    End Sub

    ''' <summary>Hand over the data collected since the previous call so the GUI
    ''' update loop can forward it to the displays.</summary>
    Public Function TakeForUi() As ProbeUpdate
        Dim count = _sampler.Count
        Dim samples(count - 1)() As Single
        Dim profiles(count - 1)() As Single
        For i = 0 To count - 1
            ' Each probe gets an array even when nothing is pending (then empty), whereas its
            ' profile stays Nothing unless a new one arrived since the last call.
            samples(i) = _pending(i).ToArray()
            _pending(i).Clear()
            If _fresh(i) Then
                profiles(i) = Traces(i).Profile
                _fresh(i) = False
            End If
        Next
        ' The Lengths array is the sampler's own instance, not a copy.
        Return New ProbeUpdate(samples, profiles, _sampler.Lengths, _lastStepsDone)
    End Function
End Class

#End Region
