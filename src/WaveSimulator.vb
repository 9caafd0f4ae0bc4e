''' <summary>
''' The CPU variant of the wave propagation: computes on the processor exactly what the OpenCL
''' kernels of GpuWaveSimulator compute, in Single arithmetic, so both engines give the same
''' results. The field is kept in a padded matrix (one cell of zero border on every side) and
''' double-buffered.
''' </summary>
Friend NotInheritable Class WaveSimulator
    Implements IWaveEngine

    ''' <summary>
    ''' The text returned by Description, fixed at construction with the processor count.
    ''' </summary>
    Private ReadOnly _description As String
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    ''' <summary>
    ''' The padded row length, two more than the width. Example: width 4 gives stride 6, and with
    ''' height 3 _cells is 6 x 5 = 30.
    ''' </summary>
    Private ReadOnly _stride As Integer
    Private ReadOnly _cells As Integer
    Private ReadOnly _track As Boolean
    Private ReadOnly _sourceCount As Integer
    Private ReadOnly _amplitude As Single
    Private ReadOnly _use4thOrderLaplacian As Boolean
    ''' <summary>
    ''' How many wave steps one AdvanceOneStep runs; 1 unless the fourth-order Laplacian needs more.
    ''' </summary>
    Private _subSteps As Integer
    Private _c2Mult As Single
    ''' <summary>
    ''' The factor with which each intensity average keeps its old value per step, exp(-1 /
    ''' decaySteps).
    ''' </summary>
    Private _intensityAlpha As Single
    Private _intensityScale As Single

    ''' <summary>
    ''' Two padded fields used in turn: _field(_current) holds the newest step and the other the one
    ''' before, which WaveStep overwrites with the next.
    ''' </summary>
    Private ReadOnly _field(1)() As Single
    Private _current As Integer
    Private _c2 As Single()
    ''' <summary>The damping per (sub-)step.</summary>
    Private _d As Single()
    ''' <summary>The two cascaded averages of the intensity and their scaled mean.</summary>
    Private _intensity As Single()
    ''' <summary>
    ''' Allocated only when the intensity is tracked; otherwise these three stay Nothing.
    ''' </summary>
    Private _intensityStage1 As Single()
    Private _intensityOut As Single()
    ''' <summary>
    ''' Padded index and level of each image source, in the order of SceneData.
    ''' </summary>
    Private _sourceIndex As Integer()
    Private _sourceLevel As Integer()
    ''' <summary>
    ''' Angular frequencies in radians per step, indexed by source level.
    ''' </summary>
    Private _frequencies As Single()

    ' Moving/deformable objects as sources, one element per source with its parameters.
    Private ReadOnly _objSourceCount As Integer
    ''' <summary>
    ''' Parallel arrays, one entry per object source kept by the constructor, all indexed by the
    ''' same k.
    ''' </summary>
    Private _objIndex As Integer()
    Private _objFrequency As Single()
    Private _objAmplitude As Single()
    Private _objPhase As Single()
    Private _objMode As Integer()
    Private _objPulseShape As Integer()
    Private _objOnWidth As Integer()
    ''' <summary>
    ''' In randomized mode this is overwritten with each drawn off width; _objOffWidthBase keeps the
    ''' value the draws vary around.
    ''' </summary>
    Private _objOffWidth As Integer()
    Private _objDetachStep As Integer()
    Private _objOffWidthBase As Integer()
    Private _objRandomizeOffWidthAmount As Integer()
    ''' <summary>
    ''' The cycle-clock value where the current randomized period began; 0 until the first period
    ''' has passed.
    ''' </summary>
    Private _objCycleAnchor As Single()
    ''' <summary>
    ''' Per-source xorshift32 state, never zero.
    ''' </summary>
    Private _objRngState As UInteger()

    ' Copies of the fields for the display, made current by PrepareFrame.
    Private _hostField As Single()
    Private _hostIntensity As Single()

    ''' <summary>Simulation time in whole steps.</summary>
    Private _time As Double

    ' Probe measurements: one series sample per step for point probes, profiles for line probes.
    Private _probeSampler As ProbeSampler
    ''' <summary>
    ''' One list per probe, filled by SampleProbes and emptied by TakeProbeSamples.
    ''' </summary>
    Private ReadOnly _probeValues As New List(Of List(Of Single))()
    ''' <summary>
    ''' The pixels of all profile probes laid end to end; _profileStart(index) is where probe
    ''' index's pixels begin, and _profileTotal holds the running sums of mode 2 pixels.
    ''' </summary>
    Private _profilePixels As Integer()
    Private _profileMode As Integer()
    Private _profileStartFlag As Integer()
    Private _profileStartStep As Integer()
    Private _profileTotal As Single()
    Private _profileIntegrates As Boolean
    Private _profileStart As Integer()

    Private Const TwoPi As Single = 2.0F * CSng(Math.PI)
    Private Const Pi As Single = CSng(Math.PI)

    Public Sub New(ByVal scene As SceneData, ByVal sourceFrequencyScale As Double, ByVal sourceAmplitude As Double,
                   ByVal trackIntensity As Boolean, ByVal use4thOrderLaplacian As Boolean, ByVal timeDecayFactor As Double, ByVal intensityScale As Double,
                   Optional ByVal objectSources As List(Of SourceElement) = Nothing)
        _description = "CPU (" & Environment.ProcessorCount.ToString(CultureInfo.InvariantCulture) & " threads)"
        _width = scene.Width
        _height = scene.Height
        _stride = _width + 2
        _cells = _stride * (_height + 2)
        _track = trackIntensity
        _sourceCount = scene.SourceCount
        _amplitude = CSng(sourceAmplitude)
        _use4thOrderLaplacian = use4thOrderLaplacian
        Dim liveSources As New List(Of SourceElement)()
        If objectSources IsNot Nothing Then
            For Each objSource In objectSources
                ' Object sources outside the scene are dropped, as on the GPU.
                If objSource.PosX >= 0 AndAlso objSource.PosX < _width AndAlso objSource.PosY >= 0 AndAlso objSource.PosY < _height Then liveSources.Add(objSource)
            Next
        End If
        ' Counted after filtering, and Build gets the same filtered list, so the count and the
        ' object arrays agree.
        _objSourceCount = liveSources.Count
        Build(scene, sourceFrequencyScale, timeDecayFactor, intensityScale, liveSources)
    End Sub

    Private Sub Build(ByVal scene As SceneData, ByVal sourceFrequencyScale As Double, ByVal timeDecayFactor As Double,
                      ByVal intensityScale As Double, ByVal objectSources As List(Of SourceElement))
        ' Field data in the padded matrix (the border stays zero).
        _c2 = New Single(_cells - 1) {}
        Dim dInit(_cells - 1) As Single
        For y As Integer = 0 To _height - 1
            ' Row y of the scene goes to padded row y + 1 from column 1. Example: width 4 (stride
            ' 6) copies row 0 to indices 7..10.
            Array.Copy(scene.C2, y * _width, _c2, (y + 1) * _stride + 1, _width)
            Array.Copy(scene.D, y * _width, dInit, (y + 1) * _stride + 1, _width)
        Next

        ' Only the fourth-order stencil uses the maximum; otherwise it stays 0 and the sub-step
        ' count is 1.
        Dim maxC2 As Single = 0.0F
        If _use4thOrderLaplacian Then
            For Each value As Single In _c2
                If value > maxC2 Then maxC2 = value
            Next
        End If
        _subSteps = If(_use4thOrderLaplacian, ComputeSubSteps(maxC2), 1)
        _d = dInit
        If _subSteps > 1 Then
            ' Damping per sub-step: the n-th root of d, so that n sub-steps damp as much as one
            ' full step; c2 is scaled by 1/n² per sub-step.
            _d = New Single(dInit.Length - 1) {}
            Dim exponent As Double = 1.0 / _subSteps
            For index As Integer = 0 To dInit.Length - 1
                ' Example: d 0.7 with 2 sub-steps gives about 0.8367 per sub-step, and 0.8367² is
                ' about 0.7 again.
                _d(index) = CSng(dInit(index) ^ exponent)
            Next
            _c2Mult = 1.0F / (_subSteps * _subSteps)
        Else
            _c2Mult = 1.0F
        End If

        ' New arrays are zero, and nothing writes the padded border, so it stays zero and acts as
        ' a fixed boundary.
        _field(0) = New Single(_cells - 1) {}
        _field(1) = New Single(_cells - 1) {}
        If _track Then
            _intensity = New Single(_cells - 1) {}
            _intensityStage1 = New Single(_cells - 1) {}
            _intensityOut = New Single(_cells - 1) {}
        End If
        If _sourceCount > 0 OrElse _objSourceCount > 0 Then
            ' Lookup table of the source frequencies for the levels 0..255.
            _frequencies = New Single(255) {}
            For level = 0 To 255
                ' Example: level 255 with scale 1 gives 0.5 radians per step, a period of about
                ' 12.6 steps.
                _frequencies(level) = CSng(level / 255.0 * 0.5 * sourceFrequencyScale)
            Next
        End If

        ' Time constant of the intensity tracking, taken from the lowest source level.
        Dim minLevel As Double = 0.0
        ' minLevel ends as the lowest positive level over image and object sources, or 100 when
        ' there is none.
        For i As Integer = 0 To _sourceCount - 1
            Dim lvl As Integer = scene.SourceLevel(i)
            If lvl > 0 AndAlso (minLevel = 0 OrElse lvl < minLevel) Then minLevel = lvl
        Next
        For Each objSource In objectSources
            If objSource.Level > 0 AndAlso (minLevel = 0 OrElse objSource.Level < minLevel) Then minLevel = objSource.Level
        Next
        If minLevel = 0 Then minLevel = 100
        ' Example: timeDecayFactor 2 and minLevel 50 give 4 steps and alpha exp(-0.25), about
        ' 0.779. The floor of one step keeps alpha at least exp(-1), about 0.368, even for a
        ' factor of 0 or below.
        Dim decaySteps As Double = Math.Max(1.0, timeDecayFactor * 100.0 / minLevel)
        _intensityAlpha = CSng(Math.Exp(-1.0 / decaySteps))
        _intensityScale = CSng(intensityScale)

        If _sourceCount > 0 Then
            ' Sources as padded indices.
            _sourceIndex = New Integer(_sourceCount - 1) {}
            _sourceLevel = New Integer(_sourceCount - 1) {}
            For i As Integer = 0 To _sourceCount - 1
                ' Example: x 3, y 0 with stride 6 gives (0 + 1) x 6 + 3 + 1 = 10.
                _sourceIndex(i) = (scene.SourceY(i) + 1) * _stride + scene.SourceX(i) + 1
                _sourceLevel(i) = scene.SourceLevel(i)
            Next
        End If

        If _objSourceCount > 0 Then
            Dim n As Integer = _objSourceCount
            _objIndex = New Integer(n - 1) {}
            _objFrequency = New Single(n - 1) {}
            _objAmplitude = New Single(n - 1) {}
            _objPhase = New Single(n - 1) {}
            _objMode = New Integer(n - 1) {}
            _objPulseShape = New Integer(n - 1) {}
            _objOnWidth = New Integer(n - 1) {}
            _objOffWidth = New Integer(n - 1) {}
            _objDetachStep = New Integer(n - 1) {}
            _objOffWidthBase = New Integer(n - 1) {}
            _objRandomizeOffWidthAmount = New Integer(n - 1) {}
            _objCycleAnchor = New Single(n - 1) {}
            _objRngState = New UInteger(n - 1) {}
            ' Not seeded explicitly, so the off-width draws are not meant to repeat between runs.
            Dim hostRng As New Random()
            For i As Integer = 0 To n - 1
                Dim src = objectSources(i)
                _objIndex(i) = (src.PosY + 1) * _stride + src.PosX + 1
                ' The frequency itself, by the same formula as the table.
                _objFrequency(i) = CSng(src.Level / 255.0 * 0.5 * sourceFrequencyScale)
                _objAmplitude(i) = CSng(src.Amplitude)
                _objPhase(i) = CSng(src.PhaseRad)
                ' Any mode other than Pulsed becomes 0, which ApplyObjectSources treats as an
                ' unbroken sine.
                _objMode(i) = If(src.Mode = SourceMode.Pulsed, 1, 0)
                _objPulseShape(i) = If(src.PulseShape = SourcePulseShape.SmoothedSquare, 1, 0)
                _objOnWidth(i) = src.OnWidthCycles
                _objOffWidth(i) = src.OffWidthCycles
                ' A negative detach step means the source never detaches; ApplyObjectSources
                ' checks for >= 0.
                _objDetachStep(i) = src.DetachAfterStep
                _objOffWidthBase(i) = src.OffWidthBase
                _objRandomizeOffWidthAmount(i) = src.RandomizeOffWidthAmount
                ' The seed must not be zero: xorshift32 maps 0 to 0 forever. The Integer seed is
                ' kept as the same 32 bits, unsigned.
                Dim seed As Integer = hostRng.Next(Integer.MinValue, Integer.MaxValue)
                If seed = 0 Then seed = 1
                ' Example: seed -1 becomes 4294967295.
                _objRngState(i) = CUInt(CLng(seed) And &HFFFFFFFFL)
            Next
        End If

        _hostField = New Single(_cells - 1) {}
        If _track Then _hostIntensity = New Single(_cells - 1) {}
        ' The first step reads _field(0) and writes into _field(1).
        _current = 0
    End Sub

    ''' <summary>
    ''' Example: maxC2 1 gives Ceiling(Sqrt(5.333)) = 3 sub-steps, and maxC2 0.25 gives
    ''' Ceiling(1.155) = 2.
    ''' </summary>
    Private Shared Function ComputeSubSteps(ByVal maxC2 As Single) As Integer
        If maxC2 <= 0.0F Then Return 1
        Dim subSteps As Double = Math.Ceiling(Math.Sqrt(maxC2 * 10.666666984558105 / 2.0))
        Return Math.Max(1, CInt(subSteps))
    End Function

    Public ReadOnly Property Description As String Implements IWaveEngine.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Width As Integer Implements IWaveEngine.Width
        Get
            Return _width
        End Get
    End Property

    Public ReadOnly Property Height As Integer Implements IWaveEngine.Height
        Get
            Return _height
        End Get
    End Property

    Public ReadOnly Property Stride As Integer Implements IWaveEngine.Stride
        Get
            Return _stride
        End Get
    End Property

    ''' <summary>
    ''' The padded copy made by the last PrepareFrame with needField; read it with Stride, not
    ''' Width.
    ''' </summary>
    Public ReadOnly Property FieldData As Single() Implements IWaveEngine.FieldData
        Get
            Return _hostField
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the intensity is not tracked.
    ''' </summary>
    Public ReadOnly Property IntensityData As Single() Implements IWaveEngine.IntensityData
        Get
            Return _hostIntensity
        End Get
    End Property

    ''' <summary>
    ''' The sources use the step count before this step, so the first call drives them at t = 0.
    ''' </summary>
    Public Sub AdvanceOneStep() Implements IWaveEngine.AdvanceOneStep
        Dim idx As Integer = _current
        Dim t As Single = CSng(_time)

        ' Sources write into the current field before the step reads it.
        If _sourceCount > 0 Then ApplySources(_field(idx), t)
        If _objSourceCount > 0 Then ApplyObjectSources(_field(idx), t)

        If _subSteps <= 1 Then
            ' u is the newest field; the other buffer still holds the step before and is
            ' overwritten with the result, then the two swap roles.
            WaveStep(_field(idx), _field(1 - idx), _track)
            idx = 1 - idx
        Else
            ' The intensity is updated only in the last sub-step.
            For k As Integer = 1 To _subSteps
                WaveStep(_field(idx), _field(1 - idx), k = _subSteps AndAlso _track)
                idx = 1 - idx
            Next
        End If

        _current = idx
        _time += 1.0
    End Sub

    ''' <summary>
    ''' One step of the wave equation (the wave_step kernel): reads u, overwrites up (the
    ''' previous step) with the next one, and with track updates the intensity averages.
    ''' </summary>
    Private Sub WaveStep(ByVal u As Single(), ByVal up As Single(), ByVal track As Boolean)
        Dim w As Integer = _width
        Dim h As Integer = _height
        Dim stride As Integer = _stride
        Dim c2 As Single() = _c2
        Dim d As Single() = _d
        Dim c2Scale As Single = _c2Mult
        Dim fourth As Boolean = _use4thOrderLaplacian
        Dim alpha As Single = _intensityAlpha
        Dim scale As Single = _intensityScale
        Dim inten As Single() = _intensity
        Dim inten1 As Single() = _intensityStage1
        Dim intenOut As Single() = _intensityOut
        ' Rows run in parallel: each row writes only its own cells of up and the intensity arrays
        ' and reads u, which no row writes.
        Parallel.For(0, h,
            Sub(y As Integer)
                ' Padded row y + 1, column 1: the first interior cell of the row.
                Dim i As Integer = (y + 1) * stride + 1
                For x As Integer = 0 To w - 1
                    Dim uc As Single = u(i)
                    Dim lap As Single
                    ' The wide stencil reaches two cells out, so it is used only off the outermost
                    ' ring; there the nine-point stencil reaches only into the zero border. Its
                    ' weights sum to zero: -4/12 + 16/3 - 5 = 0, so a flat field gives no
                    ' Laplacian.
                    If fourth AndAlso x >= 1 AndAlso x <= w - 2 AndAlso y >= 1 AndAlso y <= h - 2 Then
                        lap = (-1.0F / 12.0F) * (u(i - 2) + u(i + 2) + u(i - 2 * stride) + u(i + 2 * stride)) _
                            + (4.0F / 3.0F) * (u(i - 1) + u(i + 1) + u(i - stride) + u(i + stride)) _
                            - 5.0F * uc
                    Else
                        ' The weights also sum to zero: 4 x 0.066 + 4 x 0.184 = 1, minus the
                        ' centre.
                        lap = 0.066F * (u(i - stride - 1) + u(i - stride + 1) + u(i + stride - 1) + u(i + stride + 1)) _
                            + 0.184F * (u(i - 1) + u(i + 1) + u(i - stride) + u(i + stride)) - uc
                    End If
                    ' The velocity (uc - up) keeps the share d; the Laplacian term is scaled per
                    ' sub-step. Example: uc 1, up 0.8, d 0.7 and lap 0 give 1.14.
                    Dim nv As Single = uc + (uc - up(i)) * d(i) + lap * c2(i) * c2Scale
                    up(i) = nv
                    If track Then
                        ' Two cascaded exponential averages of the squared field. Example: alpha
                        ' 0.9 from zero and nv 1 give s1 0.1, s2 0.01 and an output of 0.055 x
                        ' scale.
                        Dim s1 As Single = inten1(i) * alpha + nv * nv * (1.0F - alpha)
                        inten1(i) = s1
                        Dim s2 As Single = inten(i) * alpha + s1 * (1.0F - alpha)
                        inten(i) = s2
                        intenOut(i) = (s1 * 0.5F + s2 * 0.5F) * scale
                    End If
                    ' Moves along the row; the loop ends before the border column on the right.
                    i += 1
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' The image sources (apply_sources): each keeps 90 % of its cell and adds 10 % of its sine.
    ''' </summary>
    Private Sub ApplySources(ByVal u As Single(), ByVal t As Single)
        For k As Integer = 0 To _sourceCount - 1
            Dim p As Integer = _sourceIndex(k)
            ' Example: a cell at 0 with sine 1 and amplitude 1 becomes 0.1.
            u(p) = u(p) * 0.9F + CSng(Math.Sin(_frequencies(_sourceLevel(k)) * t)) * _amplitude * 0.1F
        Next
    End Sub

    ''' <summary>
    ''' The object sources (apply_object_sources): phase, amplitude, the pulse envelope
    ''' (Gaussian or smoothed square, fixed or randomized off width) and the fade after
    ''' detaching, blended 90/10 into the cell.
    ''' </summary>
    Private Sub ApplyObjectSources(ByVal u As Single(), ByVal t As Single)
        For k As Integer = 0 To _objSourceCount - 1
            Dim detachFade As Single = 1.0F
            ' Before the detach step the fade stays 1; after it the fade falls linearly, is 0.5
            ' halfway through the ramp, and once the ramp is over the source is skipped and no
            ' longer written.
            If _objDetachStep(k) >= 0 Then
                Dim stepsSinceDetach As Single = t - CSng(_objDetachStep(k))
                If stepsSinceDetach >= CSng(SourceElement.DetachRampSteps) Then Continue For
                If stepsSinceDetach > 0.0F Then detachFade = 1.0F - stepsSinceDetach / CSng(SourceElement.DetachRampSteps)
            End If
            Dim f As Single = _objFrequency(k)
            Dim envelope As Single = 1.0F
            If _objMode(k) <> 0 Then
                Dim ow As Integer = _objOffWidth(k)
                Dim onWidth As Integer = _objOnWidth(k)
                Dim period As Integer = onWidth + ow
                If period > 0 Then
                    ' Counts oscillations passed, the unit of the on and off widths. Example: f
                    ' 0.5 at t 100 gives about 7.96 cycles.
                    Dim cycleClock As Single = f * t / TwoPi
                    Dim pos As Single
                    Dim isFirstCycle As Boolean
                    If _objRandomizeOffWidthAmount(k) <= 0 Then
                        ' In fixed mode the first pulse begins at once.
                        Dim adjustedClock As Single = cycleClock + CSng(ow)
                        Dim cycles As Single = CSng(Math.Floor(adjustedClock / CSng(period)))
                        isFirstCycle = (cycles = 0.0F)
                        pos = adjustedClock - CSng(period) * cycles
                    Else
                        ' Each full period that passes moves the anchor on and draws a new off
                        ' width; at most 1000 periods per call.
                        pos = cycleClock - _objCycleAnchor(k)
                        Dim guard As Integer = 0
                        While pos >= CSng(period) AndAlso guard < 1000
                            _objCycleAnchor(k) += CSng(period)
                            pos -= CSng(period)
                            Dim state As UInteger = Xorshift32(_objRngState(k))
                            _objRngState(k) = state
                            Dim amt As Integer = _objRandomizeOffWidthAmount(k)
                            Dim span As Integer = 2 * amt + 1
                            ' r lies in -amt..amt. Example: amt 2 gives span 5 and r from -2 to 2;
                            ' base 4 gives off widths 2 to 6, never below 1.
                            Dim r As Integer = CInt(state Mod CUInt(span)) - amt
                            ow = _objOffWidthBase(k) + r
                            If ow < 1 Then ow = 1
                            _objOffWidth(k) = ow
                            period = onWidth + ow
                            guard += 1
                        End While
                        If pos < 0.0F Then pos = 0.0F
                        ' True until the first randomized period has passed.
                        isFirstCycle = (_objCycleAnchor(k) = 0.0F)
                    End If
                    If _objPulseShape(k) = 0 Then
                        ' The Gaussian variant is zero during the off part. Centred in the on part
                        ' with sigma a sixth of it, it is exp(-4.5), about 0.011, at either end;
                        ' the sigma floor keeps onWidth 0 from dividing by zero.
                        If pos < CSng(ow) Then
                            envelope = 0.0F
                        Else
                            Dim onPos As Single = pos - CSng(ow)
                            Dim center As Single = CSng(onWidth) / 2.0F
                            Dim sigma As Single = Math.Max(CSng(onWidth) / 6.0F, 0.000001F)
                            Dim dd As Single = (onPos - center) / sigma
                            envelope = CSng(Math.Exp(-0.5F * dd * dd))
                        End If
                    Else
                        ' A flat-topped pulse with a short smoothed edge at the rise and the fall.
                        Dim shifted As Single = pos - CSng(ow)
                        ' In later cycles the off part is measured from the previous pulse, so
                        ' that pulse's falling edge fades out; the first cycle has no pulse before
                        ' it.
                        If shifted < 0.0F AndAlso Not isFirstCycle Then shifted += CSng(period)
                        Const edgeWidth As Single = 0.35F
                        Dim dFall As Single = shifted - CSng(onWidth)
                        Dim dRise As Single = shifted
                        ' Wrapping to within half a period makes the rise term measure the
                        ' distance to the nearest pulse start.
                        If dRise > CSng(period) / 2.0F Then dRise -= CSng(period)
                        ' Example: at dRise 0 the rise is 0.5; at 0.35, atan(1) = π/4 gives 0.75.
                        Dim rising As Single = 0.5F + CSng(Math.Atan(dRise / edgeWidth)) / Pi
                        Dim falling As Single = 0.5F - CSng(Math.Atan(dFall / edgeWidth)) / Pi
                        envelope = rising * falling
                    End If
                End If
            End If
            Dim v As Single = CSng(Math.Sin(_objPhase(k) + f * t)) * _objAmplitude(k) * envelope * detachFade
            Dim p As Integer = _objIndex(k)
            u(p) = u(p) * 0.9F + v * 0.1F
        Next
    End Sub

    Private Shared Function Xorshift32(ByVal x As UInteger) As UInteger
        ' For a non-zero state the result is never zero, so the seed rule keeps every later state
        ' non-zero.
        x = x Xor (x << 13)
        x = x Xor (x >> 17)
        x = x Xor (x << 5)
        Return x
    End Function

    Public Sub PrepareFrame(ByVal needField As Boolean, ByVal needIntensity As Boolean) Implements IWaveEngine.PrepareFrame
        ' Copies the whole padded field, border included.
        If needField Then Array.Copy(_field(_current), _hostField, _cells)
        If needIntensity AndAlso _track Then Array.Copy(_intensityOut, _hostIntensity, _cells)
    End Sub

    Public Sub SetProbes(ByVal sampler As ProbeSampler) Implements IWaveEngine.SetProbes
        If sampler Is Nothing OrElse sampler.Count = 0 Then Return
        ' The check comes before any state changes, so a refused sampler leaves the earlier probe
        ' setup in place.
        If sampler.NeedsIntensity AndAlso Not _track Then Throw New InvalidOperationException("the probes could not be set up: the intensity is not tracked")
        Dim count As Integer = sampler.Count

        _probeValues.Clear()
        For index = 0 To count - 1
            _probeValues.Add(New List(Of Single)())
        Next

        If sampler.HasProfiles Then
            ' All pixels of the profiles in one array, with mode (0 field, 1 intensity, 2
            ' integrated intensity) and start step per pixel.
            Dim profileTotal As Integer = 0
            For index = 0 To count - 1
                If sampler.IsProfile(index) Then profileTotal += sampler.Pixels(index).Length
            Next
            _profilePixels = New Integer(profileTotal - 1) {}
            _profileMode = New Integer(profileTotal - 1) {}
            _profileStartFlag = New Integer(profileTotal - 1) {}
            _profileStartStep = New Integer(profileTotal - 1) {}
            _profileTotal = New Single(profileTotal - 1) {}
            _profileStart = New Integer(count - 1) {}
            _profileIntegrates = False
            Dim profilePos As Integer = 0
            For index = 0 To count - 1
                _profileStart(index) = profilePos
                If Not sampler.IsProfile(index) Then Continue For
                Dim pixels() As Integer = sampler.Pixels(index)
                ' Integrate wins over UseIntensity when both are set.
                Dim mode As Integer = If(sampler.Integrate(index), 2, If(sampler.UseIntensity(index), 1, 0))
                If mode = 2 Then _profileIntegrates = True
                For n = 0 To pixels.Length - 1
                    _profilePixels(profilePos + n) = pixels(n)
                    _profileMode(profilePos + n) = mode
                    _profileStartFlag(profilePos + n) = If(sampler.UseStartAfterStep(index), 1, 0)
                    _profileStartStep(profilePos + n) = sampler.StartAfterStep(index)
                Next
                profilePos += pixels.Length
            Next
        End If

        ' Set last, so SampleProbes ignores the probes until set-up is complete.
        _probeSampler = sampler
    End Sub

    Public Sub SampleProbes() Implements IWaveEngine.SampleProbes
        If _probeSampler Is Nothing Then Return
        ' The buffer finished by the last AdvanceOneStep.
        Dim u As Single() = _field(_current)
        If _probeSampler.HasSeries Then
            ' One row per step: the mean over the probe's pixels, of the field or the intensity.
            For index = 0 To _probeSampler.Count - 1
                If _probeSampler.IsProfile(index) Then Continue For
                Dim data As Single() = If(_probeSampler.UseIntensity(index), _intensityOut, u)
                Dim pixels() As Integer = _probeSampler.Pixels(index)
                Dim s As Single = 0.0F
                For Each pixel In pixels
                    s += data(pixel)
                Next
                ' The mean over the probe's pixels; a probe with no pixels records 0.
                If pixels.Length > 0 Then s = s / CSng(pixels.Length)
                _probeValues(index).Add(s)
            Next
        End If
        If _profileIntegrates Then
            ' The integer step number is what the start steps are compared with.
            Dim stepNow As Integer = CInt(_time)
            For k = 0 To _profilePixels.Length - 1
                If _profileMode(k) <> 2 Then Continue For
                If _profileStartFlag(k) <> 0 AndAlso stepNow < _profileStartStep(k) Then Continue For
                ' One unscaled sample added per call, so totals grow with the number of
                ' SampleProbes calls.
                _profileTotal(k) += _intensityOut(_profilePixels(k))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hands each series out once and clears it; profile probes get empty arrays.
    ''' </summary>
    Public Function TakeProbeSamples() As Single()() Implements IWaveEngine.TakeProbeSamples
        If _probeSampler Is Nothing Then Return New Single(-1)() {}
        Dim count As Integer = _probeSampler.Count
        Dim result(count - 1)() As Single
        For index = 0 To count - 1
            If _probeSampler.IsProfile(index) Then
                result(index) = New Single(-1) {}
                Continue For
            End If
            result(index) = _probeValues(index).ToArray()
            _probeValues(index).Clear()
        Next
        Return result
    End Function

    ''' <summary>
    ''' Entries of non-profile probes stay Nothing. Reading does not reset the integrated totals, so
    ''' they keep adding up across calls.
    ''' </summary>
    Public Function ReadProbeProfiles() As Single()() Implements IWaveEngine.ReadProbeProfiles
        If _probeSampler Is Nothing Then Return New Single(-1)() {}
        Dim count As Integer = _probeSampler.Count
        Dim profileResults(count - 1)() As Single
        If Not _probeSampler.HasProfiles Then Return profileResults
        Dim u As Single() = _field(_current)
        For index = 0 To count - 1
            If Not _probeSampler.IsProfile(index) Then Continue For
            Dim length As Integer = _probeSampler.Pixels(index).Length
            Dim profileValues(length - 1) As Single
            For n = 0 To length - 1
                Dim k As Integer = _profileStart(index) + n
                Select Case _profileMode(k)
                    Case 2 : profileValues(n) = _profileTotal(k)
                    Case 1 : profileValues(n) = _intensityOut(_profilePixels(k))
                    Case Else : profileValues(n) = u(_profilePixels(k))
                End Select
            Next
            profileResults(index) = profileValues
        Next
        Return profileResults
    End Function

    ''' <summary>The CPU engine holds only managed arrays, so there is nothing to release.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
