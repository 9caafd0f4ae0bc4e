Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Shared Function MakeThumbnail(ByVal scheme As ColorScheme) As Bitmap
        Dim bmp As New Bitmap(ThumbWidth, ThumbHeight, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' The loop draws a fixed 120 one-pixel columns.
            For x As Integer = 0 To 119
                ' Draw colors from low to high.
                Dim index As Integer = CInt(x * 254 / 119)
                Using brush As New SolidBrush(scheme.GetEntry(index))
                    g.FillRectangle(brush, x, 0, 1, ThumbHeight)
                End Using
            Next
            ' DrawRectangle covers width + 1 pixels, so 119 by 15 outlines the 120 by 16 strip
            ' exactly.
            g.DrawRectangle(Pens.Gray, 0, 0, 119, 15)
        End Using
        Return bmp
    End Function

#Region " Simulation setup and control "

    Private Sub InitializeSimulationControls()
        'Setup numerical up/down boxes
        numVisualizeEvery.Minimum = 1
        numFieldScaling.Minimum = 0.1D
        numFieldScaling.Maximum = 1000
        numIntensityScaling.Minimum = 0.1D
        numIntensityScaling.Maximum = 1000
        ' The second set of controls copies range, decimals and increment from the first set, so a
        ' value mirrored between them always fits both controls. Keep this after the first set is
        ' configured.
        numFieldScaling2.Minimum = numFieldScaling.Minimum
        numFieldScaling2.Maximum = numFieldScaling.Maximum
        numFieldScaling2.DecimalPlaces = numFieldScaling.DecimalPlaces
        numFieldScaling2.Increment = numFieldScaling.Increment
        numIntensityScaling2.Minimum = numIntensityScaling.Minimum
        numIntensityScaling2.Maximum = numIntensityScaling.Maximum
        numIntensityScaling2.DecimalPlaces = numIntensityScaling.DecimalPlaces
        numIntensityScaling2.Increment = numIntensityScaling.Increment
        For Each box As NumericUpDown In New NumericUpDown() {numOffsetField, numOffsetIntensity}
            box.DecimalPlaces = 2
            box.Minimum = -1
            box.Maximum = 1
            box.Increment = 0.01D
        Next
        numQuality.Minimum = 1
        numQuality.Maximum = 100
        numQuality.DecimalPlaces = 0
        'Setup status button in main window
        StatusStrip1.ShowItemToolTips = True
        ToolStripStatusLabel1.Spring = True
        ToolStripStatusLabel1.TextAlign = ContentAlignment.MiddleLeft
        ToolStripStatusLabel1.Text = ""
        ' This runs before the preview boxes exist, which is why UpdateExportButtons and
        ' UpdateCopyButtons test _picField and _picIntensity for Nothing.
        UpdateRunButtons()
        btnViewIntensityVideo.Text = "View intensity video in media player"
        UpdateVideoButtons()
        'Default appearance of the views
        cmbFieldColorScheme.DropDownStyle = ComboBoxStyle.DropDownList
        cmbIntensityColorScheme.DropDownStyle = ComboBoxStyle.DropDownList
        _picField = MakePreviewBox(pnlPreviewField)
        _picIntensity = MakePreviewBox(pnlPreviewIntensity)
        _picSource = MakePreviewBox(pnlSourceImage)
        _picProbe = MakePreviewBox(pnlProbeImage)
        UpdateCopyButtons()
        lblWarningField.Text = "Field video not exported"
        lblWarningField.ForeColor = Color.DarkBlue
        lblWarningIntensity.Text = "Intensity video not exported"
        lblWarningIntensity.ForeColor = Color.DarkBlue
    End Sub

    ''' <summary>
    ''' Preview windows start off behaving as image buttons.
    ''' </summary>
    Private Shared Function MakePreviewBox(host As Panel) As PictureBox
        host.BackColor = Color.Black
        Dim pic As New PictureBox()
        pic.Dock = DockStyle.Fill
        ' Zoom keeps the aspect ratio of the frame, and the black background fills the unused
        ' margins.
        pic.SizeMode = PictureBoxSizeMode.Zoom
        pic.BackColor = Color.Black
        host.Controls.Add(pic)
        Return pic
    End Function

    ''' <summary>
    ''' Load the run settings of the active simulation onto the controls
    ''' of the configuration and scene tabs.
    ''' </summary>
    Private Sub ShowSimulationInControls()
        ' While this flag is set, every ValueChanged and CheckedChanged handler exits at once, so
        ' loading values neither writes back into _simulation nor marks the project as changed.
        _loadingSim = True
        Try
            Dim visualizeEvery As Integer = System.Math.Max(CInt(numVisualizeEvery.Minimum), System.Math.Min(CInt(numVisualizeEvery.Maximum), _simulation.VisualizeEvery))
            _simulation.VisualizeEvery = visualizeEvery 'clamp value for upgrading project file
            ' Setting NumericUpDown.Value outside Minimum..Maximum throws, so every stored value
            ' goes through ClampToRange before it is assigned.
            numSimulationSteps.Value = ClampToRange(numSimulationSteps, _simulation.Steps)
            numVisualizeEvery.Value = visualizeEvery
            numFieldScaling.Value = ClampToRange(numFieldScaling, _simulation.FieldBrightness)
            numIntensityScaling.Value = ClampToRange(numIntensityScaling, _simulation.IntensityBrightness)
            numFieldScaling2.Value = ClampToRange(numFieldScaling2, _simulation.FieldBrightness)
            numIntensityScaling2.Value = ClampToRange(numIntensityScaling2, _simulation.IntensityBrightness)
            numQuality.Value = ClampToRange(numQuality, _simulation.VideoQuality)
            numOffsetField.Value = ClampToRange(numOffsetField, _simulation.FieldBlackLevel)
            numOffsetIntensity.Value = ClampToRange(numOffsetIntensity, _simulation.IntensityBlackLevel)
            numTimeDecayFactor.Value = ClampToRange(numTimeDecayFactor, _simulation.TimeDecayFactor)
            numClipStepsTo.Value = ClampToRange(numClipStepsTo, _simulation.MaxStepsPerSecond)
            chkExportVideoField.Checked = _simulation.ExportField
            chkExportVideoIntensity.Checked = _simulation.ExportIntensity
            chkExportVideoField2.Checked = _simulation.ExportField
            chkExportVideoIntensity2.Checked = _simulation.ExportIntensity
            chkPreviewVideoField.Checked = _simulation.PreviewField
            chkPreviewVideoIntensity.Checked = _simulation.PreviewIntensity
            chkUseGPU.Checked = _simulation.UseGpu
            chkUse4thOrderLaplacian.Checked = _simulation.Use4thOrderLaplacian
            chkClipSteps.Checked = _simulation.ClipSteps
            FillSchemeCombo(cmbFieldColorScheme, "field", _simulation.FieldColorScheme)
            FillSchemeCombo(cmbIntensityColorScheme, "intensity", _simulation.IntensityColorScheme)
        Finally
            _loadingSim = False
        End Try
        ' The handlers that normally call this were suppressed during loading, so the enabled
        ' state is refreshed once after the flag is cleared.
        UpdateSimulationControlState()
    End Sub

    ''' <summary>
    ''' Controls that only make sense when something is exported are disabled
    ''' while nothing would be exported.
    ''' </summary>
    Private Sub UpdateSimulationControlState()
        ' A scheme choice matters whenever the output is previewed or exported; video quality
        ' matters only for export.
        cmbFieldColorScheme.Enabled = chkExportVideoField.Checked OrElse chkPreviewVideoField.Checked
        cmbIntensityColorScheme.Enabled = chkExportVideoIntensity.Checked OrElse chkPreviewVideoIntensity.Checked
        Dim anyExport As Boolean = chkExportVideoField.Checked OrElse chkExportVideoIntensity.Checked
        numQuality.Enabled = anyExport
        lblVideoQuality.Enabled = anyExport
        'Show brief warnings on the Preview tab that some of the videos will not be exported.
        lblWarningField.Visible = Not chkExportVideoField.Checked
        lblWarningIntensity.Visible = Not chkExportVideoIntensity.Checked
    End Sub

    ''' <summary>
    ''' Refresh the combo boxes with the named color schemes when the
    ''' scheme folder changes.
    ''' </summary>
    Private Sub RefreshSchemeCombos()
        ' The previous flag value is restored rather than cleared, so a call made while loading is
        ' already in progress leaves the flag set.
        Dim wasLoading As Boolean = _loadingSim
        _loadingSim = True 'Refresh without resetting values in the simulation
        Try
            FillSchemeCombo(cmbFieldColorScheme, "field", _simulation.FieldColorScheme)
            FillSchemeCombo(cmbIntensityColorScheme, "intensity", _simulation.IntensityColorScheme)
        Finally
            _loadingSim = wasLoading 'Restore original value of loadingSim flag
        End Try
    End Sub

    ''' <summary>
    ''' Fill a color scheme combo box with the schemes of the given type.
    ''' </summary>
    Private Sub FillSchemeCombo(combo As ComboBox, ByVal schemeType As String, ByVal selectedName As String)
        combo.BeginUpdate()
        Try
            combo.Items.Clear()
            Dim selected As ColorScheme = Nothing
            For Each scheme As ColorScheme In _schemes
                If String.Equals(scheme.SchemeType, schemeType, StringComparison.OrdinalIgnoreCase) Then
                    combo.Items.Add(scheme)
                    ' Names and types are matched without regard to case. If several schemes share
                    ' a name, the last one wins here, while FindScheme returns the first.
                    If String.Equals(scheme.Name, selectedName, StringComparison.OrdinalIgnoreCase) Then
                        selected = scheme
                    End If
                End If
            Next
            If Not selected Is Nothing Then
                combo.SelectedItem = selected
            Else
                ' When the stored name is empty or unknown, nothing is selected, and the name in
                ' the simulation is left as it is.
                combo.SelectedIndex = -1
            End If
        Finally
            combo.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Find a named color scheme in the loaded schemes.
    ''' </summary>
    Private Function FindScheme(name As String, schemeType As String) As ColorScheme
        For Each scheme As ColorScheme In _schemes
            ' Both name and type must match, ignoring case, so a field scheme and an intensity
            ' scheme can share a name.
            If String.Equals(scheme.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso _
                   String.Equals(scheme.SchemeType, schemeType, StringComparison.OrdinalIgnoreCase) Then
                Return scheme
            End If
        Next
        Return Nothing 'not found
    End Function

    Private Sub tabMainFunctions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabMainFunctions.SelectedIndexChanged
        If tabMainFunctions.SelectedTab Is tabConfiguration Then
            ' If the folder does not exist, the combos are refreshed from the schemes already
            ' loaded.
            Dim folder As String = txtSchemeFolder.Text.Trim()
            If Directory.Exists(folder) Then
                LoadSchemeList()
            Else
                RefreshSchemeCombos()
            End If
        End If
        If tabMainFunctions.SelectedTab Is tabOutput Then
            ' An empty name is passed when no project is loaded.
            RefreshOutputProjectList(If(_project IsNot Nothing, _project.Name, ""))
        End If
    End Sub

#End Region 'Simulation setup and control

#Region " Handles to update simulation settings in the GUI "


    Private Sub numSimulationSteps_ValueChanged(sender As Object, e As EventArgs) Handles numSimulationSteps.ValueChanged
        ' Every handler in this region follows the same pattern: it skips while loading and
        ' otherwise writes the value and marks the project as changed.
        If _loadingSim Then Exit Sub
        _simulation.Steps = CInt(numSimulationSteps.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numVisualizeEvery_ValueChanged(sender As Object, e As EventArgs) Handles numVisualizeEvery.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.VisualizeEvery = CInt(numVisualizeEvery.Value)
        MarkProjectChanged()
    End Sub

    ''' <summary>
    ''' Sets a scaling control (combo box with spin up/down buttons) to the given value.
    ''' This is used to mirror the controls that are linked together. 
    ''' </summary>
    ''' <param name="box">Control to be set to the scaling value</param>
    ''' <param name="value"></param>
    Private Sub SetLinkedScalingValue(ByVal box As NumericUpDown, ByVal value As Decimal)
        Dim newValue As Decimal
        If value < box.Minimum Then
            newValue = box.Minimum
        ElseIf value > box.Maximum Then
            newValue = box.Maximum
        Else
            newValue = value
        End If
        ' Leaving early when nothing changes avoids a redundant assignment. Because both linked
        ' boxes share the same range, the clamping above only matters if their ranges drift apart.
        If box.Value = newValue Then Exit Sub
        Dim wasLoading As Boolean = _loadingSim 'Prevent triggering handling of ValueChanged event of the target control, to prevent double updating of _simulation variable
        _loadingSim = True
        Try
            box.Value = newValue
        Finally
            _loadingSim = wasLoading 'Restore original value of loadingSim flag
        End Try
    End Sub

    Private Sub SetLinkedCheckedValue(box As CheckBox, value As Boolean)
        If box.Checked = value Then Exit Sub
        Dim wasLoading As Boolean = _loadingSim 'Prevent triggering updating of _simulation variable by Checked event of the target control
        _loadingSim = True
        Try
            box.Checked = value
        Finally
            _loadingSim = wasLoading 'Restore original value of loadingSim flag
        End Try
    End Sub

    Private Sub numFieldScaling_ValueChanged(sender As Object, e As EventArgs) Handles numFieldScaling.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.FieldBrightness = CDbl(numFieldScaling.Value)
        ' The mirror is set with the flag raised, so the linked box does not write the value again
        ' or call back into this handler.
        SetLinkedScalingValue(numFieldScaling2, numFieldScaling.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numFieldScaling2_ValueChanged(sender As Object, e As EventArgs) Handles numFieldScaling2.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.FieldBrightness = CDbl(numFieldScaling2.Value)
        SetLinkedScalingValue(numFieldScaling, numFieldScaling2.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numQuality_ValueChanged(sender As Object, e As EventArgs) Handles numQuality.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.VideoQuality = CInt(numQuality.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numOffsetField_ValueChanged(sender As Object, e As EventArgs) Handles numOffsetField.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.FieldBlackLevel = CDbl(numOffsetField.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numOffsetIntensity_ValueChanged(sender As Object, e As EventArgs) Handles numOffsetIntensity.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.IntensityBlackLevel = CDbl(numOffsetIntensity.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numTimeDecayFactor_ValueChanged(sender As Object, e As EventArgs) Handles numTimeDecayFactor.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.TimeDecayFactor = CDbl(numTimeDecayFactor.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numClipStepsTo_ValueChanged(sender As Object, e As EventArgs) Handles numClipStepsTo.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.MaxStepsPerSecond = CInt(numClipStepsTo.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numIntensityScaling_ValueChanged(sender As Object, e As EventArgs) Handles numIntensityScaling.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.IntensityBrightness = CDbl(numIntensityScaling.Value)
        SetLinkedScalingValue(numIntensityScaling2, numIntensityScaling.Value)
        MarkProjectChanged()
    End Sub

    Private Sub numIntensityScaling2_ValueChanged(sender As Object, e As EventArgs) Handles numIntensityScaling2.ValueChanged
        If _loadingSim Then Exit Sub
        _simulation.IntensityBrightness = CDbl(numIntensityScaling2.Value)
        SetLinkedScalingValue(numIntensityScaling, numIntensityScaling2.Value)
        MarkProjectChanged()
    End Sub

    Private Sub SimulationOption_CheckedChanged(sender As Object, e As EventArgs) Handles chkPreviewVideoIntensity.CheckedChanged, chkExportVideoIntensity.CheckedChanged, chkPreviewVideoField.CheckedChanged, chkExportVideoField.CheckedChanged
        If _loadingSim Then Exit Sub
        ' All four flags are written together, whichever box fired. Only the export boxes have
        ' mirrors on the second tab; the preview boxes have none.
        _simulation.ExportField = chkExportVideoField.Checked
        _simulation.ExportIntensity = chkExportVideoIntensity.Checked
        _simulation.PreviewField = chkPreviewVideoField.Checked
        _simulation.PreviewIntensity = chkPreviewVideoIntensity.Checked
        SetLinkedCheckedValue(chkExportVideoField2, chkExportVideoField.Checked)
        SetLinkedCheckedValue(chkExportVideoIntensity2, chkExportVideoIntensity.Checked)
        UpdateSimulationControlState()
        MarkProjectChanged()
    End Sub
    Private Sub chkExportVideoField2_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportVideoField2.CheckedChanged
        If _loadingSim Then Exit Sub
        _simulation.ExportField = chkExportVideoField2.Checked
        SetLinkedCheckedValue(chkExportVideoField, chkExportVideoField2.Checked)
        UpdateSimulationControlState()
        MarkProjectChanged()
    End Sub

    Private Sub chkExportVideoIntensity2_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportVideoIntensity2.CheckedChanged
        If _loadingSim Then Exit Sub
        _simulation.ExportIntensity = chkExportVideoIntensity2.Checked
        SetLinkedCheckedValue(chkExportVideoIntensity, chkExportVideoIntensity2.Checked)
        UpdateSimulationControlState()
        MarkProjectChanged()
    End Sub

    Private Sub chkUseGPU_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseGPU.CheckedChanged
        If _loadingSim Then Exit Sub
        _simulation.UseGpu = chkUseGPU.Checked
        MarkProjectChanged()
    End Sub

    Private Sub chkClipSteps_CheckedChanged(sender As Object, e As EventArgs) Handles chkClipSteps.CheckedChanged
        If _loadingSim Then Exit Sub
        _simulation.ClipSteps = chkClipSteps.Checked
        MarkProjectChanged()
    End Sub

    Private Sub chkUse4thOrderLaplacian_CheckedChanged(sender As Object, e As EventArgs) Handles chkUse4thOrderLaplacian.CheckedChanged
        If _loadingSim Then Exit Sub
        _simulation.Use4thOrderLaplacian = chkUse4thOrderLaplacian.Checked
        MarkProjectChanged()
    End Sub

    Private Sub SchemeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFieldColorScheme.SelectedIndexChanged, cmbIntensityColorScheme.SelectedIndexChanged
        If _loadingSim Then Exit Sub
        Dim combo As ComboBox = CType(sender, ComboBox)
        Dim scheme As ColorScheme = TryCast(combo.SelectedItem, ColorScheme)
        ' Clearing the items in FillSchemeCombo leaves no selection. That case is skipped, so the
        ' stored scheme name survives a refresh that cannot find it.
        If scheme Is Nothing Then Exit Sub
        If combo Is cmbFieldColorScheme Then
            _simulation.FieldColorScheme = scheme.Name
        Else
            _simulation.IntensityColorScheme = scheme.Name
        End If
        MarkProjectChanged()
    End Sub

#End Region 'Handles to update simulation settings in the GUI

#Region " Tab Configuration: set up simulation and run "

    Private Sub btnStartSimulation_Click(sender As Object, e As EventArgs) Handles btnStartSimulation.Click
        ' One button both starts and stops a run, depending on whether a runner exists.
        If Not _runner Is Nothing Then
            RequestStop()
        Else
            StartSimulation()
        End If
    End Sub

    Private Sub btnShareSceneImage_Click(sender As Object, e As EventArgs) Handles btnShareSceneImage.Click
        'Copy the scene image to the simulation views.
        ImportSceneImageInto(_picSource)
        ImportSceneImageInto(_picProbe)
    End Sub

    Private Sub btnShareFieldImage_Click(sender As Object, e As EventArgs) Handles btnShareFieldImage.Click
        CopyPreviewToTabs(_picField)
    End Sub

    Private Sub btnShareIntensityImage_Click(sender As Object, e As EventArgs) Handles btnShareIntensityImage.Click
        CopyPreviewToTabs(_picIntensity)
    End Sub

    ''' <summary>
    ''' Copy an image from a preview view to the source and probe views.
    ''' </summary>
    Private Sub CopyPreviewToTabs(source As PictureBox)
        Dim img As Image = source.Image
        If img Is Nothing Then Exit Sub
        For Each target As PictureBox In New PictureBox() {_picSource, _picProbe}
            ' The old image is disposed only after the new one is assigned, so the PictureBox
            ' never shows a disposed bitmap. The source image is left untouched.
            Dim newImage As New Bitmap(img) 'each view gets its own copy of the bitmap
            Dim previous As Image = target.Image
            target.Image = newImage
            If previous IsNot Nothing Then previous.Dispose()
        Next
    End Sub

    Private Sub UpdateCopyButtons()
        btnShareFieldImage.Enabled = Not _picField Is Nothing AndAlso Not _picField.Image Is Nothing
        btnShareIntensityImage.Enabled = Not _picIntensity Is Nothing AndAlso Not _picIntensity.Image Is Nothing
        UpdateExportButtons()
    End Sub

    Private Sub UpdateExportButtons()
        ' Frames may be exported either from the last full frame kept after a run or from the
        ' image shown in the preview.
        Dim statesOkForExport As Boolean = (_paused OrElse _runner Is Nothing) 'Only export frames when paused or not running
        btnExportFieldFrame.Enabled = statesOkForExport AndAlso (Not _lastFullFieldFrame Is Nothing OrElse (Not _picField Is Nothing AndAlso Not _picField.Image Is Nothing))
        btnExportIntensityFrame.Enabled = statesOkForExport AndAlso (Not _lastFullIntensityFrame Is Nothing OrElse (Not _picIntensity Is Nothing AndAlso Not _picIntensity.Image Is Nothing))
    End Sub

    Private Sub btnPauzeResume_Click(sender As Object, e As EventArgs) Handles btnPauzeResume.Click
        ' Pause and resume are ignored once a stop has been requested, because RequestStop has
        ' already cancelled the runner.
        If _runner Is Nothing OrElse _stopRequested Then Exit Sub
        If _paused Then
            _paused = False
            _simStatus = _progressText
            ToolStripStatusLabel1.Text = "Simulation running..."
            _runner.ResumeRun()
            tabMainFunctions.SelectedTab = tabViewer
        Else
            _paused = True
            ' The "paused - " prefix matches the one ShowProgress adds, so the title looks the
            ' same whether it comes from here or from a progress report.
            _simStatus = "paused - " & _progressText
            ToolStripStatusLabel1.Text = "Simulation paused (press Resume to continue, or Stop to finish and save the videos)"
            _runner.PauseRun()
        End If
        UpdateRunButtons()
        UpdateTitle()
    End Sub

#End Region 'Tab Configuration: set up simulation and run

#Region " Global goto functions for main functions "

    Private Sub btnGotoConfiguration_Click(sender As Object, e As EventArgs) Handles btnGotoConfiguration.Click
        tabMainFunctions.SelectedTab = tabConfiguration
    End Sub

    Private Sub btnGotoSources_Click(sender As Object, e As EventArgs) Handles btnGotoSources.Click
        tabMainFunctions.SelectedTab = tabSourceList
    End Sub

    Private Sub btnGotoProbes_Click(sender As Object, e As EventArgs) Handles btnGotoProbes.Click
        tabMainFunctions.SelectedTab = tabProbeList
    End Sub

    Private Sub btnGotoPreview_Click(sender As Object, e As EventArgs) Handles btnGotoPreview.Click
        tabMainFunctions.SelectedTab = tabViewer
    End Sub

#End Region 'Goto functions

#Region " Run control "

    ''' <summary>
    ''' Request stopping of the simulation. The simulation runner then stops
    ''' at a requested moment and cleanly finishes all videos. After that, the
    ''' Finished event notifies that the run has been terminated, allowing
    ''' a next simulation run to be started, controls to be made accessible
    ''' and the title string in the statusstrip to be updated.
    ''' </summary>
    Private Sub RequestStop()
        ' Repeated stop requests do nothing. The start button stays disabled until the run reports
        ' that it has finished.
        If _runner Is Nothing OrElse _stopRequested Then
            Exit Sub
        End If
        _stopRequested = True
        ' Pause is cleared so that the button reads "Pause simulation" again and the export
        ' buttons follow the stopping state.
        _paused = False
        _runner.Cancel()
        btnStartSimulation.Enabled = False
        btnStartSimulation.Text = "Stopping..."
        ' ShowProgress compares _simStatus against this exact text to drop late progress reports,
        ' so both strings must stay identical.
        _simStatus = "stopping..."
        ToolStripStatusLabel1.Text = "Stopping the simulation and closing the video files..."
        UpdateRunButtons()
        UpdateTitle()
    End Sub

    ''' <summary>
    ''' Update the double pause/resume button and keep the export buttons
    ''' consistent with the simulation state.
    ''' </summary>
    Private Sub UpdateRunButtons()
        'Pause button only active while running
        Dim running As Boolean = (Not _runner Is Nothing AndAlso Not _stopRequested)
        ' The button is only greyed, never disabled, so clicks still arrive; the handler ignores
        ' them when no run is active or a stop is pending.
        btnPauzeResume.ForeColor = If(running, SystemColors.ControlText, Color.Gray)
        btnPauzeResume.Text = If(_paused, "Resume simulation", "Pause simulation")
        UpdateExportButtons()
    End Sub

    ''' <summary>
    ''' Notify a problem that prevents starting the simulation.
    ''' </summary>
    Private Sub ShowSimulationProblem(ByVal message As String)
        MessageBox.Show(Me, message, "Start simulation", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Send the contents of the controls to the code. Validate all numeric values
    ''' </summary>
    Private Sub ReadSimulationControls()
        ' Each box is validated before its Value is read, so the settings reflect the committed
        ' values. Color scheme names are not read here; the combo handler stores them.
        numVisualizeEvery.Validate()
        numFieldScaling.Validate()
        numIntensityScaling.Validate()
        numFieldScaling2.Validate()
        numIntensityScaling2.Validate()
        numOffsetField.Validate()
        numOffsetIntensity.Validate()
        numQuality.Validate()
        numScaleImageSource.Validate()
        numTimeDecayFactor.Validate()
        numClipStepsTo.Validate()
        _simulation.VisualizeEvery = CInt(numVisualizeEvery.Value)
        _simulation.FieldBrightness = CDbl(numFieldScaling.Value)
        _simulation.IntensityBrightness = CDbl(numIntensityScaling.Value)
        _simulation.FieldBlackLevel = CDbl(numOffsetField.Value)
        _simulation.IntensityBlackLevel = CDbl(numOffsetIntensity.Value)
        _simulation.VideoQuality = CInt(numQuality.Value)
        _simulation.TimeDecayFactor = CDbl(numTimeDecayFactor.Value)
        _simulation.MaxStepsPerSecond = CInt(numClipStepsTo.Value)
        ' Export flags come from the first set of checkboxes; the second set mirrors them.
        _simulation.ExportField = chkExportVideoField.Checked
        _simulation.ExportIntensity = chkExportVideoIntensity.Checked
        _simulation.PreviewField = chkPreviewVideoField.Checked
        _simulation.PreviewIntensity = chkPreviewVideoIntensity.Checked
        _simulation.UseGpu = chkUseGPU.Checked
        _simulation.Use4thOrderLaplacian = chkUse4thOrderLaplacian.Checked
        _simulation.ClipSteps = chkClipSteps.Checked
        _scene.ImageSourceScale = CDbl(numScaleImageSource.Value)
    End Sub

    Private Sub StartSimulation()
        ReadSimulationControls()
        Dim settings As SimulationSettings = _simulation
        'Determine what should be done
        Dim exportsField As Boolean = settings.ExportField OrElse settings.PreviewField
        Dim exportsIntensity As Boolean = settings.ExportIntensity OrElse settings.PreviewIntensity
        Dim fileOutput As Boolean = (settings.ExportField OrElse settings.ExportIntensity)
        Dim previewOutput As Boolean = (settings.PreviewField OrElse settings.PreviewIntensity)
        If Not exportsField AndAlso Not exportsIntensity Then
            ShowSimulationProblem("Nothing to do: tick at least one of the export or preview options.")
            Exit Sub
        End If
        ' The step count is read here rather than in ReadSimulationControls.
        settings.Steps = CInt(numSimulationSteps.Value)
        'Output goes to project files, so a project should be present.
        If fileOutput AndAlso _project Is Nothing Then
            'Ask for confirmation
            Dim answer As DialogResult = MessageBox.Show(Me,
                "The videos are saved in the output folder of the project, so the " &
                "project must be saved first." & vbCrLf & vbCrLf & "Save the project now?",
                "Start simulation", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer <> DialogResult.Yes OrElse Not SaveProject() Then
                Exit Sub
            End If
            settings = _simulation 'refresh settings for new project file
        End If
        'The scene determines the canvas size.
        Dim canvas As Size = EffectiveCanvas()
        ' Only the width is checked to decide whether a scene exists.
        If canvas.Width <= 0 Then
            ShowSimulationProblem("There is no scene yet: load a scene image in the " &
                                  "Scene properties, or define a canvas size.")
            Exit Sub
        End If
#Region " Scene components to simulate "
        ' This stays 0 when the damping edge is switched off. An empty problem string means the
        ' entered size was accepted.
        Dim dampingEdgeSize As Integer = 0
        If _scene.DampingEdgeEnabled Then
            Dim dampProblem As String = DampingProblem(txtDampingEdgeSize.Text, dampingEdgeSize)
            If dampProblem.Length > 0 Then
                ShowSimulationProblem("The damping edge cannot be used: " & dampProblem)
                txtDampingEdgeSize.Focus()
                Exit Sub
            End If
        End If
        Dim useSources As Boolean = _scene.UseSources
        ' Image sources count only when the image is used, sources are switched on, and the image
        ' actually contains sources.
        Dim useImageSources As Boolean = _scene.UseImage AndAlso useSources AndAlso SceneData.CountSources(_sceneImage) > 0
        Dim useSourceObjects As Boolean = _scene.UseObjectSources AndAlso _sources.Count > 0
        Dim warning As String = ""
        If Not useImageSources AndAlso Not useSourceObjects Then
            Dim reasons As New List(Of String)()
            If _scene.UseImage Then
                If Not useSources Then
                    reasons.Add("image sources are switched off in the Scene properties")
                ElseIf SceneData.CountSources(_sceneImage) = 0 Then
                    reasons.Add("the scene image has no sources (no pixels with a green value above 0)")
                End If
            End If
            If Not _scene.UseObjectSources Then
                reasons.Add("object sources are switched off in the Scene properties")
            ElseIf _sources.Count = 0 Then
                reasons.Add("there are no object sources yet (add one on the Sources tab)")
            End If
            warning = "This scene has no sources yet: " & String.Join("; ", reasons) & _
                ". The field will stay empty."
        End If
        If warning.Length > 0 Then
            Dim answer As DialogResult = MessageBox.Show(Me, warning & vbCrLf & vbCrLf & _
                                                    "Run the simulation anyway?", "Start simulation", _
                                                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                                                    MessageBoxDefaultButton.Button2)
            If answer <> DialogResult.Yes Then
                Exit Sub
            End If
        End If
#End Region 'Check scene components

#Region " Prepare color schemes for real-time streaming of rendered frames "
        'Create a color scheme to be used for streaming of frames.
        Dim fieldFrameLut As Integer() = Nothing
        Dim intensityFrameLut As Integer() = Nothing
        ' A lookup table is built only for the outputs that are exported or previewed; the other
        ' one stays Nothing in the job.
        If exportsField Then
            Dim schm As ColorScheme = FindScheme(settings.FieldColorScheme, "field")
            If schm Is Nothing Then
                ShowSimulationProblem("Choose a color scheme for the field first.")
                cmbFieldColorScheme.Focus()
                Exit Sub
            End If
            fieldFrameLut = ColorLut.Build(schm, False, settings.FieldBlackLevel, False, False).Argb
        End If
        If exportsIntensity Then
            Dim schm As ColorScheme = FindScheme(settings.IntensityColorScheme, "intensity")
            If schm Is Nothing Then
                ShowSimulationProblem("Choose a color scheme for the intensity first.")
                cmbIntensityColorScheme.Focus()
                Exit Sub
            End If
            intensityFrameLut = ColorLut.Build(schm, False, settings.IntensityBlackLevel, False, False).Argb
        End If
#End Region 'Create color schemes

#Region " Build the simulation job for the runner "
        'The drawing canvas is stored in the job, so that the background
        'layers are available in the rendering thread later as well.
        Dim job As New SimulationJob()
        If _scene.UseImage Then
            'Take a copy of the scene image, so that the values of an earlier
            'run can be used to continue a next run.
            job.Image = New Bitmap(_sceneImage)
        Else
            job.Width = canvas.Width
            job.Height = canvas.Height
            job.BackgroundRefractiveIndex = _scene.BackgroundRefractiveIndex
        End If
        job.UseSources = useSources
        job.SourceAmplitude = _scene.ImageSourceScale
        job.DampingEdge = dampingEdgeSize
        job.Settings = settings.Clone() 'Take settings snapshot
        job.FieldLut = fieldFrameLut
        job.IntensityLut = intensityFrameLut
        _lastFieldLut = fieldFrameLut
        _lastIntensityLut = intensityFrameLut
        'Set size of frames in the job.
        job.PreviewWidth = System.Math.Max(16, System.Math.Min(pnlPreviewField.ClientSize.Width, pnlPreviewIntensity.ClientSize.Width))
        job.PreviewHeight = System.Math.Max(16, System.Math.Min(pnlPreviewField.ClientSize.Height, pnlPreviewIntensity.ClientSize.Height))
        'Store probe configuration in simulation job
        job.Probes = ProbesForRun()
        'Store object sources configuration in simulation job
        job.ObjectSources = SourcesForRun()
        'Scaling factors to overlay probe plots and object outlines on the streamed frames
        job.FieldOverlayGain = FieldOverlayGain()
        job.IntensityOverlayGain = IntensityOverlayGain()
        ' The glow overlay is copied only for file output when at least one overlay gain is above
        ' 0.
        If fileOutput AndAlso Not _glowEdgesImage Is Nothing AndAlso _
           (job.FieldOverlayGain > 0 OrElse job.IntensityOverlayGain > 0) Then
            job.GlowOverlay = New Bitmap(_glowEdgesImage)
        End If
        If fileOutput Then
            'Create the output folder. This is strictly necessary only when the output has to be saved
            'as file or frames, because otherwise if an immediate preview is expected the folder may be optional.
            Try
                Directory.CreateDirectory(_project.OutputVideoFolder)
            Catch ex As Exception
                'Could not create the output folder
                If Not job.Image Is Nothing Then job.Image.Dispose()
                If Not job.GlowOverlay Is Nothing Then job.GlowOverlay.Dispose()
                ShowSimulationProblem("The output folder could not be created:" & vbCrLf & _
                                      _project.OutputVideoFolder & vbCrLf & vbCrLf & ex.Message)
                Exit Sub
            End Try
            'Determine new filename.
            Dim suffix As String = NextNumericSuffix(_project.OutputVideoFolder).ToString("D4", CultureInfo.InvariantCulture)
            If settings.ExportField Then
                job.FieldVideoPath = Path.Combine(_project.OutputVideoFolder, _project.Name & "_field_" & suffix & ".mp4")
            End If
            If settings.ExportIntensity Then
                job.IntensityVideoPath = Path.Combine(_project.OutputVideoFolder, _project.Name & "_intensity_" & suffix & ".mp4")
            End If
        End If
#End Region 'Build simulation job for the runner

#Region "Create and configure the MAIN simulations"
        ' Previews and probe data are reset before the runner starts, so the first events of the
        ' new run land in empty views.
        ClearPreviews()
        BeginProbeRun(job.Probes, canvas, settings.Steps) 'Make probe data available for progressive update during simulation
        _fieldVideoFile = ""      'resets name of video-file
        _intensityVideoFile = ""
        UpdateVideoButtons()
        'Note the simulation settings that are used in this run.
        _runInfo = "Field: brightness " & settings.FieldBrightness.ToString("0.0#", CultureInfo.CurrentCulture) & _
            ", offset " & settings.FieldBlackLevel.ToString("0.0#", CultureInfo.CurrentCulture) & _
            vbCrLf & "Intensity: brightness " & settings.IntensityBrightness.ToString("0.0#", CultureInfo.CurrentCulture) & _
            ", offset " & settings.IntensityBlackLevel.ToString("0.0#", CultureInfo.CurrentCulture) & _
            vbCrLf & "Image source scale: " & _scene.ImageSourceScale.ToString("0.0#", CultureInfo.CurrentCulture)
        ' The viewer tab is shown only when a preview is requested; file-only runs stay on the
        ' current tab.
        If previewOutput Then tabMainFunctions.SelectedTab = tabViewer 'Show viewer page if preview is expected
        Dim runner As New SimulationRunner(job)
        AddHandler runner.ProgressChanged, AddressOf runner_ProgressChanged
        AddHandler runner.EngineReady, AddressOf runner_EngineReady
        AddHandler runner.ProbesUpdated, AddressOf runner_ProbesUpdated
        AddHandler runner.PreviewReady, AddressOf runner_PreviewReady
        AddHandler runner.Finished, AddressOf runner_Finished
        ' _runner is set and all handlers are attached before Start, so no early event is lost,
        ' and the runner Is _runner checks accept events from this run.
        _runner = runner
        btnStartSimulation.Text = "Stop Simulation"
        _simStatus = "starting..."
        _progressText = "starting..."
        _paused = False
        _stopRequested = False
        UpdateRunButtons()
        ToolStripStatusLabel1.Text = "Simulation running..."
        ToolStripStatusLabel1.ToolTipText = "" 'No tooltip on long status message
        UpdateTitle()
        runner.Start()
#End Region 'Create and configure the MAIN simulation
    End Sub

    ''' <summary>
    ''' Post a piece of work on the UI thread. After the form has been
    ''' disposed the post is dropped silently, so that a late event cannot
    ''' touch the disposed controls.
    ''' </summary>
    Private Sub PostToUi(ByVal work As System.Action)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Exit Sub
        End If
        Try
            Me.BeginInvoke(CType(work, [Delegate]))
        Catch ex As InvalidOperationException
            'The form was disposed between the check and the post
        End Try
    End Sub

    ''' <summary>
    ''' Show progress information of the simulation.
    ''' </summary>
    Private Sub ShowProgress(ByVal runner As SimulationRunner, ByVal done As Integer, ByVal total As Integer)
        'Ignore progress reports of a superseded run or after Stop has been requested.
        If Not runner Is _runner OrElse _simStatus = "stopping..." Then Exit Sub
        _lastStepsDone = done
        ' 100L makes the product a Long, so done * 100 cannot overflow Integer once done passes
        ' about 21 million steps. Max(1, total) guards against a total of 0. Integer division
        ' truncates, for example 999 of 1000 gives 99, and 250 of 1000 gives 25.
        Dim percentDone As Integer = CInt(100L * done \ System.Math.Max(1, total))
        ' Step counts use the current culture's group separators; the percentage is
        ' culture-independent.
        _progressText = "step " & done.ToString("N0", CultureInfo.CurrentCulture) & _
             " of " & total.ToString("N0", CultureInfo.CurrentCulture) & _
             " (" & percentDone.ToString(CultureInfo.InvariantCulture) & "%)"
        _simStatus = If(_paused, "paused - ", "") & _progressText
        UpdateTitle()
    End Sub

    ''' <summary>
    ''' Show the name of the engine that is used to run the simulation.
    ''' </summary>
    Private Sub ShowEngine(ByVal runner As SimulationRunner, ByVal description As String, ByVal note As String)
        'Ignore reports of a superseded run or after the form has been disposed.
        If Not runner Is _runner OrElse Me.IsDisposed Then Exit Sub
        Dim msg As String = "Simulation running on " & description
        ' note must not be Nothing, since its Length is read. An empty note adds no suffix.
        If note.Length > 0 Then
            msg &= " - " & note
        End If
        ToolStripStatusLabel1.Text = msg
        ' The tooltip carries the full message, because the label springs to fit the strip and may
        ' cut the text short.
        ToolStripStatusLabel1.ToolTipText = msg
    End Sub

    ' The runner raises its events on its worker thread: each handler posts its work to the UI
    ' thread, with the runner that raised it.
    Private Sub runner_ProgressChanged(stepsDone As Integer, totalSteps As Integer)
        Dim runner = _runner
        PostToUi(Sub() ShowProgress(runner, stepsDone, totalSteps))
    End Sub

    Private Sub runner_EngineReady(description As String, note As String)
        Dim runner = _runner
        PostToUi(Sub() ShowEngine(runner, description, note))
    End Sub

    Private Sub runner_ProbesUpdated(update As ProbeUpdate)
        Dim runner = _runner
        PostToUi(Sub() ShowProbeSamples(runner, update))
    End Sub

    Private Sub runner_PreviewReady(isField As Boolean, frame As Bitmap)
        Dim runner = _runner
        PostToUi(Sub() ShowPreview(runner, isField, frame))
    End Sub

    Private Sub runner_Finished(result As SimulationResult)
        Dim runner = _runner
        PostToUi(Sub() OnSimulationFinished(runner, result))
    End Sub

#End Region 'Run control

End Class
