''' <summary>
''' Runs of SimulationRunner as the main window builds them: a user-defined canvas, one object
''' source and the field exported to a video path ending in .mp4 (Media Foundation is missing here,
''' so the runner falls back to .avi).
''' </summary>
Public Class SimulationRunnerTests
    Implements IDisposable

    ''' <summary>
    ''' A unique folder per test instance holds the video output. The constructor creates it, and
    ''' Dispose deletes it along with the video.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "wavesim-runner-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Each job is a 40 x 30 canvas with a damping edge of 4 and one object source at (20, 15).
    ''' Previews are off, and a field frame is visualised every third step.
    ''' </summary>
    Private Function NewJob(steps As Integer) As SimulationJob
        ' The field scheme is read from the copy in the test output folder, so the scheme JSON
        ' files must be copied there on build.
        Dim scheme = ColorSchemeStore.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ColorSchemeList", "Default_Field.json"))
        Dim source As New SourceSettings With {.PosX = 20, .PosY = 15, .HasPosition = True, .Frequency = 30}
        ' A fixed seed keeps the source's elements the same between runs.
        source.GenerateElements(New Random(1))
        Return New SimulationJob With {
            .Width = 40, .Height = 30, .DampingEdge = 4,
            .Settings = New SimulationSettings With {.Steps = steps, .VisualizeEvery = 3, .PreviewField = False, .PreviewIntensity = False},
            .FieldLut = ColorLut.Build(scheme, False, 0, False, False).Argb,
            .FieldVideoPath = Path.Combine(_folder, "run.mp4"),
            .Probes = New List(Of ProbeSettings),
            .ObjectSources = source.Elements}
    End Function

    ''' <summary>Starts the runner and waits for its Finished event.</summary>
    Private Shared Function Run(runner As SimulationRunner, Optional whileRunning As Action = Nothing) As SimulationResult
        ' Finished may be raised off the test thread, so the result is handed back through the
        ' event and read only after Wait returns.
        Dim result As SimulationResult = Nothing
        Dim finished As New Threading.ManualResetEventSlim(False)
        AddHandler runner.Finished, Sub(r)
                                        result = r
                                        finished.Set()
                                    End Sub
        ' The handler is attached before Start, so a fast run cannot finish before anyone is
        ' listening.
        runner.Start()
        ' whileRunning runs on the test thread while the run goes on, to cancel or pause it
        ' mid-run.
        If whileRunning IsNot Nothing Then whileRunning()
        ' A run that has not finished within 60 seconds fails the test instead of hanging it.
        Assert.True(finished.Wait(60000))
        Return result
    End Function

    ''' <summary>The frame count in the AVI header and the number of idx1 entries.</summary>
    Private Shared Function AviCounts(bytes As Byte()) As Tuple(Of Integer, Integer)
        ' In RIFF layout the movi LIST's size sits at 216 and counts from the movi fourcc at 220,
        ' so 220 plus that size is where idx1 starts.
        Dim idx1At = 220 + BitConverter.ToInt32(bytes, 216)
        Assert.Equal("idx1", Text.Encoding.ASCII.GetString(bytes, idx1At, 4))
        ' Each idx1 entry is 16 bytes, so the chunk size divided by 16 gives the entry count. The
        ' header's frame count is read at 48.
        Return Tuple.Create(BitConverter.ToInt32(bytes, 48), BitConverter.ToInt32(bytes, idx1At + 4) \ 16)
    End Function

    <Fact>
    Public Sub ExportRunCompletesWithOneAviFramePerVisualisedStep()
        Dim result = Run(New SimulationRunner(NewJob(10)))

        Assert.Equal(SimulationStatus.Completed, result.Status)
        Assert.Equal(10, result.StepsDone)
        ' The .mp4 request ends up as a .avi file, and no .mp4 is left behind.
        Assert.Equal(Path.Combine(_folder, "run.avi"), result.FieldFile)
        Assert.False(File.Exists(Path.Combine(_folder, "run.mp4")))
        Dim bytes = File.ReadAllBytes(result.FieldFile)
        ' Steps 0, 3, 6 and 9 are visualised.
        Assert.Equal(Tuple.Create(4, 4), AviCounts(bytes))
        ' Skipping idx1's 8-byte header and the entry's id and flags, 16 bytes in, gives the first
        ' frame's offset, which again counts from 220.
        Dim first = 220 + BitConverter.ToInt32(bytes, 220 + BitConverter.ToInt32(bytes, 216) + 16)
        ' Frame data begins 8 bytes into the chunk, after its fourcc and size, and the size at
        ' chunk + 4 bounds the JPEG stream.
        Using jpeg As New MemoryStream(bytes, first + 8, BitConverter.ToInt32(bytes, first + 4)), frame = Image.FromStream(jpeg)
            Assert.Equal(New Size(40, 30), frame.Size)
        End Using
        ' The result also keeps the last field frame at canvas size.
        Assert.Equal(New Size(40, 30), result.LastFieldFrame.Size)
    End Sub

    <Fact>
    Public Sub IntensityOnlyRunKeepsItsLastIntensityFrame()
        ' As the main window builds it when only the intensity is shown: no field table.
        Dim job = NewJob(10)
        ' The field table is reused for the intensity; only the frame size is checked, not its
        ' colours.
        job.IntensityLut = job.FieldLut
        job.FieldLut = Nothing
        job.FieldVideoPath = ""
        job.Settings.PreviewIntensity = True
        Dim result = Run(New SimulationRunner(job))

        Assert.Equal(SimulationStatus.Completed, result.Status)
        ' Without a field table no field frame is kept, while the intensity preview supplies the
        ' last intensity frame.
        Assert.Null(result.LastFieldFrame)
        Assert.Equal(New Size(40, 30), result.LastIntensityFrame.Size)
    End Sub

    <Fact>
    Public Sub CancelEndsTheRunCancelledWithItsVideoClosed()
        ' A million steps is far more than fit in the 300 ms before Cancel, so the run is still
        ' going when Cancel arrives.
        Dim runner As New SimulationRunner(NewJob(1000000))
        Dim result = Run(runner, Sub()
                                     Threading.Thread.Sleep(300)
                                     runner.Cancel()
                                 End Sub)

        Assert.Equal(SimulationStatus.Cancelled, result.Status)
        ' Some steps were done, but not all of them.
        Assert.InRange(result.StepsDone, 1, 999999)
        Dim bytes = File.ReadAllBytes(result.FieldFile)
        ' The RIFF size matching the file length shows the header was completed when the video was
        ' closed after cancelling.
        Assert.Equal(bytes.Length - 8, BitConverter.ToInt32(bytes, 4))
        Dim counts = AviCounts(bytes)
        Assert.Equal(counts.Item1, counts.Item2)
        ' Steps 0, 3, 6 and so on are visualised, so StepsDone steps give (StepsDone + 2) \ 3
        ' frames: 10 steps give 12 \ 3 = 4, as in the export test.
        Assert.Equal((result.StepsDone + 2) \ 3, counts.Item1)
    End Sub

    <Fact>
    Public Sub PausedRunRendersAFrameOnlyOnceTheWorkerHasStopped()
        Dim job = NewJob(1000000)
        Dim runner As New SimulationRunner(job)
        Dim midStep As New Threading.ManualResetEventSlim(False)
        Dim letGo As New Threading.ManualResetEventSlim(False)
        ' The first progress report comes from inside a step: the run is paused there and held.
        AddHandler runner.ProgressChanged, Sub(done, total)
                                               ' Only the first report acts; later reports return
                                               ' at once so the run is not paused again.
                                               If midStep.IsSet Then Return
                                               ' PauseRun is asked for while the worker is still
                                               ' inside the step that raised this event.
                                               runner.PauseRun()
                                               midStep.Set()
                                               ' Blocking here holds the worker mid-step until the
                                               ' test releases it, for at most 10 seconds.
                                               letGo.Wait(10000)
                                           End Sub
        Dim frame As Threading.Tasks.Task(Of Bitmap) = Nothing
        Dim renderedMidStep As Boolean
        Dim result = Run(runner, Sub()
                                     midStep.Wait(10000)
                                     ' RenderCurrentFrame runs on a pool thread because it is
                                     ' expected to block while the worker is mid-step.
                                     frame = Threading.Tasks.Task.Run(Function() runner.RenderCurrentFrame(True, job.FieldLut, 30))
                                     ' Finishing within 300 ms would mean the frame was rendered
                                     ' while the worker was still inside its step.
                                     renderedMidStep = frame.Wait(300)
                                     ' Releasing the handler lets the worker reach its paused
                                     ' state, after which the render may go ahead.
                                     letGo.Set()
                                     frame.Wait(10000)
                                     ' Cancel ends the paused run, so Run's wait for Finished
                                     ' returns.
                                     runner.Cancel()
                                 End Sub)

        Assert.False(renderedMidStep)
        Assert.Equal(New Size(40, 30), frame.Result.Size)
        Assert.Equal(SimulationStatus.Cancelled, result.Status)
    End Sub
End Class
