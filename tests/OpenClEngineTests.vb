''' <summary>
''' Checks that the OpenCL engine gives the CPU engine's results on one small image scene, and that
''' the engine factory falls back to the CPU engine when OpenCL finds no device. Run drives either
''' engine through the same 60-step sequence with four probes. It returns the field, the intensity
''' and each probe's data as a list in a fixed order, which the theory compares value by value
''' within a relative tolerance. The fallback case starts a child test run of itself, and the child
''' hands back its description and note through a file named in an environment variable.
''' </summary>
Public Class OpenClEngineTests
    ''' <summary>Set in the child run of the fallback test: the file it writes its result to.</summary>
    Private Const ChildOutVariable As String = "WAVESIM_OPENCL_FALLBACK_OUT"

    ''' <summary>
    ''' A 48 x 32 image scene: n = 1 with a lens of n = 1.5, a damped patch, one image source,
    ''' and a damping edge.
    ''' </summary>
    Private Shared Function MakeScene() As SceneData
        Using image As New Bitmap(48, 32)
            For y = 0 To 31
                For x = 0 To 47
                    ' Red is 150 inside a circle of radius 6 around (30,16) and 100 elsewhere.
                    ' Green is 120 only at (8,16). Blue is 200 only where y < 4 and x > 40.
                    Dim red = If((x - 30) * (x - 30) + (y - 16) * (y - 16) < 36, 150, 100)
                    image.SetPixel(x, y, Color.FromArgb(red, If(x = 8 AndAlso y = 16, 120, 0), If(y < 4 AndAlso x > 40, 200, 0)))
                Next
            Next
            ' The bitmap is disposed on leaving the Using, after FromImage has produced its
            ' result.
            Return SceneData.FromImage(image, True, 3)
        End Using
    End Function

    ''' <summary>
    ''' Runs 60 steps as SimulationRunner does (factory, SetProbes, AdvanceOneStep +
    ''' SampleProbes, collecting every 10 steps) and gives the field, the intensity, then per
    ''' probe its series and its profile.
    ''' </summary>
    Private Shared Function Run(useGpu As Boolean, use4thOrder As Boolean, ByRef description As String, ByRef note As String) As List(Of Single())
        ' Only the engine choice and the Laplacian order change between calls; everything else is
        ' fixed so the two runs can be compared value by value.
        Dim settings As New SimulationSettings With {.UseGpu = useGpu, .Use4thOrderLaplacian = use4thOrder, .TimeDecayFactor = 2.0}
        Dim objectSources As New List(Of SourceElement) From {
            New SourceElement With {.PosX = 20, .PosY = 8, .Level = 150, .Amplitude = 0.8, .PhaseRad = 0.5},
            New SourceElement With {.PosX = 14, .PosY = 24, .Level = 200, .Mode = SourceMode.Pulsed, .OnWidthCycles = 2, .OffWidthCycles = 1,
                                    .PulseShape = SourcePulseShape.SmoothedSquare}}
        ' Two point probes and two line probes, on the field and on the intensity. The last one
        ' records only after step 20. Each probe adds two arrays, its series then its profile,
        ' giving ten arrays after the field and the intensity.
        Dim probes As New List(Of ProbeSettings) From {
            New ProbeSettings With {.PosAX = 24, .PosAY = 16},
            New ProbeSettings With {.PosAX = 36, .PosAY = 12, .PlaceOn = ProbePlaceOn.Intensity, .Measurement = ProbeMeasurement.IntegratedIntensity},
            New ProbeSettings With {.Kind = ProbeKind.Line, .PosAX = 2, .PosAY = 20, .PosBX = 45, .PosBY = 26},
            New ProbeSettings With {.Kind = ProbeKind.Line, .PosAX = 26, .PosAY = 2, .PosBX = 26, .PosBY = 29, .PlaceOn = ProbePlaceOn.Intensity,
                                    .Measurement = ProbeMeasurement.IntegratedIntensity, .UseStartAfterStep = True, .StartAfterStep = 20}}
        Dim sampler = ProbeSampler.Build(probes, 48, 32)
        Dim collector As New ProbeCollector(sampler)
        Using sim = WaveEngineFactory.Create(MakeScene(), settings, 1.0, True, note, objectSources)
            description = sim.Description
            sim.SetProbes(sampler)
            For [step] = 1 To 60
                sim.AdvanceOneStep()
                ' Probes are sampled after every step, but series and profiles are collected only
                ' every 10th step, six times in all.
                sim.SampleProbes()
                If [step] Mod 10 = 0 Then
                    collector.Collect(sim, [step])
                    collector.CollectProfiles(sim, [step])
                End If
            Next
            ' Called before FieldData and IntensityData are copied out, so the copies follow the
            ' final step.
            sim.PrepareFrame(True, True)
            Dim result As New List(Of Single()) From {sim.FieldData.ToArray(), sim.IntensityData.ToArray()}
            For Each trace In collector.Traces
                ' Take keeps only the first Count values of the series.
                result.Add(trace.Series.Values.Take(trace.Series.Count).ToArray())
                ' A missing profile becomes an empty array. Every probe keeps its two slots, so
                ' the indices in names stay valid.
                result.Add(If(trace.Profile, New Single(-1) {}))
            Next
            Return result
        End Using
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OpenClEngineGivesTheCpuEnginesFieldIntensityAndProbes(use4thOrder As Boolean)
        Dim gpuDescription = "", gpuNote = "", cpuDescription = "", cpuNote = ""
        Dim gpu = Run(True, use4thOrder, gpuDescription, gpuNote)
        Dim cpu = Run(False, use4thOrder, cpuDescription, cpuNote)
        Assert.StartsWith("GPU: ", gpuDescription)
        Assert.Equal("", gpuNote)
        Assert.StartsWith("CPU", cpuDescription)
        ' Labels for the ten arrays by index. A dash marks the profile slot of each point probe
        ' and the series slot of each line probe.
        Dim names = {"field", "intensity", "point series", "-", "point series (integrated)", "-", "-", "line profile", "-", "line profile (integrated)"}
        For k = 0 To cpu.Count - 1
            Assert.True(cpu(k).Length = gpu(k).Length, names(k) & " lengths differ")
            ' The tolerance is relative to the largest magnitude in the CPU array, with a floor of
            ' 1e-3. An array peaking at 0.5 allows 5e-5 per value; an all-zero or empty array
            ' allows 1e-7.
            Dim scale = Math.Max(1.0E-3, cpu(k).Select(Function(v) Math.Abs(v)).DefaultIfEmpty().Max())
            For i = 0 To cpu(k).Length - 1
                ' Assert is reached only on a mismatch, so the message names the array, the index
                ' and both values.
                If Math.Abs(cpu(k)(i) - gpu(k)(i)) > 1.0E-4 * scale Then Assert.True(False, $"{names(k)} [{i}]: CPU {cpu(k)(i)}, OpenCL {gpu(k)(i)}")
            Next
        Next
        ' The run reached the probes: the waves arrived at every one.
        For Each k In {2, 4, 7, 9}
            ' Indices 2 and 4 are the point series, 7 and 9 the line profiles.
            Assert.True(cpu(k).Length > 0 AndAlso cpu(k).Any(Function(v) v <> 0), names(k) & " stayed zero")
        Next
    End Sub

    ''' <summary>
    ''' The ICD loader reads OCL_ICD_VENDORS once per process, so the case without a device
    ''' runs this test again in a child test run whose loader sees an empty vendor folder.
    ''' </summary>
    <Fact>
    Public Sub WithoutOpenClDeviceTheFactoryFallsBackToTheCpuEngineAndSaysWhy()
        Dim childOut = Environment.GetEnvironmentVariable(ChildOutVariable)
        ' Set only in the child run. The child requests the GPU, writes the description and the
        ' note separated by a line feed, and returns without asserting; the parent checks the
        ' file.
        If childOut IsNot Nothing Then
            Dim description = "", note = ""
            Run(True, False, description, note)
            File.WriteAllText(childOut, description & vbLf & note)
            Return
        End If
        Dim folder = Path.Combine(Path.GetTempPath(), "wavesim-novendors-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim outFile = Path.Combine(folder, "result.txt")
            ' The filter names this one test, so the child runs only it and takes the branch
            ' above.
            Dim name = GetType(OpenClEngineTests).FullName & "." & NameOf(WithoutOpenClDeviceTheFactoryFallsBackToTheCpuEngineAndSaysWhy)
            ' CodeBase is a file URI, and LocalPath turns it into the assembly path vstest needs.
            ' UseShellExecute must be False to set environment variables and redirect output.
            Dim start As New ProcessStartInfo("dotnet", $"vstest ""{New Uri(GetType(OpenClEngineTests).Assembly.CodeBase).LocalPath}"" --TestCaseFilter:FullyQualifiedName={name}") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("OCL_ICD_VENDORS") = folder
            start.EnvironmentVariables(ChildOutVariable) = outFile
            Dim output As String
            Using child = Process.Start(start)
                ' Reading all output before WaitForExit keeps the child from blocking on a full
                ' output pipe.
                output = child.StandardOutput.ReadToEnd()
                child.WaitForExit()
            End Using
            ' If the file is missing, the child's output in the message shows why.
            Assert.True(File.Exists(outFile), "the child run wrote nothing: " & output)
            ' Split on the line feed the child wrote between description and note.
            Dim lines = File.ReadAllText(outFile).Split(ChrW(10))
            Assert.StartsWith("CPU", lines(0))
            Assert.Equal("GPU not used: no GPU found through OpenCL", lines(1))
        Finally
            ' The folder holds both the empty vendor list and the result file, so it is removed
            ' whether the checks pass or fail.
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
