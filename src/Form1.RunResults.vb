' Handles the end of a simulation run on the form. It accepts preview frames and the final result
' from the current SimulationRunner and ignores callbacks from any runner that is no longer
' current. It updates buttons and the status bar, and keeps the last full-size frames for later
' export. Exporting renders a fresh frame from a paused runner, or falls back to the stored final
' frame, optionally adds a glow overlay, and saves a numbered PNG. The video and folder buttons
' open files through the shell, and opening a folder then tries to set the Explorer window's view
' mode through Shell.Application automation.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A frame from a stale runner, or one that arrives after the form is disposed, is disposed
    ''' here because nothing else takes it. PreviewShown is reported on every path, including this
    ''' discard path, so the runner always hears that the frame was handled.
    ''' </summary>
    Private Sub ShowPreview(ByVal runner As SimulationRunner, ByVal isField As Boolean, ByVal frame As Bitmap)
        If runner IsNot _runner OrElse Me.IsDisposed Then
            frame.Dispose()
            runner.PreviewShown()
            Return
        End If
        ' The isField flag picks both the target picture box and the matching overlay gain, and
        ' SetPreviewFrame receives the frame.
        Dim pic As PictureBox = If(isField, _picField, _picIntensity)
        Dim overlayGain As Double = If(isField, FieldOverlayGain(), IntensityOverlayGain())
        SetPreviewFrame(pic, frame, overlayGain)
        UpdateCopyButtons()
        runner.PreviewShown()
    End Sub

    Private Sub OnSimulationFinished(ByVal runner As SimulationRunner, ByVal result As SimulationResult)
        ' Results from a runner that was replaced are dropped. Clearing _runner right after this
        ' means ExportFrame no longer sees an active run.
        If runner IsNot _runner OrElse Me.IsDisposed Then
            Return
        End If
        _runner = Nothing
        _hasRun = True
        _paused = False
        _stopRequested = False
        _lastStepsDone = result.StepsDone
        UpdateRunButtons()
        _simStatus = ""
        btnStartSimulation.Text = "Start Simulation"
        btnStartSimulation.Enabled = True
        UpdateTitle()

        _fieldVideoFile = result.FieldFile
        _intensityVideoFile = result.IntensityFile
        UpdateVideoButtons()

        ' The stored final frame is replaced before the previous one is disposed, so the field
        ' never points at a disposed bitmap. These stored frames are what ExportFrame falls back
        ' to after the run.
        Dim previousFull As Bitmap = _lastFullFieldFrame
        _lastFullFieldFrame = result.LastFieldFrame
        If previousFull IsNot Nothing Then
            previousFull.Dispose()
        End If
        Dim previousFullIntensity As Bitmap = _lastFullIntensityFrame
        _lastFullIntensityFrame = result.LastIntensityFrame
        If previousFullIntensity IsNot Nothing Then
            previousFullIntensity.Dispose()
        End If
        UpdateExportButtons()

        ' Custom TimeSpan "hh" shows only the hours component and drops days, so a 25-hour run
        ' reads 01:00:00.
        Dim elapsedText As String = result.Elapsed.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
        Dim details As String = ""
        ' The details text goes only into the tooltip and the failure dialog. The folder name is
        ' taken from the first file, on the basis that all videos share one folder.
        If result.Files.Count > 0 Then
            details = vbCrLf & vbCrLf & "Videos (in " & Path.GetDirectoryName(result.Files(0)) & "):"
            For Each f As String In result.Files
                details &= vbCrLf & Path.GetFileName(f)
            Next
        End If
        If result.Status <> SimulationStatus.Failed AndAlso result.Message.Length > 0 Then
            details &= vbCrLf & vbCrLf & result.Message
        End If
        If result.Engine.Length > 0 Then
            details &= vbCrLf & vbCrLf & "Engine: " & result.Engine
            If result.EngineNote.Length > 0 Then
                details &= vbCrLf & result.EngineNote
            End If
        End If
        details &= vbCrLf & vbCrLf & _runInfo

        Dim stepsText As String = result.StepsDone.ToString("N0", CultureInfo.CurrentCulture)
        Dim message As String
        Select Case result.Status
            Case SimulationStatus.Completed
                message = "Simulation completed: " & stepsText & " steps in " & elapsedText
            Case SimulationStatus.Cancelled
                message = "Simulation stopped after " & stepsText & " steps (" & elapsedText & ")"
            Case Else
                message = "Simulation failed after " & stepsText & " steps"
        End Select
        ' The rate is shown only after more than half a second and at least one step, so very
        ' short runs do not give inflated figures. For example, 12,000 steps in 40 s gives "300.0
        ' steps/s".
        If result.Elapsed.TotalSeconds > 0.5 AndAlso result.StepsDone > 0 Then
            message &= " - " & (result.StepsDone / result.Elapsed.TotalSeconds).ToString("0.0", CultureInfo.CurrentCulture) & " steps/s"
        End If
        If result.Engine.Length > 0 Then
            message &= " - " & result.Engine
            If result.EngineNote.Length > 0 Then
                message &= " (" & result.EngineNote & ")"
            End If
        End If
        If result.Files.Count > 0 Then
            Dim names As New List(Of String)()
            For Each f As String In result.Files
                names.Add(Path.GetFileName(f))
            Next
            message &= " - video: " & String.Join(", ", names)
        End If
        If result.Status <> SimulationStatus.Failed AndAlso result.Message.Length > 0 Then
            message &= " - MP4 (H.264) was not available, the videos are .avi files"
        End If
        ' The status label gets the one-line summary, and its tooltip repeats it followed by the
        ' longer details.
        ToolStripStatusLabel1.Text = message
        ToolStripStatusLabel1.ToolTipText = message & details

        If result.Status = SimulationStatus.Failed Then
            MessageBox.Show(Me, "The simulation failed after " & stepsText & " steps:" & vbCrLf & vbCrLf & result.Message & details, "Simulation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Each view button is enabled only when its path is non-empty and the file is still on disk.
    ''' </summary>
    Private Sub UpdateVideoButtons()
        btnViewFieldVideo.Enabled = _fieldVideoFile.Length > 0 AndAlso File.Exists(_fieldVideoFile)
        btnViewIntensityVideo.Enabled = _intensityVideoFile.Length > 0 AndAlso File.Exists(_intensityVideoFile)
    End Sub

    Private Sub btnViewFieldVideo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewFieldVideo.Click
        OpenVideo(_fieldVideoFile)
    End Sub

    Private Sub btnViewIntensityVideo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnViewIntensityVideo.Click
        OpenVideo(_intensityVideoFile)
    End Sub

    Private Sub OpenVideo(ByVal videoFile As String)
        ' The path is checked again because the file may have been deleted after the buttons were
        ' enabled. When it is missing, the buttons are refreshed so they match the disk.
        If videoFile.Length = 0 OrElse Not File.Exists(videoFile) Then
            MessageBox.Show(Me, "The video file does not exist (any more):" & vbCrLf & videoFile, "Video", MessageBoxButtons.OK, MessageBoxIcon.Information)
            UpdateVideoButtons()
            Return
        End If
        Try
            ' UseShellExecute opens the video in whatever application the system associates with
            ' its extension.
            Dim startInfo As New ProcessStartInfo(videoFile)
            startInfo.UseShellExecute = True
            Process.Start(startInfo)
        Catch ex As Exception
            MessageBox.Show(Me, "The video could not be opened:" & vbCrLf & vbCrLf & ex.Message, "Video", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnOpenVideoFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenVideoFolder.Click
        OpenVideoFolder()
    End Sub

    Private Sub btnOpenImageFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpenImageFolder.Click
        OpenFramesFolder()
    End Sub

    Private Sub btnExportFieldFrame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExportFieldFrame.Click
        ExportFrame(True)
    End Sub

    Private Sub btnExportIntensityFrame_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExportIntensityFrame.Click
        ExportFrame(False)
    End Sub

    ''' <summary>
    ''' While a run is paused, a frame is rendered from the runner's current state with the last
    ''' colour tables and brightness. That bitmap is owned here and marked disposable. Otherwise the
    ''' stored final frame is used, and it is not disposed here because the form keeps it.
    ''' </summary>
    Private Sub ExportFrame(ByVal isField As Boolean)
        Dim frame As Bitmap = Nothing
        Dim disposable As Boolean = False
        If _runner IsNot Nothing AndAlso _paused Then
            Dim lut As Integer() = If(isField, _lastFieldLut, _lastIntensityLut)
            Dim brightness As Single = CSng(If(isField, _simulation.FieldBrightness, _simulation.IntensityBrightness))
            frame = _runner.RenderCurrentFrame(isField, lut, brightness)
            disposable = True
        End If
        ' This fallback also applies when a paused render returns Nothing.
        If frame Is Nothing Then
            frame = If(isField, _lastFullFieldFrame, _lastFullIntensityFrame)
        End If
        If frame Is Nothing Then
            MessageBox.Show(Me, "There is no picture to export yet.", "Export frame", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Directory.CreateDirectory(_project.OutputFramesFolder)
        Catch ex As Exception
            ' Only a bitmap rendered in this call is disposed on this early return. The stored
            ' final frame stays alive.
            If disposable Then
                frame.Dispose()
            End If
            MessageBox.Show(Me, "The output folder could not be created:" & vbCrLf & _project.OutputFramesFolder & vbCrLf & vbCrLf & ex.Message, "Export frame", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        Dim typeName As String = If(isField, "field", "intensity")
        Dim overlayGain As Double = If(isField, FieldOverlayGain(), IntensityOverlayGain())
        Dim exportImage As Bitmap = frame
        Dim ownsExport As Boolean = False
        ' The overlay is applied only when the gain is positive and a glow image exists.
        ' ComposeGlowOverlay's result is a separate bitmap owned by this method.
        If overlayGain > 0.0 AndAlso _glowEdgesImage IsNot Nothing Then
            exportImage = ComposeGlowOverlay(frame, overlayGain)
            ownsExport = True
        End If

        ' The name pattern is project, type, step count, then a four-digit counter. For example,
        ' project Lens, field, step 5000 and counter 7 give Lens_field_frame5000_0007.png.
        Dim counter As String = NextNumericSuffix(_project.OutputFramesFolder).ToString("D4", CultureInfo.InvariantCulture)
        Dim fileName As String = _project.Name & "_" & typeName & "_frame" & _lastStepsDone.ToString(CultureInfo.InvariantCulture) & "_" & counter & ".png"
        Dim filePath As String = Path.Combine(_project.OutputFramesFolder, fileName)
        Try
            exportImage.Save(filePath, Drawing.Imaging.ImageFormat.Png)
            ToolStripStatusLabel1.Text = "Frame exported: " & fileName
        Catch ex As Exception
            MessageBox.Show(Me, "The frame could not be saved:" & vbCrLf & vbCrLf & ex.Message, "Export frame", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If ownsExport Then
                exportImage.Dispose()
            End If
            If disposable Then
                frame.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Scans every file in the folder, reads the last four characters of each name without its
    ''' extension, and returns the highest number found plus one. NumberStyles.None accepts only
    ''' digits, so signs and spaces do not parse. The result is 1 when the folder is missing or has
    ''' no match. The counter is shared by field and intensity exports and by any file ending in
    ''' four digits, so "x_0007.png" yields 8.
    ''' </summary>
    Private Function NextNumericSuffix(ByVal folder As String) As Integer
        Dim highest As Integer = 0
        If Directory.Exists(folder) Then
            For Each file As String In Directory.GetFiles(folder)
                Dim name As String = Path.GetFileNameWithoutExtension(file)
                If name.Length < 4 Then
                    Continue For
                End If
                Dim suffix As String = name.Substring(name.Length - 4)
                Dim number As Integer
                If Integer.TryParse(suffix, NumberStyles.None, CultureInfo.InvariantCulture, number) Then
                    If number > highest Then
                        highest = number
                    End If
                End If
            Next
        End If
        Return highest + 1
    End Function

    Private Sub OpenVideoFolder()
        ' With no project the folder is empty, and the user gets a message instead of an Explorer
        ' window.
        Dim folder As String = If(_project Is Nothing, "", _project.OutputVideoFolder)
        If folder.Length = 0 Then
            MessageBox.Show(Me, "There is no project open yet.", "Open video folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Video folders are opened with the FVM_DETAILS mode and image folders with FVM_ICON.
            OpenFolderInExplorer(folder, FVM_DETAILS)
        Catch ex As Exception
            MessageBox.Show(Me, "The video folder could not be opened:" & vbCrLf & vbCrLf & ex.Message, "Open video folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OpenFramesFolder()
        Dim folder As String = If(_project Is Nothing, "", _project.OutputFramesFolder)
        If folder.Length = 0 Then
            MessageBox.Show(Me, "There is no project open yet.", "Open image folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            OpenFolderInExplorer(folder, FVM_ICON)
        Catch ex As Exception
            MessageBox.Show(Me, "The image folder could not be opened:" & vbCrLf & vbCrLf & ex.Message, "Open image folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OpenFolderInExplorer(ByVal folder As String, ByVal viewMode As Integer)
        ' Creating the folder first lets Explorer open it even before anything has been written
        ' there. The quotes keep paths with spaces as a single argument.
        Directory.CreateDirectory(folder)
        Dim startInfo As New ProcessStartInfo("explorer.exe", """" & folder & """")
        startInfo.UseShellExecute = True
        Process.Start(startInfo)
        ' Setting the view mode is a best-effort step: any error is swallowed so that the folder
        ' still opens normally.
        Try
            SetExplorerWindowViewMode(folder, viewMode)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses late-bound Shell.Application to list open shell windows. The list is polled up to 8
    ''' times with 120 ms pauses, about one second in total, because the new Explorer window may not
    ''' appear at once. Each window's LocationURL is turned into a local path and compared to the
    ''' target without case and without a trailing separator. The first match gets its
    ''' CurrentViewMode set, and the method returns.
    ''' </summary>
    Private Sub SetExplorerWindowViewMode(ByVal folder As String, ByVal viewMode As Integer)
        Dim target As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar)
        Dim shellType As Type = Type.GetTypeFromProgID("Shell.Application")
        ' When the ProgID is not registered, the method does nothing.
        If shellType Is Nothing Then
            Return
        End If
        Dim shell As Object = Activator.CreateInstance(shellType)
        Try
            For attempt As Integer = 1 To 8
                Dim windows As Object = shellType.InvokeMember("Windows", BindingFlags.InvokeMethod Or BindingFlags.GetProperty, Nothing, shell, Nothing)
                Dim windowsType As Type = windows.GetType()
                Dim count As Integer = CInt(windowsType.InvokeMember("Count", BindingFlags.InvokeMethod Or BindingFlags.GetProperty, Nothing, windows, Nothing))
                For i As Integer = 0 To count - 1
                    Dim window As Object = windowsType.InvokeMember("Item", BindingFlags.InvokeMethod Or BindingFlags.GetProperty, Nothing, windows, New Object() {i})
                    If window Is Nothing Then
                        Continue For
                    End If
                    Dim windowType As Type = window.GetType()
                    Dim locationUrl As String = TryCast(windowType.InvokeMember("LocationURL", BindingFlags.InvokeMethod Or BindingFlags.GetProperty, Nothing, window, Nothing), String)
                    If String.IsNullOrEmpty(locationUrl) Then
                        Continue For
                    End If
                    Dim locationPath As String
                    Try
                        ' Locations that do not parse as a Uri, or have no local path, are
                        ' skipped.
                        locationPath = New Uri(locationUrl).LocalPath.TrimEnd(Path.DirectorySeparatorChar)
                    Catch
                        Continue For
                    End Try
                    If String.Equals(locationPath, target, StringComparison.OrdinalIgnoreCase) Then
                        Dim document As Object = windowType.InvokeMember("Document", BindingFlags.InvokeMethod Or BindingFlags.GetProperty, Nothing, window, Nothing)
                        If document IsNot Nothing Then
                            document.GetType().InvokeMember("CurrentViewMode", BindingFlags.SetProperty, Nothing, document, New Object() {viewMode})
                        End If
                        Return
                    End If
                Next
                Thread.Sleep(120)
            Next
        Finally
            ' The shell object is released even when a member call throws.
            Marshal.ReleaseComObject(shell)
        End Try
    End Sub

    ''' <summary>
    ''' Each picture box may show an Image and also hold an owned bitmap in Tag. When both are the
    ''' same object, it is disposed only once. The box is detached from its bitmaps before they are
    ''' disposed, so it never paints a disposed image. The stored final frames are then disposed and
    ''' cleared, which also leaves ExportFrame with nothing to export.
    ''' </summary>
    Private Sub ClearPreviews()
        For Each pic As PictureBox In New PictureBox() {_picField, _picIntensity}
            If pic Is Nothing Then
                Continue For
            End If
            Dim image As Image = pic.Image
            Dim ownedBitmap As Bitmap = TryCast(pic.Tag, Bitmap)
            pic.Image = Nothing
            pic.Tag = Nothing
            If image IsNot Nothing AndAlso Not ReferenceEquals(image, ownedBitmap) Then
                image.Dispose()
            End If
            If ownedBitmap IsNot Nothing Then
                ownedBitmap.Dispose()
            End If
        Next
        If _lastFullFieldFrame IsNot Nothing Then
            _lastFullFieldFrame.Dispose()
        End If
        _lastFullFieldFrame = Nothing
        If _lastFullIntensityFrame IsNot Nothing Then
            _lastFullIntensityFrame.Dispose()
        End If
        _lastFullIntensityFrame = Nothing
        UpdateCopyButtons()
    End Sub

    ''' <summary>
    ''' These designer-wired handlers have empty bodies.
    ''' </summary>
    Private Sub grpProbe1_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles grpProbe1.Enter, grpProbe2.Enter

    End Sub

    Private Sub Label21_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label21.Click, Label22.Click

    End Sub

    Private Sub lblVideoQuality_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblVideoQuality.Click

    End Sub

    ''' <summary>
    ''' The second save button runs the same SaveProject as the main one.
    ''' </summary>
    Private Sub btnSaveConfiguration2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveConfiguration2.Click
        SaveProject()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The component list is disposed only on explicit disposal. The base Dispose runs in
        ' Finally, so it still executes if that step throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
