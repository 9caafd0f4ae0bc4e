' Holds the editable settings for one wave source and turns them into the concrete SourceElement
' list used by a run. Normalize keeps the user-facing values in range, and GenerateElements calls
' it before expanding a single point or a centred grid, with optional per-element random jitter.
' ListToConfig and ListFromConfig save and load a whole list of sources under one ProjectConfig
' section, using ToDictionary and FromDictionary. Loading brings back the saved elements as they
' were stored and does not regenerate them, so a random layout from an earlier run survives a
' reload.
Imports System.Globalization

''' <summary>
''' Defines one user-visible source entry.
''' A single source is stored as one element.
''' A composite source expands into a grid of elements during simulation setup.
''' </summary>
Partial Public NotInheritable Class SourceSettings
    ''' <summary>
    ''' Key of the ProjectConfig section that ListToConfig writes and ListFromConfig reads.
    ''' </summary>
    Public Const SectionName As String = "object_sources"

    Public Property Name As String = "Source 1"
    Public Property MainType As SourceMainType = SourceMainType.Simple
    Public Property PosX As Integer = 100
    Public Property PosY As Integer = 100
    ''' <summary>
    ''' A new instance defaults to False, but FromDictionary treats a missing "has_position" key as
    ''' True.
    ''' </summary>
    Public Property HasPosition As Boolean = False
    Public Property SourceOn As Boolean = True
    Public Property DetachSource As Boolean = False
    Public Property DetachAfterSteps As Integer = 1000
    Public Property Frequency As Double = 100R
    Public Property Amplitude As Integer = 100
    Public Property PhaseDeg As Integer = 0
    Public Property Mode As SourceMode = SourceMode.Continuous
    Public Property PulseShape As SourcePulseShape = SourcePulseShape.Gaussian
    Public Property PulseWidthCycles As Integer = 10
    Public Property OffStateCycles As Integer = 10
    Public Property ArraySizeX As Integer = 1
    Public Property ArraySizeY As Integer = 1
    Public Property SpacingX As Integer = 10
    Public Property SpacingY As Integer = 10
    Public Property CompositeMode As SourceCompositeMode = SourceCompositeMode.InheritFromSingle
    Public Property RandomizeFrequency As Boolean = False
    Public Property RandomizeFrequencyAmount As Integer = 0
    Public Property RandomizePhase As Boolean = False
    Public Property RandomizePhaseAmount As Integer = 0
    Public Property RandomizeOffWidth As Boolean = False
    Public Property RandomizeOffWidthAmount As Integer = 0
    Public Property RandomizePosition As Boolean = False
    Public Property RandomizePositionAmount As Integer = 0

    ''' <summary>
    ''' Derived data: GenerateElements replaces this list as a whole, and FromDictionary fills it
    ''' from the saved "elements" entries.
    ''' </summary>
    Public Property Elements As List(Of SourceElement) = New List(Of SourceElement)()

    ''' <summary>
    ''' MemberwiseClone copies every property value, including the reference to Elements, so the
    ''' list is then swapped for a fresh one filled with each element's Clone(). Without that,
    ''' adding or removing elements on the copy would change the original's list too.
    ''' </summary>
    Public Function Clone() As SourceSettings
        Dim copy As SourceSettings = DirectCast(MemberwiseClone(), SourceSettings)
        copy.Elements = New List(Of SourceElement)()
        For Each element As SourceElement In Elements
            copy.Elements.Add(element.Clone())
        Next

        Return copy
    End Function

    ''' <summary>
    ''' Clamps the user-facing values into their working ranges; for example, a frequency of 300.456
    ''' rounds to 300.46 and then caps at 255. Spacing and the randomize amounts are left as they
    ''' are.
    ''' </summary>
    Public Sub Normalize()
        Frequency = Math.Round(Frequency, 2)
        If Frequency < 1.0R Then Frequency = 1.0R
        If Frequency > 255.0R Then Frequency = 255.0R
        If Amplitude < 0 Then Amplitude = 0
        If Amplitude > 100 Then Amplitude = 100
        If PhaseDeg < -180 Then PhaseDeg = -180
        If PhaseDeg > 180 Then PhaseDeg = 180
        If PulseWidthCycles < 1 Then PulseWidthCycles = 1
        If OffStateCycles < 1 Then OffStateCycles = 1
        If ArraySizeX < 1 Then ArraySizeX = 1
        If ArraySizeY < 1 Then ArraySizeY = 1
        If DetachAfterSteps < 0 Then DetachAfterSteps = 0
    End Sub

    ''' <summary>
    ''' Normalize runs first so the expansion works with clamped values. A Simple source yields one
    ''' element at PosX, PosY and never reads rng. The new list is assigned only at the end, so
    ''' earlier elements are discarded.
    ''' </summary>
    Public Sub GenerateElements(rng As Random)
        Normalize()
        Dim generated As List(Of SourceElement) = New List(Of SourceElement)()
        If MainType = SourceMainType.Simple Then
            generated.Add(MakeBaseElement(PosX, PosY))
        Else
            Dim cols As Integer = ArraySizeX
            Dim rows As Integer = ArraySizeY
            ' Jitter of any kind applies only in the InheritAndRandomize composite mode. In
            ' InheritFromSingle mode every grid element copies the base values.
            Dim allowRandomize As Boolean = (CompositeMode = SourceCompositeMode.InheritAndRandomize)
            For row As Integer = 0 To rows - 1
                For col As Integer = 0 To cols - 1
                    ' Offsets are centred on PosX, PosY: with 3 columns and spacing 10 they are
                    ' -10, 0 and +10. With 2 columns and spacing 5 the raw values are -2.5 and
                    ' 2.5, which CInt rounds to even, giving -2 and 2.
                    Dim finalX As Integer = PosX + CInt((col - (cols - 1) / 2.0R) * SpacingX)
                    Dim finalY As Integer = PosY + CInt((row - (rows - 1) / 2.0R) * SpacingY)
                    If allowRandomize AndAlso RandomizePosition AndAlso RandomizePositionAmount > 0 Then
                        ' X and Y take separate draws, each a whole number in [-amount, amount].
                        finalX += RandomInt(rng, RandomizePositionAmount)
                        finalY += RandomInt(rng, RandomizePositionAmount)
                    End If

                    Dim element As SourceElement = MakeBaseElement(finalX, finalY)
                    If allowRandomize AndAlso RandomizeFrequency AndAlso RandomizeFrequencyAmount > 0 Then
                        ' The jitter is a whole number added to Frequency, and the result is
                        ' clamped to [1, 255]. For example, a base of 250 with a draw of +8 gives
                        ' 258, which is stored as 255.
                        element.Level = Math.Max(1.0R, Math.Min(255.0R, Math.Round(Frequency + RandomInt(rng, RandomizeFrequencyAmount), 2)))
                    End If

                    If allowRandomize AndAlso RandomizePhase AndAlso RandomizePhaseAmount > 0 Then
                        ' The jitter is applied and clamped in degrees, and only then converted to
                        ' radians, so the phase stays within ±π.
                        Dim randPhaseDeg As Integer = Clamp(PhaseDeg + RandomInt(rng, RandomizePhaseAmount), -180, 180)
                        element.PhaseRad = randPhaseDeg * Math.PI / 180R
                    End If

                    If allowRandomize AndAlso RandomizeOffWidth AndAlso RandomizeOffWidthAmount > 0 Then
                        ' The off width never drops below 1 cycle. The element also records the
                        ' jitter amount, while OffWidthBase keeps the unjittered OffStateCycles
                        ' set in MakeBaseElement.
                        element.OffWidthCycles = Math.Max(1, OffStateCycles + RandomInt(rng, RandomizeOffWidthAmount))
                        element.RandomizeOffWidthAmount = RandomizeOffWidthAmount
                    End If

                    generated.Add(element)
                Next
            Next
        End If
        Elements = generated
    End Sub

    ''' <summary>
    ''' Converts user units to element units. Amplitude as a percentage becomes a fraction (75
    ''' becomes 0.75), phase in degrees becomes radians (90 becomes π/2), and Frequency is stored as
    ''' Level. DetachAfterStep is -1 when detaching is off.
    ''' </summary>
    Private Function MakeBaseElement(x As Integer, y As Integer) As SourceElement
        Dim element As SourceElement = New SourceElement()
        element.PosX = x
        element.PosY = y
        element.Level = Frequency
        element.Amplitude = Amplitude / 100R
        element.PhaseRad = PhaseDeg * Math.PI / 180R
        element.Mode = Mode
        element.PulseShape = PulseShape
        element.OnWidthCycles = PulseWidthCycles
        element.OffWidthCycles = OffStateCycles
        element.OffWidthBase = OffStateCycles
        element.RandomizeOffWidthAmount = 0
        element.DetachAfterStep = If(DetachSource, DetachAfterSteps, -1)
        Return element
    End Function

    ''' <summary>
    ''' Random.Next excludes its upper bound, so amount + 1 makes the range symmetric and inclusive:
    ''' an amount of 3 gives one of the 7 values from -3 to 3. A non-positive amount returns 0
    ''' without drawing, so the generator's sequence is left untouched.
    ''' </summary>
    Friend Shared Function RandomInt(rng As Random, amount As Integer) As Integer
        If amount <= 0 Then Return 0
        Return rng.Next(-amount, amount + 1)
    End Function

    Private Shared Function Clamp(value As Integer, minValue As Integer, maxValue As Integer) As Integer
        Return Math.Max(minValue, Math.Min(maxValue, value))
    End Function

    ''' <summary>
    ''' Returns an empty list when the section or its "items" key is missing. A string also counts
    ''' as IEnumerable, so it is rejected explicitly. Entries that are not dictionaries are skipped
    ''' without error.
    ''' </summary>
    Public Shared Function ListFromConfig(config As ProjectConfig) As List(Of SourceSettings)
        Dim result As List(Of SourceSettings) = New List(Of SourceSettings)()
        If config.ContainsKey(SectionName) Then
            Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
            Dim raw As Object = Nothing
            If section.TryGetValue("items", raw) Then
                Dim items As IEnumerable = TryCast(raw, IEnumerable)
                If items IsNot Nothing AndAlso Not TypeOf raw Is String Then
                    For Each item As Object In items
                        Dim dict As Dictionary(Of String, Object) = TryCast(item, Dictionary(Of String, Object))
                        If dict IsNot Nothing Then
                            result.Add(FromDictionary(dict))
                        End If
                    Next
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Only the "count" and "items" keys of the section are assigned, and any other keys in it are
    ''' kept. Each source's current Elements are written too, so a source should be expanded before
    ''' saving if its elements are wanted.
    ''' </summary>
    Public Shared Sub ListToConfig(sources As List(Of SourceSettings), config As ProjectConfig)
        Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
        Dim items As List(Of Object) = New List(Of Object)()
        For Each source As SourceSettings In sources
            items.Add(source.ToDictionary())
        Next
        section("count") = items.Count
        section("items") = items
    End Sub

    ''' <summary>
    ''' Enum values are written as lowercase text, and each is read back by FromDictionary. Anything
    ''' other than Composite is written as "single", and likewise for the other two-valued choices.
    ''' Element amplitude is stored as a fraction and phase in radians, not in the percentage and
    ''' degrees used by the settings fields.
    ''' </summary>
    Private Function ToDictionary() As Dictionary(Of String, Object)
        Dim d As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
        d("name") = Name
        d("main_type") = If(MainType = SourceMainType.Composite, "composite", "single")
        d("x") = PosX
        d("y") = PosY
        d("has_position") = HasPosition
        d("source_on") = SourceOn
        d("detach_source") = DetachSource
        d("detach_after_steps") = DetachAfterSteps
        d("frequency") = Math.Round(Frequency, 2)
        d("amplitude") = Amplitude
        d("phase_deg") = PhaseDeg
        d("mode") = If(Mode = SourceMode.Pulsed, "pulsed", "continuous")
        d("pulse_shape") = If(PulseShape = SourcePulseShape.SmoothedSquare, "smoothed_square", "gaussian")
        d("pulse_width_cycles") = PulseWidthCycles
        d("off_state_cycles") = OffStateCycles
        d("array_size_x") = ArraySizeX
        d("array_size_y") = ArraySizeY
        d("spacing_x") = SpacingX
        d("spacing_y") = SpacingY
        d("composite_mode") = If(CompositeMode = SourceCompositeMode.InheritAndRandomize, "randomize", "inherit")
        d("randomize_frequency") = RandomizeFrequency
        d("randomize_frequency_amount") = RandomizeFrequencyAmount
        d("randomize_phase") = RandomizePhase
        d("randomize_phase_amount") = RandomizePhaseAmount
        d("randomize_off_width") = RandomizeOffWidth
        d("randomize_off_width_amount") = RandomizeOffWidthAmount
        d("randomize_position") = RandomizePosition
        d("randomize_position_amount") = RandomizePositionAmount
        Dim elementList As List(Of Object) = New List(Of Object)()
        For Each element As SourceElement In Elements
            Dim elementDict As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
            elementDict("x") = element.PosX
            elementDict("y") = element.PosY
            elementDict("level") = element.Level
            elementDict("amplitude") = element.Amplitude
            elementDict("phase_rad") = element.PhaseRad
            elementDict("mode") = If(element.Mode = SourceMode.Pulsed, "pulsed", "continuous")
            elementDict("pulse_shape") = If(element.PulseShape = SourcePulseShape.SmoothedSquare, "smoothed_square", "gaussian")
            elementDict("on_width_cycles") = element.OnWidthCycles
            elementDict("off_width_cycles") = element.OffWidthCycles
            elementDict("off_width_base") = element.OffWidthBase
            elementDict("randomize_off_width_amount") = element.RandomizeOffWidthAmount
            elementDict("detach_after_step") = element.DetachAfterStep
            elementList.Add(elementDict)
        Next

        d("elements") = elementList
        Return d
    End Function

    ''' <summary>
    ''' Starts from a default instance, so any missing key falls back to the constructor default or
    ''' to the literal given here. ReadInt and ReadDouble are passed a fallback and a range for each
    ''' key. Text choices pick the non-default enum only on an exact match, such as "composite" or
    ''' "pulsed", and any other text gives the default.
    ''' </summary>
    Private Shared Function FromDictionary(d As Dictionary(Of String, Object)) As SourceSettings
        Dim result As SourceSettings = New SourceSettings()
        result.Name = ReadText(d, "name", result.Name)
        result.MainType = If(ReadText(d, "main_type", "single") = "composite", SourceMainType.Composite, SourceMainType.Simple)
        result.PosX = ReadInt(d, "x", result.PosX, -1000000, 1000000)
        result.PosY = ReadInt(d, "y", result.PosY, -1000000, 1000000)
        result.HasPosition = ReadBool(d, "has_position", True)
        result.SourceOn = ReadBool(d, "source_on", True)
        result.DetachSource = ReadBool(d, "detach_source", False)
        result.DetachAfterSteps = ReadInt(d, "detach_after_steps", result.DetachAfterSteps, 0, 1000000000)
        ' Rounded to 2 decimals here as well, so a loaded frequency keeps the same precision as
        ' Normalize and ToDictionary.
        result.Frequency = Math.Round(ReadDouble(d, "frequency", result.Frequency, 1.0R, 255.0R), 2)
        result.Amplitude = ReadInt(d, "amplitude", result.Amplitude, 0, 100)
        result.PhaseDeg = ReadInt(d, "phase_deg", result.PhaseDeg, -180, 180)
        result.Mode = If(ReadText(d, "mode", "continuous") = "pulsed", SourceMode.Pulsed, SourceMode.Continuous)
        result.PulseShape = If(ReadText(d, "pulse_shape", "gaussian") = "smoothed_square", SourcePulseShape.SmoothedSquare, SourcePulseShape.Gaussian)
        result.PulseWidthCycles = ReadInt(d, "pulse_width_cycles", result.PulseWidthCycles, 1, 1000000)
        result.OffStateCycles = ReadInt(d, "off_state_cycles", result.OffStateCycles, 1, 1000000)
        result.ArraySizeX = ReadInt(d, "array_size_x", result.ArraySizeX, 1, 100000)
        result.ArraySizeY = ReadInt(d, "array_size_y", result.ArraySizeY, 1, 100000)
        result.SpacingX = ReadInt(d, "spacing_x", result.SpacingX, -1000000, 1000000)
        result.SpacingY = ReadInt(d, "spacing_y", result.SpacingY, -1000000, 1000000)
        result.CompositeMode = If(ReadText(d, "composite_mode", "inherit") = "randomize", SourceCompositeMode.InheritAndRandomize, SourceCompositeMode.InheritFromSingle)
        result.RandomizeFrequency = ReadBool(d, "randomize_frequency", False)
        result.RandomizeFrequencyAmount = ReadInt(d, "randomize_frequency_amount", 0, 0, 1000000)
        result.RandomizePhase = ReadBool(d, "randomize_phase", False)
        result.RandomizePhaseAmount = ReadInt(d, "randomize_phase_amount", 0, 0, 1000000)
        result.RandomizeOffWidth = ReadBool(d, "randomize_off_width", False)
        result.RandomizeOffWidthAmount = ReadInt(d, "randomize_off_width_amount", 0, 0, 1000000)
        result.RandomizePosition = ReadBool(d, "randomize_position", False)
        result.RandomizePositionAmount = ReadInt(d, "randomize_position_amount", 0, 0, 1000000)
        Dim loadedElements As List(Of SourceElement) = New List(Of SourceElement)()
        Dim raw As Object = Nothing
        If d.TryGetValue("elements", raw) Then
            Dim items As IEnumerable = TryCast(raw, IEnumerable)
            If items IsNot Nothing AndAlso Not TypeOf raw Is String Then
                For Each item As Object In items
                    Dim dict As Dictionary(Of String, Object) = TryCast(item, Dictionary(Of String, Object))
                    If dict Is Nothing Then Continue For
                    Dim element As SourceElement = New SourceElement()
                    ' Saved elements are restored as stored, without any call to GenerateElements,
                    ' so jittered positions and phases are preserved.
                    element.PosX = ReadInt(dict, "x", 0, -1000000, 1000000)
                    element.PosY = ReadInt(dict, "y", 0, -1000000, 1000000)
                    element.Level = ReadDouble(dict, "level", 100.0R, 1.0R, 255.0R)
                    element.Amplitude = ReadDouble(dict, "amplitude", 0.5R, 0.0R, 1.0R)
                    element.PhaseRad = ReadDouble(dict, "phase_rad", 0.0R, -1000.0R, 1000.0R)
                    element.Mode = If(ReadText(dict, "mode", "continuous") = "pulsed", SourceMode.Pulsed, SourceMode.Continuous)
                    element.PulseShape = If(ReadText(dict, "pulse_shape", "gaussian") = "smoothed_square", SourcePulseShape.SmoothedSquare, SourcePulseShape.Gaussian)
                    element.OnWidthCycles = ReadInt(dict, "on_width_cycles", 10, 1, 1000000)
                    element.OffWidthCycles = ReadInt(dict, "off_width_cycles", 10, 1, 1000000)
                    ' Older entries without "off_width_base" fall back to the off width just read
                    ' for this element.
                    element.OffWidthBase = ReadInt(dict, "off_width_base", element.OffWidthCycles, 1, 1000000)
                    element.RandomizeOffWidthAmount = ReadInt(dict, "randomize_off_width_amount", 0, 0, 1000000)
                    element.DetachAfterStep = ReadInt(dict, "detach_after_step", -1, -1, 1000000000)
                    loadedElements.Add(element)
                Next
            End If
        End If

        result.Elements = loadedElements
        ' Normalize tidies only the settings fields. The loaded elements keep the values read
        ' above.
        result.Normalize()
        Return result
    End Function

    ''' <summary>
    ''' A key holding Nothing is treated as missing. Other values are converted with the invariant
    ''' culture, so a stored number 5 comes back as "5".
    ''' </summary>
    Private Shared Function ReadText(d As Dictionary(Of String, Object), key As String, fallback As String) As String
        Dim raw As Object = Nothing
        If d.TryGetValue(key, raw) AndAlso raw IsNot Nothing Then
            Return Convert.ToString(raw, CultureInfo.InvariantCulture)
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Only a real Boolean value is accepted. A string such as "true" or a number such as 1 falls
    ''' back to the default.
    ''' </summary>
    Private Shared Function ReadBool(d As Dictionary(Of String, Object), key As String, fallback As Boolean) As Boolean
        Dim raw As Object = Nothing
        If d.TryGetValue(key, raw) AndAlso TypeOf raw Is Boolean Then
            Return Convert.ToBoolean(raw)
        End If
        Return fallback
    End Function

End Class
