Imports System.IO
Imports System.Threading

' -------------------------------------------------------------------
'   SimulationRunner
'   ----------------
'   Runs one wave simulation on a background thread and reports what
'   happens through events that the main form listens to.
'
'   Nothing in the IWaveEngine classes knows about this class — they
'   just "advance one step". This class is the one that knows that the
'   advancing is happening *inside a loop that goes step by step*, and
'   that, at each step, we can either visualise a frame or not. Why?
'   Because it records two video files at once, while computing only
'   one simulation. See the comments on Run() for details.
'
'   What this class has to keep working:
'     - Two video files, one per visualisation mode (Field and/or
'       Intensity) at the user's fps and quality.
'     - Video every Nth solver step; preview time-based (30 fps).
'     - The in-UI playback speed cap.
'     - Probes: samples placed on the grid, recorded every simulated
'       step, burned onto every video frame.
'     - Pause/resume and cancel.
'
'   Threading rules, so nobody trips over a race condition:
'     - Events are raised ON THE BACKGROUND THREAD. The form must
'       marshal anything that touches the UI (Controls) with Invoke
'       or BeginInvoke.
'     - Each event hands over its own pieces of data: a preview Bitmap
'       that the form takes ownership of, and probe samples that are
'       not connected to the live simulation.
'     - The simulation data is only accessed by the worker thread, except
'       for RenderCurrentFrame, which only renders while the run is paused
'       and the worker waits at the gate.
' -------------------------------------------------------------------
Friend NotInheritable Class SimulationRunner
    Private Const JpegQuality As Long = 90

    ' The window preview runs at most once every 33 milliseconds = 30 fps.
    Private Const PreviewIntervalMs As Long = 33

    Private ReadOnly _job As SimulationJob
    Private _thread As Thread
    ' A mere flag to mark cancel. Set from the UI thread, read from the
    ' background thread. Integer so that it works with Interlocked.
    Private _cancel As Integer
    ' How many preview frames the UI has NOT displayed yet. We only
    ' render a new preview for the UI if the old one has been shown.
    Private _previewPending As Integer

    ' The pause lock. Set (open) = the simulation runs, Reset (closed) = the
    ' background thread stops at the top of the next step and waits inside
    ' the gate in the Run() loop. The worker stays fully idle while waiting.
    Private ReadOnly _gate As New ManualResetEventSlim(True)

    ' While the simulation runs, the RENDERER needs access to the live
    ' wave data to make a visual frame. RenderCurrentFrame only renders
    ' while the gate is closed (paused) and it holds _dataLock, which the
    ' worker holds from the engine's creation to its disposal, except while
    ' it waits at the gate. So the worker thread and the renderer never touch
    ' the data at the same time.
    Private _sim As IWaveEngine
    Private _collector As ProbeCollector
    Private ReadOnly _dataLock As New Object()

    ' ----------------- events, in the order things happen -----------------
    Public Event ProgressChanged(stepsDone As Integer, totalSteps As Integer)
    Public Event EngineReady(description As String, note As String)
    Public Event ProbesUpdated(update As ProbeUpdate)
    ''' <summary>
    ''' Each frame is a new Bitmap that the handler owns and must dispose. Each PreviewReady
    ''' must be answered by one PreviewShown call, or no further previews are sent.
    ''' </summary>
    Public Event PreviewReady(isField As Boolean, frame As Bitmap)
    Public Event Finished(result As SimulationResult)

    ' ====================== construction & control ======================
    Public Sub New(job As SimulationJob)
        _job = job
    End Sub

    ''' <summary>Starts the worker thread. After this the form must not touch
    ''' the Job any more; it reacts to the runner's events instead.</summary>
    Public Sub [Start]()
        _thread = New Thread(AddressOf Run)
        ' A background thread does not keep the process alive, so the form must call
        ' WaitForExit before closing, or the video files may be left unfinished.
        _thread.IsBackground = True
        _thread.Name = "Wave simulation"
        _thread.Start()
    End Sub

    ''' <summary>Asks the simulation to stop. Safe to call from the UI thread.</summary>
    Public Sub Cancel()
        ' The flag is read only at the top of each step, so a step already in progress still
        ' finishes, including its video frames.
        Interlocked.Exchange(_cancel, 1)
        ' Releases the simulation
        ' if paused so that the worker
        ' immediately sees the cancel flag.
        _gate.Set()
    End Sub

    ''' <summary>Freezes the simulation at the next step. The preview then
    ''' shows the last completed state, unchanged, until <see cref="ResumeRun"/>.</summary>
    Public Sub PauseRun()
        ' The step in progress still completes. The worker blocks only when it reaches the
        ' gate check at the top of the next step.
        _gate.Reset()
    End Sub

    ''' <summary>Lets a paused simulation continue.</summary>
    Public Sub ResumeRun()
        _gate.Set()
    End Sub

    ''' <summary>Called by the UI after it DRAWS a preview. This acknowledges
    ''' that the UI got caught up so the runner can send the next one.</summary>
    Public Sub PreviewShown()
        ' The counter is set to 1 or 2 when a preview round starts. A new round starts only
        ' once every preview of the last round has been acknowledged.
        Interlocked.Decrement(_previewPending)
    End Sub

    ''' <summary>Blocks until the worker has finished and <see cref="Finished"/> has been raised, or
    ''' until <paramref name="milliseconds"/> passes, so that the video files
    ''' can be completed before the program closes.</summary>
    Public Function WaitForExit(milliseconds As Integer) As Boolean
        Dim t = _thread
        ' A runner that was never started counts as exited. Join returns False when the time
        ' runs out first.
        Return t Is Nothing OrElse t.Join(milliseconds)
    End Function

    ''' <summary>
    '''   Renders one frame of the current simulation on the calling (user-interface) thread, using the exact same
    '''   renderer the video writers use.
    '''   It only renders while the run is paused (_gate is closed) and the worker
    '''   waits at the gate, so no steps happen and no writes to the wave data appear.
    '''   It returns Nothing when it is not safe to render right now.
    ''' </summary>
    Public Function RenderCurrentFrame(isField As Boolean, lut As Integer(), brightness As Single) As Bitmap
        ' While the gate is open, the worker may be stepping, so there is no frame.
        If _gate.IsSet Then Return Nothing
        ' A step still under way when the run was paused (or the end of the run) is waited for:
        ' the worker lets go of the lock only at the gate.
        SyncLock _dataLock
            Dim sim = _sim
            ' Intensity data exists only when the engine was created with it (recording, intensity
            ' preview or intensity probes).
            If sim Is Nothing OrElse (Not isField AndAlso sim.IntensityData Is Nothing) Then Return Nothing

            Dim w = sim.Width
            Dim h = sim.Height
            sim.PrepareFrame(isField, Not isField)

            ' Full simulation resolution, not the scaled preview size.
            Dim pixels(w * h - 1) As Integer
            If isField Then
                FrameRenderer.RenderField(sim, lut, brightness, pixels, w, h)
                If _collector IsNot Nothing Then
                    ' The overlay time axis spans Settings.Steps, the same span the videos use.
                    ProbeOverlay.Burn(pixels, w, h, _job.Probes, _collector.Traces, ProbePlaceOn.Field, _job.Settings.Steps)
                End If
            Else
                FrameRenderer.RenderIntensity(sim, lut, brightness, pixels, w, h)
                If _collector IsNot Nothing Then
                    ProbeOverlay.Burn(pixels, w, h, _job.Probes, _collector.Traces, ProbePlaceOn.Intensity, _job.Settings.Steps)
                End If
            End If

            Return FrameRenderer.ToBitmap(pixels, w, h)
        End SyncLock
    End Function

    ' ====================== the simulation thread ======================
    '   - Builds the scene, creates the engine, creates the video file(s),
    '     prepares the glow overlay.
    '   - the main loop: AdvanceOneStep -> SampleProbes -> every visualizeEvery-th step also renders a video
    '     frame (and, when due, a preview bitmap).
    '   - At the end, the last Field and Intensity frames are rendered for the result.
    '   - Progress, probe updates, preview and finish events are sent.
    Private Sub Run()
        ' Created before the Try, so Finished always carries a result, even when set-up fails.
        Dim result As New SimulationResult
        ' Started before set-up, so Elapsed and the speed cap both include set-up time.
        Dim stopwatch As Stopwatch = Stopwatch.StartNew()
        Dim fieldSink As IFrameSink = Nothing
        Dim intensitySink As IFrameSink = Nothing
        Dim sim As IWaveEngine = Nothing
        Dim collector As ProbeCollector = Nothing
        Dim totalSteps As Integer = 0

        Try
            ' ------------------------------------------------------------------------------
            ' 1. Set-up some starting variables
            ' ------------------------------------------------------------------------------
            Dim settings As SimulationSettings = _job.Settings
            ' An empty path turns recording off for that mode.
            Dim recordField As Boolean = _job.FieldVideoPath.Length > 0
            Dim recordIntensity As Boolean = _job.IntensityVideoPath.Length > 0
            Dim renderIntensityData As Boolean = recordIntensity OrElse settings.PreviewIntensity

            ' ------------------------------------------------------------------------------
            ' 2. Build the scene
            ' ------------------------------------------------------------------------------
            Dim scene As SceneData
            If _job.Image IsNot Nothing Then
                scene = SceneData.FromImage(_job.Image, _job.UseSources, _job.DampingEdge)
                ' Set to Nothing after disposing, so the Finally block does not dispose it a
                ' second time.
                _job.Image.Dispose()
                _job.Image = Nothing
            Else
                scene = SceneData.Empty(_job.Width, _job.Height, _job.DampingEdge, _job.BackgroundRefractiveIndex)
            End If

            ' From here on, the scene decides the size. With an image, that is the image's
            ' size, not the job's Width/Height.
            Dim width = scene.Width
            Dim height = scene.Height

            ' Probe sampling must be known before the engine is created, since
            ' intensity probes need the intensity data.
            Dim sampler As ProbeSampler = Nothing
            If _job.Probes IsNot Nothing AndAlso _job.Probes.Count > 0 Then
                sampler = ProbeSampler.Build(_job.Probes, width, height)
                collector = New ProbeCollector(sampler)
                ' This must be settled before the engine exists, because the engine is created
                ' with or without intensity data.
                If sampler.NeedsIntensity Then renderIntensityData = True
            End If

            ' ------------------------------------------------------------------------------
            ' 3. a. Initialize the engine
            ' ------------------------------------------------------------------------------
            Dim note As String = ""
            sim = WaveEngineFactory.Create(scene, settings, _job.SourceAmplitude,
                                           renderIntensityData, note, _job.ObjectSources)
            ' RenderCurrentFrame sees the engine only from here on, and returns Nothing before
            ' this. From here on the worker holds _dataLock, except while it waits at the gate.
            Monitor.Enter(_dataLock)
            _sim = sim
            _collector = collector
            ' Once the engine has its data, release the scene.
            scene = Nothing
            result.Engine = sim.Description
            result.EngineNote = note
            RaiseEvent EngineReady(sim.Description, note)
            If sampler IsNot Nothing Then sim.SetProbes(sampler)

            ' ------------------------------------------------------------------------------
            ' 3. b. Creation of video files
            ' ------------------------------------------------------------------------------
            If recordField Then
                ' OpenSink may switch to .avi, so the result takes the sink's FilePath, not
                ' the job's path.
                fieldSink = OpenSink(_job.FieldVideoPath, width, height,
                                       settings.VideoFps, settings.VideoQuality, result)
                result.Files.Add(fieldSink.FilePath)
                result.FieldFile = fieldSink.FilePath
            End If
            If recordIntensity Then
                intensitySink = OpenSink(_job.IntensityVideoPath, width, height,
                                       settings.VideoFps, settings.VideoQuality, result)
                result.Files.Add(intensitySink.FilePath)
                result.IntensityFile = intensitySink.FilePath
            End If

            ' ------------------------------------------------------------------------------
            ' 3. c. The glow overlay that shows the edges of the scene image
            ' ------------------------------------------------------------------------------
            Dim frame As Integer() = Nothing
            If recordField OrElse recordIntensity Then
                ' One buffer serves both videos. The intensity frame overwrites it only after
                ' fieldSink.AddPixels has been called with the field frame.
                frame = New Integer(width * height - 1) {}
            End If
            Dim fieldOverlay As Byte() = Nothing
            Dim intensityOverlay As Byte() = Nothing
            If _job.GlowOverlay IsNot Nothing AndAlso (recordField OrElse recordIntensity) Then
                ' Converted once, then scaled separately with each video's own gain.
                Dim overlayRgb = FrameRenderer.ToRgbBytes(_job.GlowOverlay, width, height)
                If recordField Then fieldOverlay = FrameRenderer.ScaleOverlayRgb(overlayRgb, _job.FieldOverlayGain)
                If recordIntensity Then intensityOverlay = FrameRenderer.ScaleOverlayRgb(overlayRgb, _job.IntensityOverlayGain)
            End If
            ' Disposed even when nothing is recorded, so the job does not hold the bitmap for
            ' the whole run.
            If _job.GlowOverlay IsNot Nothing Then
                _job.GlowOverlay.Dispose()
                _job.GlowOverlay = Nothing
            End If

            Dim previewWidth As Integer = width
            Dim previewHeight As Integer = height
            ' Example: a 1000x800 canvas in a 500x500 preview gives a scale of Min(0.5, 0.625)
            ' = 0.5, so the preview is 500x400. A preview size of 0 gives a 1x1 preview.
            Dim previewScale As Double = Math.Min(_job.PreviewWidth / width, _job.PreviewHeight / height)
            If previewScale < 1 Then ' only scaled down, never up
                previewWidth = Math.Max(1, CInt(Math.Floor(width * previewScale)))
                previewHeight = Math.Max(1, CInt(Math.Floor(height * previewScale)))
            End If

            Dim previewFrame As Integer() = Nothing
            If settings.PreviewField OrElse settings.PreviewIntensity Then
                ' One buffer serves both previews. Each is turned into a Bitmap before the
                ' next render overwrites it.
                previewFrame = New Integer(previewWidth * previewHeight - 1) {}
            End If
            Dim fieldBrightness As Single = CSng(settings.FieldBrightness)
            Dim intensityBrightness As Single = CSng(settings.IntensityBrightness)

            ' ------------------------------------------------------------------------------
            ' 4. Run the main loop: SIMULATE and write data for VISUALIZATION
            ' ------------------------------------------------------------------------------
            ' When VisualizeEvery = 3, only every third step is visualised.
            ' NOTE: This does not affect how many steps are simulated. If probes are used the samples are
            ' taken at every step.
            Dim videoEvery As Integer = Math.Max(1, settings.VisualizeEvery)
            totalSteps = settings.Steps

            Dim stepAt As Long = 0
            Dim probeAt As Long = 0
            Dim lastPreview As Long = 0
            ' The playback speed cap only applies while a preview is shown.
            Dim applySpeedCap As Boolean = settings.ClipSteps AndAlso
                                                   (settings.PreviewField OrElse settings.PreviewIntensity)
            ' The wall-clock time one step may take under the speed cap.
            Dim stepTimeMs As Double = 1000.0 / Math.Max(1, settings.MaxStepsPerSecond)
            ' Set up front. It is overwritten only by cancel or by a Catch block.
            result.Status = SimulationStatus.Completed

            ' With 0 or fewer steps, the loop does not run and the run reports Completed with
            ' 0 steps.
            For [step] = 0 To totalSteps - 1
                ' Blocks here until the user resumes.
                If Not _gate.IsSet Then
                    ' Excludes the paused time from the wall-clock.
                    stopwatch.Stop()
                    ' Sent before blocking, so the UI shows the exact step the run paused at,
                    ' not the last throttled value.
                    RaiseEvent ProgressChanged(result.StepsDone, totalSteps)

                    ' Cancel also opens the gate, so a paused run wakes up here and exits at
                    ' the check below. While it waits, RenderCurrentFrame may use the data.
                    Monitor.Exit(_dataLock)
                    _gate.Wait()
                    Monitor.Enter(_dataLock)

                    stopwatch.Start()
                End If

                ' Checked after the gate, so a cancel made during a pause exits without
                ' simulating another step.
                If Thread.VolatileRead(_cancel) <> 0 Then
                    result.Status = SimulationStatus.Cancelled
                    Exit For
                End If

                ' Run the iteration ONCE and sample probe values if any probes are set
                sim.AdvanceOneStep()
                If sampler IsNot Nothing Then sim.SampleProbes()
                result.StepsDone = [step] + 1

                ' Do we show a frame of the evolution right now?
                If [step] Mod videoEvery = 0 Then
                    ' Step 0 is visualised. With 10 steps and every 3rd, frames come from
                    ' steps 0, 3, 6 and 9, which makes 4 frames.
                    If collector IsNot Nothing Then
                        collector.Collect(sim, result.StepsDone)
                        If recordField OrElse recordIntensity Then collector.CollectProfiles(sim, result.StepsDone)
                    End If
                    ' Previews are only considered on visualised steps, so videoEvery also
                    ' lowers the preview rate.
                    Dim previewDue As Boolean = stopwatch.ElapsedMilliseconds - lastPreview >= PreviewIntervalMs
                    ' Skips the preview when the UI is still behind, so undisplayed bitmaps
                    ' never pile up.
                    Dim makePreview As Boolean = previewFrame IsNot Nothing AndAlso previewDue AndAlso
                                                 Not (Thread.VolatileRead(_previewPending) > 0)
                    If makePreview Then lastPreview = stopwatch.ElapsedMilliseconds

                    ' Only the kinds needed by this step's videos or preview are prepared.
                    sim.PrepareFrame(recordField OrElse (makePreview AndAlso settings.PreviewField),
                                       recordIntensity OrElse (makePreview AndAlso settings.PreviewIntensity))
                    If recordField Then
                        FrameRenderer.RenderField(sim, _job.FieldLut, fieldBrightness, frame, width, height)
                        FrameRenderer.AddOverlay(frame, fieldOverlay, width, height)
                        If collector IsNot Nothing Then
                            ProbeOverlay.Burn(frame, width, height, _job.Probes, collector.Traces, ProbePlaceOn.Field, totalSteps)
                        End If
                        fieldSink.AddPixels(frame)
                    End If
                    If recordIntensity Then
                        FrameRenderer.RenderIntensity(sim, _job.IntensityLut, intensityBrightness, frame, width, height)
                        FrameRenderer.AddOverlay(frame, intensityOverlay, width, height)
                        If collector IsNot Nothing Then
                            ProbeOverlay.Burn(frame, width, height, _job.Probes, collector.Traces, ProbePlaceOn.Intensity, totalSteps)
                        End If
                        intensitySink.AddPixels(frame)
                    End If
                    If makePreview Then
                        ' Example: with both previews on, this is 2 and the UI must
                        ' acknowledge twice.
                        Dim pending = If(settings.PreviewField, 1, 0) + If(settings.PreviewIntensity, 1, 0)
                        ' Set before either event is raised. An acknowledgement that arrives
                        ' during the handler then decrements the new count instead of being
                        ' overwritten by it.
                        Interlocked.Exchange(_previewPending, pending)
                        If settings.PreviewField Then
                            FrameRenderer.RenderField(sim, _job.FieldLut, fieldBrightness, previewFrame,
                                                      previewWidth, previewHeight)
                            RaiseEvent PreviewReady(True, FrameRenderer.ToBitmap(previewFrame,
                                                                                 previewWidth, previewHeight))
                        End If
                        If settings.PreviewIntensity Then
                            FrameRenderer.RenderIntensity(sim, _job.IntensityLut, intensityBrightness,
                                                           previewFrame, previewWidth, previewHeight)
                            RaiseEvent PreviewReady(False, FrameRenderer.ToBitmap(previewFrame,
                                                                                  previewWidth, previewHeight))
                        End If
                    End If
                End If

                ' Probe readings are sent to the UI at most every 50 ms.
                If collector IsNot Nothing AndAlso stopwatch.ElapsedMilliseconds - probeAt >= 50 Then
                    ' Collects here as well, so the UI gets current readings even between
                    ' visualised steps.
                    probeAt = stopwatch.ElapsedMilliseconds
                    collector.Collect(sim, result.StepsDone)
                    collector.CollectProfiles(sim, result.StepsDone)
                    RaiseEvent ProbesUpdated(collector.TakeForUi())
                End If
                ' Current progress is sent to the user at most every 100 ms.
                If stopwatch.ElapsedMilliseconds - stepAt >= 100 Then
                    stepAt = stopwatch.ElapsedMilliseconds
                    RaiseEvent ProgressChanged([step] + 1, totalSteps)
                End If

                ' Holds the simulation to the speed cap.
                If applySpeedCap Then
                    ' Example: with 5 ms per step, step index 9 is due at 50 ms. At 42 ms
                    ' elapsed, the worker sleeps 8 ms. Paused time is excluded because the
                    ' stopwatch was stopped.
                    Dim dueAt As Double = ([step] + 1) * stepTimeMs
                    Dim ahead As Double = dueAt - stopwatch.ElapsedMilliseconds
                    ' When the run is behind, it does not sleep, and lost time is not made up
                    ' later.
                    If ahead >= 1 Then Thread.Sleep(CInt(Math.Min(ahead, Integer.MaxValue)))
                End If
            Next

            ' The last samples, which may come AFTER the last ProbesUpdated event.
            If collector IsNot Nothing Then
                ' Readings taken after the last throttled update, so the UI ends on the final
                ' step.
                collector.Collect(sim, result.StepsDone)
                collector.CollectProfiles(sim, result.StepsDone)
                RaiseEvent ProbesUpdated(collector.TakeForUi())
            End If

        Catch ex As OutOfMemoryException
            result.Status = SimulationStatus.Failed
            result.Message = "There is not enough memory for a simulation of this size. Use a smaller canvas."
        Catch ex As Exception
            result.Status = SimulationStatus.Failed
            result.Message = ex.Message
        Finally
            ' Even if the simulation crashed, the files are closed so the video
            ' players can at least open what was written so far.
            Try
                ' Each Close has its own Try, so a failure on one file does not skip the other
                ' file or the final frames.
                If fieldSink IsNot Nothing Then fieldSink.Close()
            Catch ex As Exception
                ' An unfinished video file fails the run.
                result.Status = SimulationStatus.Failed
                result.Message = ex.Message
            End Try
            Try
                If intensitySink IsNot Nothing Then intensitySink.Close()
            Catch ex As Exception
                result.Status = SimulationStatus.Failed
                result.Message = ex.Message
            End Try
            If sim IsNot Nothing Then
                Try
                    ' Final frames are rendered after a cancel or failure too, whenever the
                    ' engine exists, each only when the job has its lookup table. Errors are
                    ' swallowed so that Finished is still raised.
                    Dim frame = New Integer(sim.Width * sim.Height - 1) {}
                    Dim hasFieldFrame = _job.FieldLut IsNot Nothing
                    Dim hasIntensityFrame = sim.IntensityData IsNot Nothing AndAlso _job.IntensityLut IsNot Nothing
                    sim.PrepareFrame(hasFieldFrame, hasIntensityFrame)
                    If hasFieldFrame Then
                        FrameRenderer.RenderField(sim, _job.FieldLut, CSng(_job.Settings.FieldBrightness),
                                              frame, sim.Width, sim.Height)
                        If collector IsNot Nothing Then
                            ProbeOverlay.Burn(frame, sim.Width, sim.Height, _job.Probes, collector.Traces,
                                       ProbePlaceOn.Field, totalSteps)
                        End If
                        result.LastFieldFrame = FrameRenderer.ToBitmap(frame, sim.Width, sim.Height)
                    End If
                    If hasIntensityFrame Then
                        FrameRenderer.RenderIntensity(sim, _job.IntensityLut, CSng(_job.Settings.IntensityBrightness),
                                                     frame, sim.Width, sim.Height)
                        If collector IsNot Nothing Then
                            ProbeOverlay.Burn(frame, sim.Width, sim.Height, _job.Probes, collector.Traces,
                                       ProbePlaceOn.Intensity, totalSteps)
                        End If
                        result.LastIntensityFrame = FrameRenderer.ToBitmap(frame, sim.Width, sim.Height)
                    End If
                Catch
                End Try
                ' Disposed only after the final frames are rendered. Clearing _sim makes
                ' RenderCurrentFrame return Nothing from now on.
                Try : sim.Dispose() : Catch : End Try
                _sim = Nothing
                _collector = Nothing
                Monitor.Exit(_dataLock)
            End If
            ' Covers a failure that happened before the scene was built.
            If _job.Image IsNot Nothing Then _job.Image.Dispose()
        End Try

        stopwatch.Stop()
        result.Elapsed = stopwatch.Elapsed

        ' Reports the final step count and the resulting files to the UI
        RaiseEvent ProgressChanged(result.StepsDone, _job.Settings.Steps)
        ' Raised exactly once per run, on the worker thread, after both files are closed.
        RaiseEvent Finished(result)
    End Sub

    ''' <summary>Creates an output file for the given path. An .mp4 path is written
    '''          as H.264 MP4; otherwise, or when MP4 fails, Motion JPEG .avi is used.</summary>
    Private Shared Function OpenSink(filePath As String, w As Integer, h As Integer,
                                     fps As Integer, quality As Integer,
                                     result As SimulationResult) As IFrameSink
        ' The extension check ignores case, so ".MP4" also selects MP4.
        If String.Equals(Path.GetExtension(filePath), ".mp4", StringComparison.OrdinalIgnoreCase) Then
            Try
                Return New MfVideoWriter(filePath, w, h, fps, quality)
            Catch ex As Exception
                ' A partial file left by the failed writer is removed before the fallback.
                If File.Exists(filePath) Then
                    Try : File.Delete(filePath) : Catch : End Try
                End If
                result.Message = "MP4 (H.264) video could not be made on this computer (" & ex.Message.Trim &
                                 "). The videos were written as Motion JPEG .avi files instead; play them with VLC."
                ' Example: "clip.mp4" becomes "clip.avi".
                filePath = Path.ChangeExtension(filePath, ".avi")
            End Try
        End If
        ' An AVI failure is not caught here. It reaches Run's Catch, and the run is marked
        ' Failed.
        Return New AviFrameSink(filePath, w, h, fps, quality)
    End Function

End Class

''' <summary>A frame destination, implemented by both video writers.</summary>
Friend Interface IFrameSink
    Inherits IDisposable
    Sub AddPixels(pixels As Integer())
    Sub Close()
    ReadOnly Property FilePath As String
End Interface
