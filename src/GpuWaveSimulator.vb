''' <summary>
''' Runs a two-dimensional damped wave simulation on an OpenCL device. TryCreate tries each device
''' in turn; the constructor and Build upload the padded scene coefficients, compile the kernels and
''' bind their fixed arguments. AdvanceOneStep then enqueues source injection followed by one or
''' more stencil launches per step. Two field buffers alternate roles and _current names the one
''' holding the newest field, so every kernel that touches a field exists in two copies, one per
''' direction, chosen by _current at launch. PrepareFrame copies the field and smoothed intensity to
''' host arrays, while an optional probe program set up by SetProbes records series rows and profile
''' totals on the GPU for TakeProbeSamples and ReadProbeProfiles to read back; Dispose releases
''' every handle once.
''' </summary>
Friend NotInheritable Class GpuWaveSimulator
    Implements IWaveEngine

    ' The GPU variant of the wave propagation: performs the complete propagation on the graphics card through OpenCL; the field is kept
    ' in a padded matrix (one cell of border on every side) and double-buffered.

    Private ReadOnly _description As String
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    ''' <summary>
    ''' Row length of the padded matrix: _width plus one border cell on each side, so scene cell (x,
    ''' y) sits at (y + 1) * _stride + x + 1.
    ''' </summary>
    Private ReadOnly _stride As Integer
    ''' <summary>
    ''' Element count of the padded matrix, (_width + 2) * (_height + 2); every field-sized GPU
    ''' buffer and host array has this length.
    ''' </summary>
    Private ReadOnly _cells As Integer
    ''' <summary>
    ''' When False the intensity buffers shrink to one element and _hostIntensity stays Nothing.
    ''' </summary>
    Private ReadOnly _track As Boolean
    Private ReadOnly _sourceCount As Integer
    Private ReadOnly _amplitude As Single
    Private ReadOnly _use4thOrderLaplacian As Boolean
    ''' <summary>
    ''' Number of stencil launches per AdvanceOneStep; above 1 only in the fourth-order mode, where
    ''' ComputeSubSteps picks it.
    ''' </summary>
    Private _subSteps As Integer
    ''' <summary>
    ''' Scale on c2 given to every step kernel, 1 / _subSteps squared, so that n shorter sub-steps
    ''' together cover one full step.
    ''' </summary>
    Private _c2Mult As Single
    ''' <summary>
    ''' Smoothing factor of both intensity averaging stages, between exp(-1) and 1; a larger value
    ''' responds more slowly.
    ''' </summary>
    Private _intensityAlpha As Single
    Private _intensityScale As Single

    ' OpenCL objects (handles, kernel handles and buffer handles).
    Private _context As IntPtr
    Private _queue As IntPtr
    Private _program As IntPtr
    ''' <summary>
    ''' The two alternating field buffers; the one at _current is the newest field, the other holds
    ''' the previous field until the next launch overwrites it.
    ''' </summary>
    Private ReadOnly _field(1) As IntPtr
    ''' <summary>
    ''' _stepKernel(i) reads _field(i) as current and writes into _field(1 - i), so the copy
    ''' launched must always match the current index.
    ''' </summary>
    Private ReadOnly _stepKernel(1) As IntPtr
    Private ReadOnly _sourceKernel(1) As IntPtr
    ''' <summary>
    ''' Index (0 or 1) of the field buffer holding the newest field; flipped once per stencil
    ''' launch.
    ''' </summary>
    Private _current As Integer
    Private _c2Buffer As IntPtr
    Private _dBuffer As IntPtr
    Private _intensityBuffer As IntPtr
    Private _intensityStage1Buffer As IntPtr
    Private _intensityOutBuffer As IntPtr
    Private _indexBuffer As IntPtr
    Private _levelBuffer As IntPtr
    Private _frequencyBuffer As IntPtr

    ' Moving/deformable objects as sources.
    Private ReadOnly _objSourceCount As Integer
    ''' <summary>
    ''' Like _sourceKernel, one copy per field buffer, each writing into _field(i).
    ''' </summary>
    Private ReadOnly _objSourceKernel(1) As IntPtr
    Private _objIndexBuffer As IntPtr
    Private _objFrequencyBuffer As IntPtr
    Private _objAmplitudeBuffer As IntPtr
    Private _objPhaseBuffer As IntPtr
    Private _objModeBuffer As IntPtr
    Private _objPulseShapeBuffer As IntPtr
    Private _objOnWidthBuffer As IntPtr
    Private _objOffWidthBuffer As IntPtr
    Private _objDetachStepBuffer As IntPtr
    Private _objOffWidthBaseBuffer As IntPtr
    Private _objRandomizeOffWidthAmountBuffer As IntPtr
    ''' <summary>
    ''' Per element, the cycle count at which its current pulse period began; the kernel moves it
    ''' only when the off width is randomized.
    ''' </summary>
    Private _objCycleAnchorBuffer As IntPtr
    ''' <summary>
    ''' Per element xorshift state, seeded nonzero on the host and advanced on the GPU at each
    ''' completed pulse period.
    ''' </summary>
    Private _objRngStateBuffer As IntPtr
    Private ReadOnly _objGrid1D(0) As IntPtr

    ''' <summary>
    ''' Global work size of the step kernels: one work item per scene cell, none for the border.
    ''' </summary>
    Private ReadOnly _grid2D(1) As IntPtr
    ''' <summary>
    ''' Work size of apply_sources, at least 1 so the size is valid even when there are no sources.
    ''' </summary>
    Private ReadOnly _grid1D(0) As IntPtr

    ' Host-side copies of the fields for the display.
    Private _hostField As Single()
    ''' <summary>
    ''' Stays Nothing when intensity is not tracked.
    ''' </summary>
    Private _hostIntensity As Single()

    ' Simulation time.
    Private _time As Double

    ''' <summary>
    ''' Steps enqueued since the queue was last known to be drained; blocking reads reset it as
    ''' well.
    ''' </summary>
    Private _sinceFinish As Integer
    ''' <summary>
    ''' Makes ReleaseAll run only once, whether it is reached from a failed constructor, from
    ''' Dispose, or from both.
    ''' </summary>
    Private _released As Boolean

    ' Probe measurements: the series rows are collected on the GPU and read into the host lists in blocks.
    Private Const ProbeRows As Integer = 2048
    Private _deviceId As IntPtr
    Private _probeSampler As ProbeSampler
    Private _probeProgram As IntPtr
    Private ReadOnly _probeKernel(1) As IntPtr
    Private _pixelBuffer As IntPtr
    Private _infoBuffer As IntPtr
    Private _historyBuffer As IntPtr
    ''' <summary>
    ''' Next history row probe_sample will write, which is also the number of rows not yet read
    ''' back.
    ''' </summary>
    Private _probeRow As Integer
    Private ReadOnly _probeGrid(0) As IntPtr
    ''' <summary>
    ''' One list per sampler index; only series probes ever receive values.
    ''' </summary>
    Private ReadOnly _probeValues As New List(Of List(Of Single))()

    ' Profiles acquired on the GPU.
    Private ReadOnly _gatherKernel(1) As IntPtr
    ''' <summary>
    ''' A single copy suffices because it reads only the intensity output, not a field buffer.
    ''' </summary>
    Private _accumulateKernel As IntPtr
    Private _profilePixelBuffer As IntPtr
    Private _profileModeBuffer As IntPtr
    Private _profileStartFlagBuffer As IntPtr
    Private _profileStartStepBuffer As IntPtr
    Private _profileTotalBuffer As IntPtr
    Private _profileOutBuffer As IntPtr
    ''' <summary>
    ''' Total pixel count over all profiles, the length of every profile buffer.
    ''' </summary>
    Private _profileCount As Integer
    Private _profileIntegrates As Boolean
    ''' <summary>
    ''' Per sampler index, the offset of its pixels in the concatenated profile arrays.
    ''' </summary>
    Private _profileStart As Integer()
    Private ReadOnly _profileGrid(0) As IntPtr

    Public Shared Function TryCreate(ByVal scene As SceneData, ByVal sourceFrequencyScale As Double, ByVal sourceAmplitude As Double, ByVal trackIntensity As Boolean,
                                     ByVal use4thOrderLaplacian As Boolean, ByVal timeDecayFactor As Double, ByVal intensityScale As Double, ByRef problems As String,
                                     Optional ByVal objectSources As List(Of SourceElement) = Nothing) As GpuWaveSimulator
        ' Tries every OpenCL device in turn; if none works, the collected messages are returned in problems.
        problems = ""
        ' An empty list ends the search at once with a message instead of the per-device list.
        Dim devices = GpuDeviceInfo.FindAll()
        If devices.Count = 0 Then
            problems = "no GPU found through OpenCL" & If(IntPtr.Size = 4, " (this is a 32-bit process; run the 64-bit build)", "")
            Return Nothing
        End If
        Dim messages As New Text.StringBuilder()
        For Each info In devices
            Try
                ' The first device whose construction does not throw is returned; devices after it
                ' are not tried.
                Return New GpuWaveSimulator(info, scene, sourceFrequencyScale, sourceAmplitude, trackIntensity, use4thOrderLaplacian, timeDecayFactor,
                                            intensityScale, objectSources)
            Catch ex As Exception
                ' Each failure is appended as "name: message" with "; " between entries, so
                ' problems lists every device that was tried.
                If messages.Length > 0 Then messages.Append("; ")
                messages.Append(info.Name).Append(": ").Append(ex.Message)
            End Try
        Next
        problems = messages.ToString()
        Return Nothing
    End Function

    Private Sub New(ByVal device As GpuDeviceInfo, ByVal scene As SceneData, ByVal sourceFrequencyScale As Double, ByVal sourceAmplitude As Double,
                    ByVal trackIntensity As Boolean, ByVal use4thOrderLaplacian As Boolean, ByVal timeDecayFactor As Double, ByVal intensityScale As Double,
                    Optional ByVal objectSources As List(Of SourceElement) = Nothing)
        _description = "GPU: " & device.Name & " (OpenCL)"
        _width = scene.Width
        _height = scene.Height
        _stride = _width + 2
        _cells = _stride * (_height + 2)
        _track = trackIntensity
        _sourceCount = scene.SourceCount
        _amplitude = CSng(sourceAmplitude)
        _use4thOrderLaplacian = use4thOrderLaplacian
        ' Computed in Long so a huge scene cannot overflow Integer; a MaxAllocation of zero or
        ' less skips the check. Example: 1000 × 800 gives 1002 × 802 = 803604 cells, 3214416
        ' bytes.
        If device.MaxAllocation > 0 AndAlso _cells * 4L > device.MaxAllocation Then
            ' The field buffer is the largest data object.
            Throw New InvalidOperationException("the scene is too large for this GPU")
        End If
        ' Object sources outside the scene rectangle are dropped here, so _objSourceCount and
        ' every object buffer count only elements whose padded index lies inside the grid.
        Dim liveSources As New List(Of SourceElement)()
        If objectSources IsNot Nothing Then
            For Each objSource In objectSources
                If objSource.PosX >= 0 AndAlso objSource.PosX < _width AndAlso objSource.PosY >= 0 AndAlso objSource.PosY < _height Then liveSources.Add(objSource)
            Next
        End If
        _objSourceCount = liveSources.Count
        ' If any OpenCL call in Build throws, the handles created so far are released before the
        ' exception reaches TryCreate, which then moves to the next device; ReleaseAll also sets
        ' _released, so a later Dispose does nothing.
        Try
            Build(device, scene, sourceFrequencyScale, timeDecayFactor, intensityScale, liveSources)
        Catch
            ReleaseAll()
            Throw
        End Try
    End Sub

    Private Sub Build(ByVal device As GpuDeviceInfo, ByVal scene As SceneData, ByVal sourceFrequencyScale As Double, ByVal timeDecayFactor As Double,
                      ByVal intensityScale As Double, ByVal objectSources As List(Of SourceElement))
        ' Constructs all OpenCL objects (context, command queue, program, kernels, buffers).
        Dim err As Integer = 0
        ' Kept so SetProbes can build the probe program for the same device later.
        _deviceId = device.DeviceId

        ' Context and command queue for that device (on its own platform).
        Dim properties() As IntPtr = {New IntPtr(&H1084), device.PlatformId, IntPtr.Zero}
        Dim devices() As IntPtr = {device.DeviceId}
        _context = OpenClApi.clCreateContext(properties, 1UI, devices, IntPtr.Zero, IntPtr.Zero, err)
        OpenClApi.Check(err, "clCreateContext")
        ' Properties 0 gives an in-order queue, so kernels and reads run in the order they are
        ' enqueued; AdvanceOneStep relies on this to apply sources before the stencil.
        _queue = OpenClApi.clCreateCommandQueue(_context, device.DeviceId, 0UL, err)
        OpenClApi.Check(err, "clCreateCommandQueue")

        ' Program compilation.
        Dim sources() As String = {KernelSource(_use4thOrderLaplacian)}
        _program = OpenClApi.clCreateProgramWithSource(_context, 1UI, sources, Nothing, err)
        OpenClApi.Check(err, "clCreateProgramWithSource")
        err = OpenClApi.clBuildProgram(_program, 1UI, devices, "", IntPtr.Zero, IntPtr.Zero)
        If err <> OpenClApi.CL_SUCCESS Then
            ' The build log contains the error messages of the OpenCL compiler.
            Dim log As String = OpenClApi.BuildLog(_program, device.DeviceId)
            Throw New InvalidOperationException("the program for the GPU could not be built (" & OpenClApi.ErrorName(err) &
                                                ")" & If(log.Length > 0, ": " & log, ""))
        End If

        ' Field data in the padded matrix (the border stays zero).
        Dim c2Init(_cells - 1) As Single
        Dim dInit(_cells - 1) As Single
        For y As Integer = 0 To _height - 1
            ' Row y of the unpadded scene arrays (offset y * _width) lands after one border row
            ' and one border cell; with width 4 and stride 6, row 0 starts at padded index 7.
            Array.Copy(scene.C2, y * _width, c2Init, (y + 1) * _stride + 1, _width)
            Array.Copy(scene.D, y * _width, dInit, (y + 1) * _stride + 1, _width)
        Next

        ' Only the fourth-order mode needs the largest c2, to choose the sub-step count; the
        ' second-order mode always uses one step.
        Dim maxC2 As Single = 0.0F
        If _use4thOrderLaplacian Then
            For Each value As Single In c2Init
                If value > maxC2 Then maxC2 = value
            Next
        End If
        _subSteps = If(_use4thOrderLaplacian, ComputeSubSteps(maxC2), 1)
        Dim dStage As Single() = dInit
        If _subSteps > 1 Then
            ' Damping per sub-step: the n-th root of d, so that n sub-steps damp as much as one full step.
            dStage = New Single(dInit.Length - 1) {}
            ' Example: two sub-steps with d = 0.81 give 0.9 per sub-step, and 0.9 × 0.9 = 0.81
            ' again.
            Dim exponent As Double = 1.0 / _subSteps
            For index As Integer = 0 To dInit.Length - 1
                dStage(index) = CSng(dInit(index) ^ exponent)
            Next
            ' Each sub-step is 1/n of a step and the c2 term scales with the step length squared,
            ' so n = 2 gives 0.25.
            _c2Mult = 1.0F / (_subSteps * _subSteps)
        Else
            _c2Mult = 1.0F
        End If

        ' GPU buffers with the scene data and the two field buffers (zeroed).
        _c2Buffer = CreateFloatBuffer(c2Init)
        _dBuffer = CreateFloatBuffer(dStage)
        ' One zero array serves as the initial contents of both fields and all three tracked
        ' intensity buffers.
        Dim fieldZeros(_cells - 1) As Single
        _field(0) = CreateFloatBuffer(fieldZeros)
        _field(1) = CreateFloatBuffer(fieldZeros)
        ' Without intensity tracking the intensity buffers are placeholders of one element.
        If _track Then
            _intensityBuffer = CreateFloatBuffer(fieldZeros)
            _intensityStage1Buffer = CreateFloatBuffer(fieldZeros)
            _intensityOutBuffer = CreateFloatBuffer(fieldZeros)
        Else
            ' These are still bound as step kernel arguments 4, 11 and 12 and to the probe
            ' kernels; the step kernel touches them only while its track argument is nonzero.
            _intensityBuffer = CreateFloatBuffer(New Single(0) {})
            _intensityStage1Buffer = CreateFloatBuffer(New Single(0) {})
            _intensityOutBuffer = CreateFloatBuffer(New Single(0) {})
        End If
        ' The table is shared by both kinds of sources and is left unallocated when there are
        ' none.
        If _sourceCount > 0 OrElse _objSourceCount > 0 Then
            ' Lookup table of the source frequencies for the levels 0..255.
            Dim frequencies(255) As Single
            For level = 0 To 255
                ' Level 255 with scale 1 gives 0.5 radians per step, a period of about 12.6 steps;
                ' level 0 gives zero frequency.
                frequencies(level) = CSng(level / 255.0 * 0.5 * sourceFrequencyScale)
            Next
            _frequencyBuffer = CreateFloatBuffer(frequencies)
        End If

        ' Time constant of the intensity tracking, taken from the lowest source level.
        Dim minLevel As Double = 0.0
        For i As Integer = 0 To _sourceCount - 1
            Dim lvl As Integer = scene.SourceLevel(i)
            If lvl > 0 AndAlso (minLevel = 0 OrElse lvl < minLevel) Then minLevel = lvl
        Next
        For Each objSource In objectSources
            If objSource.Level > 0 AndAlso (minLevel = 0 OrElse objSource.Level < minLevel) Then minLevel = objSource.Level
        Next
        If minLevel = 0 Then minLevel = 100
        Dim decaySteps As Double = Math.Max(1.0, timeDecayFactor * 100.0 / minLevel)
        _intensityAlpha = CSng(Math.Exp(-1.0 / decaySteps))
        _intensityScale = CSng(intensityScale)

        If _sourceCount > 0 Then
            ' Sources as padded indices.
            Dim sourceIndex(_sourceCount - 1) As Integer
            Dim sourceLevel(_sourceCount - 1) As Integer
            For i As Integer = 0 To _sourceCount - 1
                ' Example: SourceX 2, SourceY 0 with stride 6 gives 1 * 6 + 2 + 1 = 9.
                sourceIndex(i) = (scene.SourceY(i) + 1) * _stride + scene.SourceX(i) + 1
                ' Levels index the 256-entry frequency table in apply_sources, so they must lie in
                ' 0..255.
                sourceLevel(i) = scene.SourceLevel(i)
            Next
            _indexBuffer = CreateIntBuffer(sourceIndex)
            _levelBuffer = CreateIntBuffer(sourceLevel)
        End If

        ' Moving/deformable objects: one element per source with its parameters.
        If _objSourceCount > 0 Then
            Dim oIdx(_objSourceCount - 1) As Integer
            Dim oFreq(_objSourceCount - 1) As Single
            Dim oAmp(_objSourceCount - 1) As Single
            Dim oPh(_objSourceCount - 1) As Single
            Dim oMode(_objSourceCount - 1) As Integer
            Dim oPulseShape(_objSourceCount - 1) As Integer
            Dim oOn(_objSourceCount - 1) As Integer
            Dim oOff(_objSourceCount - 1) As Integer
            Dim oDetach(_objSourceCount - 1) As Integer
            Dim oOffBase(_objSourceCount - 1) As Integer
            Dim oOffRandomize(_objSourceCount - 1) As Integer
            ' Initial cycle anchor and random-number state (one seed per source element, from the host, once).
            Dim oAnchor(_objSourceCount - 1) As Single
            Dim oRng(_objSourceCount - 1) As Integer
            Dim hostRng As New Random()
            For i As Integer = 0 To _objSourceCount - 1
                Dim src = objectSources(i)
                ' Same padded indexing as the scene sources.
                oIdx(i) = (src.PosY + 1) * _stride + src.PosX + 1
                ' Same formula as the frequency table, stored per element.
                oFreq(i) = CSng(src.Level / 255.0 * 0.5 * sourceFrequencyScale)
                oAmp(i) = CSng(src.Amplitude)
                oPh(i) = CSng(src.PhaseRad)
                ' Only Pulsed becomes 1 and only SmoothedSquare becomes 1; every other mode is
                ' treated as continuous and every other shape as Gaussian.
                oMode(i) = If(src.Mode = SourceMode.Pulsed, 1, 0)
                oPulseShape(i) = If(src.PulseShape = SourcePulseShape.SmoothedSquare, 1, 0)
                oOn(i) = src.OnWidthCycles
                oOff(i) = src.OffWidthCycles
                oDetach(i) = src.DetachAfterStep
                oOffBase(i) = src.OffWidthBase
                oOffRandomize(i) = src.RandomizeOffWidthAmount
                oAnchor(i) = 0.0F
                Dim seed As Integer = hostRng.Next(Integer.MinValue, Integer.MaxValue)
                ' xorshift32 keeps a zero state at zero forever, so a zero seed is replaced by 1.
                If seed = 0 Then seed = 1
                oRng(i) = seed
            Next
            _objIndexBuffer = CreateIntBuffer(oIdx)
            _objFrequencyBuffer = CreateFloatBuffer(oFreq)
            _objAmplitudeBuffer = CreateFloatBuffer(oAmp)
            _objPhaseBuffer = CreateFloatBuffer(oPh)
            _objModeBuffer = CreateIntBuffer(oMode)
            _objPulseShapeBuffer = CreateIntBuffer(oPulseShape)
            _objOnWidthBuffer = CreateIntBuffer(oOn)
            _objOffWidthBuffer = CreateIntBuffer(oOff)
            _objDetachStepBuffer = CreateIntBuffer(oDetach)
            _objOffWidthBaseBuffer = CreateIntBuffer(oOffBase)
            _objRandomizeOffWidthAmountBuffer = CreateIntBuffer(oOffRandomize)
            _objCycleAnchorBuffer = CreateFloatBuffer(oAnchor)
            _objRngStateBuffer = CreateIntBuffer(oRng)
        End If

        ' Kernels for both buffer directions.
        For i As Integer = 0 To 1
            _stepKernel(i) = CreateKernel("wave_step")
            ' Argument 0 is read as the current field; argument 1 holds the previous field and
            ' receives the new one.
            SetMem(_stepKernel(i), 0UI, _field(i))
            SetMem(_stepKernel(i), 1UI, _field(1 - i))
            SetMem(_stepKernel(i), 2UI, _c2Buffer)
            SetMem(_stepKernel(i), 3UI, _dBuffer)
            SetMem(_stepKernel(i), 4UI, _intensityBuffer)
            SetInt(_stepKernel(i), 5UI, _width)
            SetInt(_stepKernel(i), 6UI, _height)
            SetInt(_stepKernel(i), 7UI, _stride)
            ' Rewritten per launch by AdvanceOneStep when _subSteps > 1.
            SetInt(_stepKernel(i), 8UI, If(_track, 1, 0))
            SetFloat(_stepKernel(i), 9UI, _c2Mult)
            SetFloat(_stepKernel(i), 10UI, _intensityAlpha)
            SetMem(_stepKernel(i), 11UI, _intensityStage1Buffer)
            SetMem(_stepKernel(i), 12UI, _intensityOutBuffer)
            SetFloat(_stepKernel(i), 13UI, _intensityScale)
            If _sourceCount > 0 Then
                _sourceKernel(i) = CreateKernel("apply_sources")
                ' Sources write into the same buffer that the step kernel of this direction reads
                ' as current.
                SetMem(_sourceKernel(i), 0UI, _field(i))
                SetMem(_sourceKernel(i), 1UI, _indexBuffer)
                SetMem(_sourceKernel(i), 2UI, _levelBuffer)
                SetMem(_sourceKernel(i), 3UI, _frequencyBuffer)
                ' Argument 4, the time, is set before each launch.
                SetFloat(_sourceKernel(i), 5UI, _amplitude)
                SetInt(_sourceKernel(i), 6UI, _sourceCount)
            End If
            If _objSourceCount > 0 Then
                _objSourceKernel(i) = CreateKernel("apply_object_sources")
                SetMem(_objSourceKernel(i), 0UI, _field(i))
                SetMem(_objSourceKernel(i), 1UI, _objIndexBuffer)
                SetMem(_objSourceKernel(i), 2UI, _objFrequencyBuffer)
                SetMem(_objSourceKernel(i), 3UI, _objAmplitudeBuffer)
                SetMem(_objSourceKernel(i), 4UI, _objPhaseBuffer)
                SetMem(_objSourceKernel(i), 5UI, _objModeBuffer)
                SetMem(_objSourceKernel(i), 6UI, _objPulseShapeBuffer)
                SetMem(_objSourceKernel(i), 7UI, _objOnWidthBuffer)
                SetMem(_objSourceKernel(i), 8UI, _objOffWidthBuffer)
                SetMem(_objSourceKernel(i), 9UI, _objDetachStepBuffer)
                SetMem(_objSourceKernel(i), 10UI, _frequencyBuffer)
                ' Argument 11, the time, is set before each launch.
                SetInt(_objSourceKernel(i), 12UI, _objSourceCount)
                SetMem(_objSourceKernel(i), 13UI, _objOffWidthBaseBuffer)
                SetMem(_objSourceKernel(i), 14UI, _objRandomizeOffWidthAmountBuffer)
                SetMem(_objSourceKernel(i), 15UI, _objCycleAnchorBuffer)
                SetMem(_objSourceKernel(i), 16UI, _objRngStateBuffer)
            End If
        Next

        ' Global work sizes.
        _grid2D(0) = New IntPtr(_width)
        _grid2D(1) = New IntPtr(_height)
        _grid1D(0) = New IntPtr(Math.Max(1, _sourceCount))
        _objGrid1D(0) = New IntPtr(Math.Max(1, _objSourceCount))

        ' Host buffers for the display fields.
        _hostField = New Single(_cells - 1) {}
        If _track Then _hostIntensity = New Single(_cells - 1) {}
        _current = 0
    End Sub

    ''' <summary>
    ''' Example: maxC2 = 0.75 gives sqrt(0.75 × 10.666667 / 2) = sqrt(4) = 2 sub-steps; maxC2 = 0.1
    ''' gives about 0.73, rounded up to 1. A zero or negative maximum returns 1.
    ''' </summary>
    Private Shared Function ComputeSubSteps(ByVal maxC2 As Single) As Integer
        If maxC2 <= 0.0F Then Return 1
        Dim subSteps As Double = Math.Ceiling(Math.Sqrt(maxC2 * 10.666666984558105 / 2.0))
        Return Math.Max(1, CInt(subSteps))
    End Function

    ''' <summary>
    ''' Builds the OpenCL C text for the main program; SourceElement.DetachRampSteps is written in
    ''' as a literal, so the kernels use the value present when the program is built.
    ''' </summary>
    Private Shared Function KernelSource(ByVal use4thOrderLaplacian As Boolean) As String
        Dim source As New Text.StringBuilder()

        source.AppendLine("#define USE_4TH_ORDER " & If(use4thOrderLaplacian, "1", "0"))
        source.AppendLine()
        source.AppendLine("__kernel void wave_step(__global const float* u, __global float* up, __global const float* c2,")
        source.AppendLine("                        __global const float* d, __global float* inten,")
        source.AppendLine("                        const int w, const int h, const int stride, const int track, const float c2Scale,")
        source.AppendLine("                        const float intensityAlpha, __global float* inten1, __global float* intenOut,")
        source.AppendLine("                        const float intensityScale)")
        source.AppendLine("{")
        source.AppendLine("    int x = get_global_id(0);")
        source.AppendLine("    int y = get_global_id(1);")
        ' Guard for work items outside the scene.
        source.AppendLine("    if (x >= w || y >= h) return;")
        ' Work item (x, y) maps to its padded index, so neighbour reads at ±1 or ±stride hit the
        ' zero border at the scene edges.
        source.AppendLine("    int i = (y + 1) * stride + x + 1;")
        source.AppendLine("    float uc = u[i];")
        source.AppendLine("    float lap;")
        source.AppendLine("#if USE_4TH_ORDER")
        ' The wide stencil reaches two cells out but the padding is one cell, so cells next to the
        ' border fall back to the nine-point stencil.
        source.AppendLine("    if (x >= 1 && x <= w - 2 && y >= 1 && y <= h - 2) {")
        ' The weights sum to 4 × (-1/12) + 4 × (4/3) - 5 = 0, so a flat field gives lap = 0.
        source.AppendLine("        lap = (-1.0f / 12.0f) * (u[i - 2] + u[i + 2] + u[i - 2 * stride] + u[i + 2 * stride])")
        source.AppendLine("            + (4.0f / 3.0f) * (u[i - 1] + u[i + 1] + u[i - stride] + u[i + stride])")
        source.AppendLine("            - 5.0f * uc;")
        source.AppendLine("    } else {")
        ' The weights sum to 4 × 0.066 + 4 × 0.184 = 1.0, so a flat field gives lap = 0 here too.
        source.AppendLine("        lap = 0.066f * (u[i - stride - 1] + u[i - stride + 1] + u[i + stride - 1] + u[i + stride + 1])")
        source.AppendLine("            + 0.184f * (u[i - 1] + u[i + 1] + u[i - stride] + u[i + stride]) - uc;")
        source.AppendLine("    }")
        source.AppendLine("#else")
        source.AppendLine("    lap = 0.066f * (u[i - stride - 1] + u[i - stride + 1] + u[i + stride - 1] + u[i + stride + 1])")
        source.AppendLine("        + 0.184f * (u[i - 1] + u[i + 1] + u[i - stride] + u[i + stride]) - uc;")
        source.AppendLine("#endif")
        ' up holds the previous value and is overwritten with the new one, and u is only read, so
        ' each item reads and writes up only at its own index; d scales the velocity term, so d =
        ' 1 keeps it whole.
        source.AppendLine("    float nv = uc + (uc - up[i]) * d[i] + lap * c2[i] * c2Scale;")
        source.AppendLine("    up[i] = nv;")
        source.AppendLine("    if (track != 0) {")
        ' Two chained exponential averages of the squared new value; the output averages both
        ' stages. Example: alpha 0.5, both stages 0 and nv = 2 give s1 = 2, s2 = 1 and an output
        ' of 1.5 × intensityScale.
        source.AppendLine("        float s1 = inten1[i] * intensityAlpha + nv * nv * (1.0f - intensityAlpha);")
        source.AppendLine("        inten1[i] = s1;")
        source.AppendLine("        float s2 = inten[i] * intensityAlpha + s1 * (1.0f - intensityAlpha);")
        source.AppendLine("        inten[i] = s2;")
        source.AppendLine("        intenOut[i] = (s1 * 0.5f + s2 * 0.5f) * intensityScale;")
        source.AppendLine("    }")
        source.AppendLine("}")
        source.AppendLine()
        source.AppendLine("__kernel void apply_sources(__global float* u, __global const int* idx, __global const int* level,")
        source.AppendLine("                            __global const float* freq, const float t, const float amp, const int n)")
        source.AppendLine("{")
        source.AppendLine("    int k = get_global_id(0);")
        source.AppendLine("    if (k >= n) return;")
        source.AppendLine("    int p = idx[k];")
        ' The cell keeps 90% of its value and gains 10% of the sinusoid; t is the whole-step count
        ' passed by AdvanceOneStep.
        source.AppendLine("    u[p] = u[p] * 0.9f + sin(freq[level[k]] * t) * amp * 0.1f;")
        source.AppendLine("}")
        source.AppendLine()
        ' Random-number generator for the per-source randomized pause width.
        source.AppendLine("inline uint xorshift32(uint x)")
        source.AppendLine("{")
        source.AppendLine("    x ^= x << 13;")
        source.AppendLine("    x ^= x >> 17;")
        source.AppendLine("    x ^= x << 5;")
        source.AppendLine("    return x;")
        source.AppendLine("}")
        source.AppendLine()
        source.AppendLine("__kernel void apply_object_sources(__global float* u, __global const int* idx, __global const float* elemFreq,")
        source.AppendLine("                                   __global const float* amp, __global const float* phase, __global const int* mode,")
        source.AppendLine("                                   __global const int* pulseShape, __global const int* onWidth, __global int* offWidth,")
        source.AppendLine("                                   __global const int* detachStep,")
        source.AppendLine("                                   __global const float* freq, const float t, const int n,")
        source.AppendLine("                                   __global const int* offWidthBase, __global const int* offWidthRandomizeAmount,")
        source.AppendLine("                                   __global float* cycleAnchor, __global int* rngState)")
        source.AppendLine("{")
        source.AppendLine("    int k = get_global_id(0);")
        source.AppendLine("    if (k >= n) return;")
        ' Fade-out of the amplitude for detached objects.
        source.AppendLine("    float detachFade = 1.0f;")
        ' A negative detachStep means the element is never detached; otherwise its amplitude falls
        ' linearly to zero over DetachRampSteps steps, after which it stops writing the cell at
        ' all.
        source.AppendLine("    if (detachStep[k] >= 0) {")
        source.AppendLine("        float stepsSinceDetach = t - (float)detachStep[k];")
        source.AppendLine("        if (stepsSinceDetach >= " & SourceElement.DetachRampSteps.ToString() & ".0f) return;")
        source.AppendLine("        if (stepsSinceDetach > 0.0f) detachFade = 1.0f - stepsSinceDetach / " & SourceElement.DetachRampSteps.ToString() & ".0f;")
        source.AppendLine("    }")
        source.AppendLine("    float f = elemFreq[k];")
        source.AppendLine("    float envelope = 1.0f;")
        ' Only mode 1 shapes the amplitude; mode 0 keeps envelope 1.
        source.AppendLine("    if (mode[k] != 0) {")
        source.AppendLine("        int ow = offWidth[k];")
        source.AppendLine("        int period = onWidth[k] + ow;")
        ' Widths are counted in carrier cycles; a period of 0 or less leaves the element
        ' unmodulated.
        source.AppendLine("        if (period > 0) {")
        ' Number of carrier cycles elapsed at time t, since f is in radians per step.
        source.AppendLine("            float cycleClock = f * t / (2.0f * M_PI_F);")
        source.AppendLine("            float pos;")
        source.AppendLine("            int isFirstCycle;")
        source.AppendLine("            if (offWidthRandomizeAmount[k] <= 0) {")
        ' Shifting by the off width puts pos at ow when t = 0, the start of the on span, so the
        ' first pulse begins at once. Example: on 2, off 3: cycles 0 to 2 give pos 3 to 5 (on),
        ' cycles 2 to 5 give pos 0 to 3 (off), then it repeats.
        source.AppendLine("                float adjustedClock = cycleClock + (float)ow;")
        source.AppendLine("                isFirstCycle = (floor(adjustedClock / (float)period) == 0.0f) ? 1 : 0;")
        source.AppendLine("                pos = adjustedClock - period * floor(adjustedClock / (float)period);")
        source.AppendLine("            } else {")
        ' With randomized off widths the period varies between cycles, so position is measured
        ' from an anchor that moves one whole period at a time; here pos starts at 0, inside the
        ' off span.
        source.AppendLine("                pos = cycleClock - cycleAnchor[k];")
        source.AppendLine("                int guard = 0;")
        ' Catches up over every period completed since the last launch, drawing a fresh off width
        ' for each; guard stops after 1000 periods in one launch.
        source.AppendLine("                while (pos >= (float)period && guard < 1000) {")
        source.AppendLine("                    cycleAnchor[k] += (float)period;")
        source.AppendLine("                    pos -= (float)period;")
        source.AppendLine("                    uint state = xorshift32((uint)rngState[k]);")
        source.AppendLine("                    rngState[k] = (int)state;")
        source.AppendLine("                    int amt = offWidthRandomizeAmount[k];")
        source.AppendLine("                    int span = 2 * amt + 1;")
        ' Example: base 4, amount 2 gives span 5, r in -2..2 and an off width of 2..6; a result
        ' below 1 is raised to 1.
        source.AppendLine("                    int r = (int)(state % (uint)span) - amt;")
        source.AppendLine("                    ow = offWidthBase[k] + r;")
        source.AppendLine("                    if (ow < 1) ow = 1;")
        source.AppendLine("                    offWidth[k] = ow;")
        source.AppendLine("                    period = onWidth[k] + ow;")
        source.AppendLine("                    guard++;")
        source.AppendLine("                }")
        ' Clamped so the envelope never sees a position before the period start.
        source.AppendLine("                if (pos < 0.0f) pos = 0.0f;")
        ' The first cycle is the one before the anchor has moved.
        source.AppendLine("                isFirstCycle = (cycleAnchor[k] == 0.0f) ? 1 : 0;")
        source.AppendLine("            }")
        ' Shape 0 is silent during the off span and then a Gaussian over the on span. Example:
        ' onWidth 6 gives center 3 and sigma 1, so the envelope is 1 mid-pulse and exp(-4.5) ≈
        ' 0.011 at both ends.
        source.AppendLine("            if (pulseShape[k] == 0) {")
        source.AppendLine("                if (pos < (float)ow) {")
        source.AppendLine("                    envelope = 0.0f;")
        source.AppendLine("                } else {")
        source.AppendLine("                    float onPos = pos - (float)ow;")
        source.AppendLine("                    float center = onWidth[k] / 2.0f;")
        ' The floor keeps the division finite when onWidth is 0.
        source.AppendLine("                    float sigma = max(onWidth[k] / 6.0f, 1.0e-6f);")
        source.AppendLine("                    float dd = (onPos - center) / sigma;")
        source.AppendLine("                    envelope = exp(-0.5f * dd * dd);")
        source.AppendLine("                }")
        source.AppendLine("            } else {")
        source.AppendLine("                // a flat-topped pulse (envelope 1 while on, 0 while off) with a short, FIXED-width")
        source.AppendLine("                // (in cycles) smoothed edge at the rise and the fall - fixed, so a long off span")
        source.AppendLine("                // sits at (very close to) 0 for nearly all of it instead of lingering. The math is")
        source.AppendLine("                // exactly the on-first formula, fed a coordinate shifted so the on span starts at 0.")
        source.AppendLine("                float shifted = pos - (float)ow;")
        ' In the off span shifted is negative; adding one period makes it read as time after the
        ' last pulse fell, except in the first cycle, where no pulse came before.
        source.AppendLine("                if (shifted < 0.0f && !isFirstCycle) shifted += (float)period;")
        source.AppendLine("                float edgeWidth = 0.35f;")
        source.AppendLine("                float dFall = shifted - (float)onWidth[k];")
        source.AppendLine("                float dRise = shifted;")
        ' dRise is wrapped into roughly ±half a period, so the rise term reacts only near the
        ' start of its own pulse.
        source.AppendLine("                if (dRise > (float)period / 2.0f) dRise -= (float)period;")
        ' Each atan term moves from 0 to 1 over about edgeWidth cycles, and their product is near
        ' 1 inside the on span. Example: onWidth 4 at shifted = 2 gives rising ≈ falling ≈ 0.945
        ' and envelope ≈ 0.89.
        source.AppendLine("                float rising = 0.5f + atan(dRise / edgeWidth) / M_PI_F;")
        source.AppendLine("                float falling = 0.5f - atan(dFall / edgeWidth) / M_PI_F;")
        source.AppendLine("                envelope = rising * falling;")
        source.AppendLine("            }")
        source.AppendLine("        }")
        source.AppendLine("    }")
        ' The phase offsets each element's carrier, and the same 90/10 blend as apply_sources
        ' writes the value.
        source.AppendLine("    float v = sin(phase[k] + f * t) * amp[k] * envelope * detachFade;")
        source.AppendLine("    int p = idx[k];")
        source.AppendLine("    u[p] = u[p] * 0.9f + v * 0.1f;")
        source.AppendLine("}")

        Return source.ToString()
    End Function

    ''' <summary>
    ''' Creates a read-write buffer sized to data and fills it with a blocking write, so data may be
    ''' reused or dropped once the call returns.
    ''' </summary>
    Private Function CreateFloatBuffer(ByVal data As Single()) As IntPtr
        ' Byte size in Long: four bytes per Single.
        Dim size As New IntPtr(data.Length * 4L)
        Dim err As Integer = 0
        ' Flags 1 = CL_MEM_READ_WRITE.
        Dim buffer As IntPtr = OpenClApi.clCreateBuffer(_context, 1UL, size, IntPtr.Zero, err)
        OpenClApi.Check(err, "clCreateBuffer")
        OpenClApi.Check(OpenClApi.clEnqueueWriteBufferFloat(_queue, buffer, 1UI, IntPtr.Zero, size, data, 0UI, IntPtr.Zero, IntPtr.Zero), "clEnqueueWriteBuffer")
        Return buffer
    End Function

    ''' <summary>
    ''' Same as CreateFloatBuffer for Integer data, four bytes per value.
    ''' </summary>
    Private Function CreateIntBuffer(ByVal data As Integer()) As IntPtr
        Dim size As New IntPtr(data.Length * 4L)
        Dim err As Integer = 0
        Dim buffer As IntPtr = OpenClApi.clCreateBuffer(_context, 1UL, size, IntPtr.Zero, err)
        OpenClApi.Check(err, "clCreateBuffer")
        OpenClApi.Check(OpenClApi.clEnqueueWriteBufferInt(_queue, buffer, 1UI, IntPtr.Zero, size, data, 0UI, IntPtr.Zero, IntPtr.Zero), "clEnqueueWriteBuffer")
        Return buffer
    End Function

    Private Function CreateKernel(ByVal name As String) As IntPtr
        Return CreateKernelFrom(_program, name)
    End Function

    ''' <summary>
    ''' Shared by the main program and the probe program.
    ''' </summary>
    Private Function CreateKernelFrom(ByVal program As IntPtr, ByVal name As String) As IntPtr
        Dim err As Integer = 0
        Dim kernel As IntPtr = OpenClApi.clCreateKernel(program, name, err)
        OpenClApi.Check(err, "clCreateKernel " & name)
        Return kernel
    End Function

    ''' <summary>
    ''' A buffer argument passes the handle itself, whose size is the pointer size of the process.
    ''' </summary>
    Private Shared Sub SetMem(ByVal kernel As IntPtr, ByVal index As UInt32, ByVal value As IntPtr)
        OpenClApi.Check(OpenClApi.clSetKernelArgMem(kernel, index, New IntPtr(IntPtr.Size), value), "clSetKernelArg")
    End Sub

    Private Shared Sub SetInt(ByVal kernel As IntPtr, ByVal index As UInt32, ByVal value As Integer)
        OpenClApi.Check(OpenClApi.clSetKernelArgInt(kernel, index, New IntPtr(4), value), "clSetKernelArg")
    End Sub

    Private Shared Sub SetFloat(ByVal kernel As IntPtr, ByVal index As UInt32, ByVal value As Single)
        OpenClApi.Check(OpenClApi.clSetKernelArgFloat(kernel, index, New IntPtr(4), value), "clSetKernelArg")
    End Sub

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
    ''' Padded layout: Stride values per row and Height + 2 rows, border included; refreshed only by
    ''' PrepareFrame.
    ''' </summary>
    Public ReadOnly Property FieldData As Single() Implements IWaveEngine.FieldData
        Get
            Return _hostField
        End Get
    End Property

    ''' <summary>
    ''' Nothing when intensity is not tracked; refreshed only by PrepareFrame.
    ''' </summary>
    Public ReadOnly Property IntensityData As Single() Implements IWaveEngine.IntensityData
        Get
            Return _hostIntensity
        End Get
    End Property

    ''' <summary>
    ''' Enqueues one full time step without waiting: sources are written into the current field,
    ''' then the stencil runs once or _subSteps times, each launch flipping the field index.
    ''' </summary>
    Public Sub AdvanceOneStep() Implements IWaveEngine.AdvanceOneStep
        Dim idx As Integer = _current

        ' Sources act before the stencil, on the buffer the first step kernel reads as current.
        If _sourceCount > 0 Then
            ' The time is the whole-step count as Single; sub-steps do not advance it.
            SetFloat(_sourceKernel(idx), 4UI, CSng(_time))
            OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _sourceKernel(idx), 1UI, Nothing, _grid1D, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                            "clEnqueueNDRangeKernel (sources)")
        End If

        If _objSourceCount > 0 Then
            SetFloat(_objSourceKernel(idx), 11UI, CSng(_time))
            OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _objSourceKernel(idx), 1UI, Nothing, _objGrid1D, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                            "clEnqueueNDRangeKernel (object sources)")
        End If

        ' With a single step, argument 8 keeps the value set in Build.
        If _subSteps <= 1 Then
            OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _stepKernel(idx), 2UI, Nothing, _grid2D, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero), "clEnqueueNDRangeKernel (step)")
            idx = 1 - idx
        Else
            ' The intensity is updated only in the last sub-step.
            For k As Integer = 1 To _subSteps
                ' Earlier sub-steps skip the averaging, so the intensity gets one sample per full
                ' step, as in the single-step case.
                Dim withIntensity As Integer = If(k = _subSteps AndAlso _track, 1, 0)
                SetInt(_stepKernel(idx), 8UI, withIntensity)
                OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _stepKernel(idx), 2UI, Nothing, _grid2D, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                                "clEnqueueNDRangeKernel (step)")
                idx = 1 - idx
            Next
        End If

        ' Every 16th step the queue is drained.
        _current = idx
        _time += 1.0
        _sinceFinish += 1
        ' Draining every 16 steps bounds how much work waits in the queue ahead of the host.
        If _sinceFinish >= 16 Then
            _sinceFinish = 0
            OpenClApi.Check(OpenClApi.clFinish(_queue), "clFinish")
        End If
    End Sub

    Public Sub PrepareFrame(ByVal needField As Boolean, ByVal needIntensity As Boolean) Implements IWaveEngine.PrepareFrame
        ' Blocking reads of the fields into the host buffers.
        Dim size As New IntPtr(_cells * 4L)
        ' The blocking read waits for all earlier commands on the in-order queue, so the host sees
        ' the field after every enqueued step.
        If needField Then OpenClApi.Check(OpenClApi.clEnqueueReadBufferFloat(_queue, _field(_current), 1UI, IntPtr.Zero, size, _hostField, 0UI, IntPtr.Zero, IntPtr.Zero),
                                          "clEnqueueReadBuffer")
        ' Without tracking nothing is read and IntensityData stays Nothing.
        If needIntensity AndAlso _track Then OpenClApi.Check(OpenClApi.clEnqueueReadBufferFloat(_queue, _intensityOutBuffer, 1UI, IntPtr.Zero, size, _hostIntensity, 0UI,
                                                                                               IntPtr.Zero, IntPtr.Zero), "clEnqueueReadBuffer")
        ' The periodic clFinish counter restarts here, as after the blocking reads above.
        _sinceFinish = 0
    End Sub

    ''' <summary>
    ''' Builds the separate probe program: series sampling into the history buffer, accumulation of
    ''' integrated intensity totals, and gathering of profile values.
    ''' </summary>
    Private Shared Function ProbeKernelSource() As String
        Dim source As New System.Text.StringBuilder()

        source.AppendLine("__kernel void probe_sample(__global const float* u, __global const float* inten, __global const int* pix,")
        source.AppendLine("                           __global const int* info, __global float* hist, const int row, const int n)")
        source.AppendLine("{")
        source.AppendLine("    int p = get_global_id(0);")
        source.AppendLine("    if (p >= n) return;")
        ' info holds four ints per probe: first pixel in pix, pixel count, intensity flag and mean
        ' flag; a slot with count 0 writes 0.
        source.AppendLine("    int start = info[p * 4];")
        source.AppendLine("    int count = info[p * 4 + 1];")
        source.AppendLine("    int useI = info[p * 4 + 2];")
        source.AppendLine("    int mean = info[p * 4 + 3];")
        source.AppendLine("    float s = 0.0f;")
        source.AppendLine("    if (useI != 0) {")
        ' pix values index the padded matrix directly, so they must lie in 0 to _cells - 1.
        source.AppendLine("        for (int k = 0; k < count; k++) s += inten[pix[start + k]];")
        source.AppendLine("    } else {")
        source.AppendLine("        for (int k = 0; k < count; k++) s += u[pix[start + k]];")
        source.AppendLine("    }")
        source.AppendLine("    if (mean != 0 && count > 0) s = s / (float)count;")
        ' Row-major history: row r holds one value per probe, n values per row.
        source.AppendLine("    hist[row * n + p] = s;")
        source.AppendLine("}")
        source.AppendLine()

        source.AppendLine("__kernel void profile_accumulate(__global const float* inten, __global const int* ppix,")
        source.AppendLine("                                 __global const int* pmode, __global const int* pStartFlag, __global const int* pStartStep,")
        source.AppendLine("                                 __global float* total, const int step, const int n)")
        source.AppendLine("{")
        source.AppendLine("    int k = get_global_id(0);")
        source.AppendLine("    if (k >= n) return;")
        ' Only integrating pixels (mode 2) accumulate, and a pixel with a start flag waits until
        ' step reaches its start step.
        source.AppendLine("    if (pmode[k] != 2) return;")
        source.AppendLine("    if (pStartFlag[k] != 0 && step < pStartStep[k]) return;")
        ' Each work item owns one total, so no two items add to the same element.
        source.AppendLine("    total[k] += inten[ppix[k]];")
        source.AppendLine("}")
        source.AppendLine()

        source.AppendLine("__kernel void profile_gather(__global const float* u, __global const float* inten, __global const int* ppix,")
        source.AppendLine("                             __global const int* pmode, __global const float* total, __global float* outv, const int n)")
        source.AppendLine("{")
        source.AppendLine("    int k = get_global_id(0);")
        source.AppendLine("    if (k >= n) return;")
        source.AppendLine("    int m = pmode[k];")
        source.AppendLine("    float v;")
        ' Mode 2 returns the running total, mode 1 the current intensity, any other mode the field
        ' value.
        source.AppendLine("    if (m == 2) v = total[k];")
        source.AppendLine("    else if (m == 1) v = inten[ppix[k]];")
        source.AppendLine("    else v = u[ppix[k]];")
        source.AppendLine("    outv[k] = v;")
        source.AppendLine("}")
        Return source.ToString()
    End Function

    Public Sub SetProbes(ByVal sampler As ProbeSampler) Implements IWaveEngine.SetProbes
        ' With a null or empty sampler _probeSampler stays Nothing, and every later probe method
        ' returns early.
        If sampler Is Nothing OrElse sampler.Count = 0 Then Return
        Try
            ' Intensity probes read _intensityOutBuffer, which holds data only when tracking is
            ' on.
            If sampler.NeedsIntensity AndAlso Not _track Then Throw New InvalidOperationException("the intensity is not tracked")

            ' Separate program for the probe kernels.
            Dim err As Integer = 0
            Dim devices() As IntPtr = {_deviceId}
            Dim sources() As String = {ProbeKernelSource()}
            _probeProgram = OpenClApi.clCreateProgramWithSource(_context, 1UI, sources, Nothing, err)
            OpenClApi.Check(err, "clCreateProgramWithSource (probes)")
            err = OpenClApi.clBuildProgram(_probeProgram, 1UI, devices, "", IntPtr.Zero, IntPtr.Zero)
            If err <> OpenClApi.CL_SUCCESS Then
                Dim log As String = OpenClApi.BuildLog(_probeProgram, _deviceId)
                Throw New InvalidOperationException("the probe program for the GPU could not be built (" & OpenClApi.ErrorName(err) &
                                                    ")" & If(log.Length > 0, ": " & log, ""))
            End If

            If sampler.HasSeries Then SetUpSeriesProbes(sampler)

            If sampler.HasProfiles Then SetUpProfileProbes(sampler)

            ' Save the sampler and start the measurements.
            _probeSampler = sampler
        Catch ex As Exception
            ' Any failure, including the tracking check above, is rethrown with a common prefix
            ' and the original as inner exception.
            Throw New InvalidOperationException("the probes could not be set up on the GPU: " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the series probes for probe_sample, allocates ProbeRows rows of history, and binds
    ''' one kernel copy per field buffer.
    ''' </summary>
    Private Sub SetUpSeriesProbes(ByVal sampler As ProbeSampler)
        Dim count As Integer = sampler.Count
        Dim err As Integer = 0

        ' All pixels of the series probes in one array; per probe four ints: start, count, intensity flag, mean flag.
        Dim seriesTotal As Integer = 0
        For index = 0 To count - 1
            If Not sampler.IsProfile(index) Then seriesTotal += sampler.Pixels(index).Length
        Next
        ' At least one element, since OpenCL rejects buffers of size zero.
        Dim allPixels(Math.Max(seriesTotal, 1) - 1) As Integer
        ' info has a slot for every sampler index; profile slots stay zero, so probe_sample writes
        ' 0 for them and ReadProbeHistory skips them.
        Dim info(count * 4 - 1) As Integer
        Dim pixelIndex As Integer = 0
        For index = 0 To count - 1
            If sampler.IsProfile(index) Then Continue For
            Dim pixels() As Integer = sampler.Pixels(index)
            Array.Copy(pixels, 0, allPixels, pixelIndex, pixels.Length)
            info(index * 4) = pixelIndex
            info(index * 4 + 1) = pixels.Length
            info(index * 4 + 2) = If(sampler.UseIntensity(index), 1, 0)
            ' Series probes always average over their pixels.
            info(index * 4 + 3) = 1
            pixelIndex += pixels.Length
        Next
        _pixelBuffer = CreateIntBuffer(allPixels)
        _infoBuffer = CreateIntBuffer(info)
        ' ProbeRows × count floats in bytes; left unfilled because only rows already written are
        ' ever read.
        Dim size As New IntPtr(ProbeRows * 4L * count)
        _historyBuffer = OpenClApi.clCreateBuffer(_context, 1UL, size, IntPtr.Zero, err)
        OpenClApi.Check(err, "clCreateBuffer (probes)")

        For i As Integer = 0 To 1
            _probeKernel(i) = CreateKernelFrom(_probeProgram, "probe_sample")
            SetMem(_probeKernel(i), 0UI, _field(i))
            SetMem(_probeKernel(i), 1UI, _intensityOutBuffer)
            SetMem(_probeKernel(i), 2UI, _pixelBuffer)
            SetMem(_probeKernel(i), 3UI, _infoBuffer)
            SetMem(_probeKernel(i), 4UI, _historyBuffer)
            ' A placeholder row; SampleProbes sets the real one before each launch.
            SetInt(_probeKernel(i), 5UI, 0)
            SetInt(_probeKernel(i), 6UI, count)
        Next
        _probeGrid(0) = New IntPtr(count)
        _probeValues.Clear()
        For index = 0 To count - 1
            _probeValues.Add(New List(Of Single)())
        Next
        _probeRow = 0
    End Sub

    Private Sub SetUpProfileProbes(ByVal sampler As ProbeSampler)
        Dim count As Integer = sampler.Count

        ' All pixels of the profiles in one array, with mode (0 field, 1 intensity, 2 integrated intensity) and start step per pixel.
        Dim profileTotal As Integer = 0
        For index = 0 To count - 1
            If sampler.IsProfile(index) Then profileTotal += sampler.Pixels(index).Length
        Next
        ' These arrays hold one element per profile pixel, not one per probe.
        Dim ppix(profileTotal - 1) As Integer
        Dim pmode(profileTotal - 1) As Integer
        Dim pStartFlag(profileTotal - 1) As Integer
        Dim pStartStep(profileTotal - 1) As Integer
        _profileStart = New Integer(count - 1) {}
        _profileIntegrates = False
        Dim profilePos As Integer = 0
        For index = 0 To count - 1
            ' Recorded for every index, so a profile's offset is the running total of earlier
            ' profile pixels; offsets of non-profile indices are never read.
            _profileStart(index) = profilePos
            If Not sampler.IsProfile(index) Then Continue For
            Dim pixels() As Integer = sampler.Pixels(index)
            ' Integration takes precedence over plain intensity.
            Dim mode As Integer = If(sampler.Integrate(index), 2, If(sampler.UseIntensity(index), 1, 0))
            If mode = 2 Then _profileIntegrates = True
            Dim hasStartStep As Integer = If(sampler.UseStartAfterStep(index), 1, 0)
            Dim startStep As Integer = sampler.StartAfterStep(index)
            For n = 0 To pixels.Length - 1
                ppix(profilePos + n) = pixels(n)
                pmode(profilePos + n) = mode
                pStartFlag(profilePos + n) = hasStartStep
                pStartStep(profilePos + n) = startStep
            Next
            profilePos += pixels.Length
        Next
        _profileCount = profileTotal
        _profilePixelBuffer = CreateIntBuffer(ppix)
        _profileModeBuffer = CreateIntBuffer(pmode)
        ' Totals start at zero and only profile_accumulate adds to them.
        _profileTotalBuffer = CreateFloatBuffer(New Single(profileTotal - 1) {})
        _profileOutBuffer = CreateFloatBuffer(New Single(profileTotal - 1) {})

        For i As Integer = 0 To 1
            _gatherKernel(i) = CreateKernelFrom(_probeProgram, "profile_gather")
            SetMem(_gatherKernel(i), 0UI, _field(i))
            SetMem(_gatherKernel(i), 1UI, _intensityOutBuffer)
            SetMem(_gatherKernel(i), 2UI, _profilePixelBuffer)
            SetMem(_gatherKernel(i), 3UI, _profileModeBuffer)
            SetMem(_gatherKernel(i), 4UI, _profileTotalBuffer)
            SetMem(_gatherKernel(i), 5UI, _profileOutBuffer)
            SetInt(_gatherKernel(i), 6UI, profileTotal)
        Next

        ' Accumulation kernel, only when a profile integrates the intensity.
        If _profileIntegrates Then
            _profileStartFlagBuffer = CreateIntBuffer(pStartFlag)
            _profileStartStepBuffer = CreateIntBuffer(pStartStep)
            _accumulateKernel = CreateKernelFrom(_probeProgram, "profile_accumulate")
            SetMem(_accumulateKernel, 0UI, _intensityOutBuffer)
            SetMem(_accumulateKernel, 1UI, _profilePixelBuffer)
            SetMem(_accumulateKernel, 2UI, _profileModeBuffer)
            SetMem(_accumulateKernel, 3UI, _profileStartFlagBuffer)
            SetMem(_accumulateKernel, 4UI, _profileStartStepBuffer)
            SetMem(_accumulateKernel, 5UI, _profileTotalBuffer)
            ' Argument 6, the step, is set in SampleProbes before each launch.
            SetInt(_accumulateKernel, 7UI, profileTotal)
        End If

        _profileGrid(0) = New IntPtr(profileTotal)
    End Sub

    ''' <summary>
    ''' Enqueues one history row for series probes and one accumulation of integrated totals, both
    ''' reading the buffers as they stand after the steps enqueued so far.
    ''' </summary>
    Public Sub SampleProbes() Implements IWaveEngine.SampleProbes
        If _probeSampler Is Nothing Then Return
        Dim idx As Integer = _current
        If _probeSampler.HasSeries Then
            ' A full history is flushed to the host lists first, so no row beyond ProbeRows - 1 is
            ' ever written.
            If _probeRow >= ProbeRows Then ReadProbeHistory()
            SetInt(_probeKernel(idx), 5UI, _probeRow)
            OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _probeKernel(idx), 1UI, Nothing, _probeGrid, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                            "clEnqueueNDRangeKernel (probes)")
            _probeRow += 1
        End If
        If _profileIntegrates Then
            ' Compared in the kernel with each pixel's start step; it is the whole-step count kept
            ' by AdvanceOneStep.
            SetInt(_accumulateKernel, 6UI, CInt(_time))
            OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _accumulateKernel, 1UI, Nothing, _profileGrid, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                            "clEnqueueNDRangeKernel (totals)")
        End If
    End Sub

    Private Sub ReadProbeHistory()
        ' Reads the collected rows from the GPU into the host lists and starts again at row 0.
        If _probeSampler Is Nothing OrElse _probeRow = 0 Then Return
        Dim count As Integer = _probeSampler.Count
        ' Only the filled rows are read: _probeRow × count floats from the start of the buffer.
        Dim values(_probeRow * count - 1) As Single
        ' Blocking, so every probe launch enqueued before it has finished when the values arrive.
        OpenClApi.Check(OpenClApi.clEnqueueReadBufferFloat(_queue, _historyBuffer, 1UI, IntPtr.Zero, New IntPtr(values.Length * 4L), values, 0UI, IntPtr.Zero, IntPtr.Zero),
                        "clEnqueueReadBuffer (probes)")

        For row = 0 To _probeRow - 1
            For index = 0 To count - 1
                If Not _probeSampler.IsProfile(index) Then
                    ' The value for this probe in this row sits at row * count + index, matching
                    ' hist[row * n + p] in probe_sample.
                    _probeValues(index).Add(values(row * count + index))
                End If
            Next
        Next

        _probeRow = 0
        _sinceFinish = 0
    End Sub

    ''' <summary>
    ''' Returns every series value gathered since the previous call, in order, and empties the host
    ''' lists; profile indices get empty arrays.
    ''' </summary>
    Public Function TakeProbeSamples() As Single()() Implements IWaveEngine.TakeProbeSamples
        ' Without probes the outer array itself is empty, not one entry per index.
        If _probeSampler Is Nothing Then Return New Single(-1)() {}
        Dim count As Integer = _probeSampler.Count
        Dim result(count - 1)() As Single
        If _probeSampler.HasSeries Then ReadProbeHistory()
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
    ''' Gathers the current profile values on the GPU into one array and slices it per profile;
    ''' non-profile indices stay Nothing.
    ''' </summary>
    Public Function ReadProbeProfiles() As Single()() Implements IWaveEngine.ReadProbeProfiles
        If _probeSampler Is Nothing Then Return New Single(-1)() {}
        Dim count As Integer = _probeSampler.Count
        Dim profileResults(count - 1)() As Single
        ' Without profiles every element of the result is Nothing.
        If Not _probeSampler.HasProfiles Then Return profileResults
        Dim idx As Integer = _current
        ' The gather copy at _current reads the newest field.
        OpenClApi.Check(OpenClApi.clEnqueueNDRangeKernel(_queue, _gatherKernel(idx), 1UI, Nothing, _profileGrid, Nothing, 0UI, IntPtr.Zero, IntPtr.Zero),
                        "clEnqueueNDRangeKernel (profiles)")
        Dim values(_profileCount - 1) As Single
        OpenClApi.Check(OpenClApi.clEnqueueReadBufferFloat(_queue, _profileOutBuffer, 1UI, IntPtr.Zero, New IntPtr(_profileCount * 4L), values, 0UI, IntPtr.Zero, IntPtr.Zero),
                        "clEnqueueReadBuffer (profiles)")
        ' The blocking read above has drained the queue, so the periodic clFinish counter
        ' restarts.
        _sinceFinish = 0
        For index = 0 To count - 1
            If Not _probeSampler.IsProfile(index) Then Continue For
            Dim length As Integer = _probeSampler.Pixels(index).Length
            Dim profileValues(length - 1) As Single
            ' Slices start at the offsets recorded by SetUpProfileProbes.
            Array.Copy(values, _profileStart(index), profileValues, 0, length)
            profileResults(index) = profileValues
        Next
        Return profileResults
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseAll()
    End Sub

    Private Sub ReleaseAll()
        ' Releases all OpenCL handles, once.
        If _released Then Return
        _released = True

        Try
            ' Pending commands are completed before their kernels and buffers go; errors are
            ' ignored so the release carries on.
            If _queue <> IntPtr.Zero Then OpenClApi.clFinish(_queue)
        Catch ex As Exception
        End Try

        ' Kernels are released before the buffers bound to them, and programs, queue and context
        ' come last.
        For s = 0 To 1
            ReleaseKernel(_stepKernel(s))
            ReleaseKernel(_sourceKernel(s))
            ReleaseKernel(_objSourceKernel(s))
            ReleaseKernel(_probeKernel(s))
            ReleaseKernel(_gatherKernel(s))
            ReleaseMem(_field(s))
        Next

        ReleaseKernel(_accumulateKernel)
        ReleaseMem(_pixelBuffer)
        ReleaseMem(_infoBuffer)
        ReleaseMem(_historyBuffer)
        ReleaseMem(_profilePixelBuffer)
        ReleaseMem(_profileModeBuffer)
        ReleaseMem(_profileStartFlagBuffer)
        ReleaseMem(_profileStartStepBuffer)
        ReleaseMem(_profileTotalBuffer)
        ReleaseMem(_profileOutBuffer)

        ReleaseMem(_c2Buffer)
        ReleaseMem(_dBuffer)
        ReleaseMem(_intensityBuffer)
        ReleaseMem(_intensityStage1Buffer)
        ReleaseMem(_intensityOutBuffer)

        ReleaseMem(_indexBuffer)
        ReleaseMem(_levelBuffer)
        ReleaseMem(_frequencyBuffer)
        ReleaseMem(_objIndexBuffer)
        ReleaseMem(_objFrequencyBuffer)
        ReleaseMem(_objAmplitudeBuffer)
        ReleaseMem(_objPhaseBuffer)
        ReleaseMem(_objModeBuffer)
        ReleaseMem(_objPulseShapeBuffer)
        ReleaseMem(_objOnWidthBuffer)
        ReleaseMem(_objOffWidthBuffer)
        ReleaseMem(_objDetachStepBuffer)
        ReleaseMem(_objOffWidthBaseBuffer)
        ReleaseMem(_objRandomizeOffWidthAmountBuffer)
        ReleaseMem(_objCycleAnchorBuffer)
        ReleaseMem(_objRngStateBuffer)

        Try
            If _probeProgram <> IntPtr.Zero Then OpenClApi.clReleaseProgram(_probeProgram)
            If _program <> IntPtr.Zero Then OpenClApi.clReleaseProgram(_program)
            If _queue <> IntPtr.Zero Then OpenClApi.clReleaseCommandQueue(_queue)
            If _context <> IntPtr.Zero Then OpenClApi.clReleaseContext(_context)
        Catch ex As Exception
        End Try
        ' Handles are zeroed so nothing refers to released objects.
        _probeProgram = IntPtr.Zero
        _program = IntPtr.Zero
        _queue = IntPtr.Zero
        _context = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' ByRef, so the field or array element itself is zeroed; a zero handle is skipped, which lets
    ''' this run on a partly built object.
    ''' </summary>
    Private Shared Sub ReleaseMem(ByRef handle As IntPtr)
        Try
            If handle <> IntPtr.Zero Then OpenClApi.clReleaseMemObject(handle)
        Catch ex As Exception
        End Try
        handle = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Same pattern as ReleaseMem for kernel handles.
    ''' </summary>
    Private Shared Sub ReleaseKernel(ByRef handle As IntPtr)
        Try
            If handle <> IntPtr.Zero Then OpenClApi.clReleaseKernel(handle)
        Catch ex As Exception
        End Try
        handle = IntPtr.Zero
    End Sub
End Class
