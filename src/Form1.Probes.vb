Option Strict On
Option Explicit On
Option Infer On

Partial Public Class Form1
    Inherits Form

#Region "Probes - data and UI sets"

    ''' <summary>
    ''' Sets up the controls for the probes (dropdown items, limits of the number up and down for positions etc).
    ''' The valid range for the position limits depends on the resolution setup and frame sizes shown in the config section
    ''' </summary>
    Private Sub InitializeProbeControls()
        _probeUi = {
            New ProbeControlSet(0, "Probe 1", chkProbeOn1, cmbPlaceOn, cmbMeasurement, cmbProbeType, cmbBoxSize,
                                numAPosX, numAPosY, numBPosX, numBPosY, butPicPositions,
                                radRunningScale, radFullScale, chkAutoScaleX, chkAutoScaleY,
                                txtMinScaleY, txtMaxScaleY, chkStartAfterStep, txtStartAfterStep, numRunningWindow, {numBPosX, numBPosY, Label14, Label15, Label16}),
            New ProbeControlSet(1, "Probe 2", chkProbeOn2, cmbPlaceOn2, cmbMeasurement2, cmbProbeType2, cmbBoxSize2,
                                numAPosX2, numAPosY2, numBPosX2, numBPosY2, butPicPositions2,
                                radRunningScale2, radFullScale2, chkAutoScaleX2, chkAutoScaleY2,
                                txtMinScaleY2, txtMaxScaleY2, chkStartAfterStep2, txtStartAfterStep2, numRunningWindow2, {numBPosX2, numBPosY2, Label28, Label27, Label25})}

        For Each ui In _probeUi

            Dim allCombos As ComboBox() = {ui.CmbPlaceOn, ui.CmbMeasurement, ui.CmbProbeType, ui.CmbBoxSize}

            ' only select from the dropdowns
            For Each cmb In allCombos
                ' DropDownList allows no free text, so SelectedIndex always refers to one of the
                ' items below.
                cmb.DropDownStyle = ComboBoxStyle.DropDownList
            Next

            ' and give them their items
            ui.CmbPlaceOn.Items.Clear()
            ui.CmbPlaceOn.Items.AddRange(New Object() {"Field", "Intensity"})
            ui.CmbProbeType.Items.Clear()
            ui.CmbProbeType.Items.AddRange(New Object() {"Point (A)", "Line (A-B)"})
            ui.CmbBoxSize.Items.Clear()
            ui.CmbBoxSize.Items.AddRange(New Object() {"Tiny (200 x 100)", "Small (300 x 150)", "Medium (400 x 200)", "Large (500 x 250)", "Extra Large (700 x 350)"})

            ' these will get ranges set up when the canvas is known
            Dim allNums As NumericUpDown() = {ui.NumAPosX, ui.NumAPosY, ui.NumBPosX, ui.NumBPosY}
            For Each num In allNums
                num.DecimalPlaces = 0
                num.Minimum = 0
                ' A wide limit until the canvas is known; SetProbeRanges narrows it later.
                num.Maximum = 16383
            Next


            ' the range for the numeric updown control answering "x steps"
            ui.NumRunningWindow.DecimalPlaces = 0
            ' The running window is at least 10 steps.
            ui.NumRunningWindow.Minimum = 10
            ui.NumRunningWindow.Maximum = ProbeSettings.MaxRunningWindow

        Next

        ' These handlers are attached here, not with Handles, and only after _probeUi exists.
        AddHandler _picField.Paint, AddressOf PreviewPicture_Paint
        AddHandler _picIntensity.Paint, AddressOf PreviewPicture_Paint
        AddHandler _picProbe.Paint, AddressOf ProbePicture_Paint
        AddHandler _picProbe.MouseClick, AddressOf ProbePicture_MouseClick
        AddHandler _picProbe.MouseMove, AddressOf ProbePicture_MouseMove
        AddHandler _picProbe.MouseLeave, AddressOf ProbePicture_MouseLeave

        ' Runs last, after the controls have their items and ranges.
        ShowProbesInControls()
    End Sub

    ''' <summary>
    ''' Displays all the probe objects in the _probes on the screen in the controls of their copy
    ''' It also updates the disabled values for some controls because a picture canvas may have been added/changed
    ''' Note. The function might run once at the start of the program and also when a project is loaded
    ''' </summary>
    Private Sub ShowProbesInControls()
        ' Any running pick ends first, because the controls it works with are rewritten below.
        EndPick()

        For Each ui In _probeUi
            ShowProbeInControls(ui)
        Next
    End Sub

    ''' <summary>
    ''' Shows one probe object in _probes in the controls of the copy the probe object is linked to
    ''' Note. The change events of the controls are disabled meanwhile, as the _probes object is up-to-date already
    ''' </summary>
    Private Sub ShowProbeInControls(ui As ProbeControlSet)
        Dim p As ProbeSettings = _probes(ui.Index)
        p.Normalize()

        _loadingProbe = True
        Try
            ' Ranges are set first, so the clamps below use the current canvas. Assigning a
            ' NumericUpDown Value outside Minimum..Maximum throws.
            SetProbeRanges(ui)
            ui.ChkOn.Checked = p.Active
            ' Combo indexes and enum values are cast to each other here and in ReadProbeControls,
            ' so the item order in InitializeProbeControls must follow the order of the
            ' ProbePlaceOn, ProbeKind and ProbeBoxSize values.
            ui.CmbPlaceOn.SelectedIndex = CInt(p.PlaceOn)
            FillMeasurementCombo(ui, p)
            ui.CmbProbeType.SelectedIndex = CInt(p.Kind)
            ui.CmbBoxSize.SelectedIndex = CInt(p.BoxSize)
            ui.NumAPosX.Value = ClampToRange(ui.NumAPosX, p.PosAX)
            ui.NumAPosY.Value = ClampToRange(ui.NumAPosY, p.PosAY)
            ui.NumBPosX.Value = ClampToRange(ui.NumBPosX, p.PosBX)
            ui.NumBPosY.Value = ClampToRange(ui.NumBPosY, p.PosBY)
            ui.RadRunning.Checked = (p.ScaleMode = ProbeScaleMode.Running)
            ui.RadFull.Checked = (p.ScaleMode = ProbeScaleMode.Full)
            ui.ChkAutoX.Checked = p.AutoScaleX
            ui.ChkAutoY.Checked = p.AutoScaleY
            ui.TxtMinY.Text = p.YMin.ToString("G6", Globalization.CultureInfo.InvariantCulture)
            ui.TxtMaxY.Text = p.YMax.ToString("G6", Globalization.CultureInfo.InvariantCulture)
            ui.ChkStartAfter.Checked = p.UseStartAfterStep
            ui.TxtStartAfter.Text = p.StartAfterStep.ToString(Globalization.CultureInfo.InvariantCulture)
            ui.NumRunningWindow.Value = ClampToRange(ui.NumRunningWindow, p.RunningWindow)
        Finally
            _loadingProbe = False
        End Try

        ' Called after the guard is cleared; it only enables controls from values already set
        ' above.
        UpdateProbeControlState(ui)
        InvalidateProbePictures()
    End Sub

    ''' <summary>
    ''' Fills the measurement dropdown list based on if the probe is placed on field or intensity
    ''' </summary>
    Private Sub FillMeasurementCombo(ui As ProbeControlSet, p As ProbeSettings)

        ui.CmbMeasurement.Items.Clear()
        If p.PlaceOn = ProbePlaceOn.Field Then
            ' placement on the field should cause amplitude based measurement
            ui.CmbMeasurement.Items.Add("Amplitude")
            ui.CmbMeasurement.SelectedIndex = 0
        Else
            ' placement on intensity should cause intensity based measures
            ui.CmbMeasurement.Items.Add("Intensity")
            ui.CmbMeasurement.Items.Add("Integrated intensity")
            ui.CmbMeasurement.SelectedIndex = If(p.Measurement = ProbeMeasurement.IntegratedIntensity, 1, 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns a measurement based on the placing, and the selection from the measurement dropdown control
    ''' </summary>
    Private Shared Function MeasurementFromIndex(placeOn As ProbePlaceOn, index As Integer) As ProbeMeasurement
        If placeOn = ProbePlaceOn.Field Then
            Return ProbeMeasurement.Amplitude
        End If
        ' Index 1 is "Integrated intensity" only in the intensity list built by
        ' FillMeasurementCombo; any other index gives Intensity. Field placement ignores the
        ' index.
        Return If(index = 1, ProbeMeasurement.IntegratedIntensity, ProbeMeasurement.Intensity)
    End Function

    ''' <summary>
    ''' Makes some of the controls for B coordinates ("only for lines") inactive for the points when applicable
    ''' For lines the scale mode, the automatic x scale and the running window do not apply
    ''' </summary>
    Private Sub UpdateProbeControlState(ui As ProbeControlSet)
        ' Reads Kind from _probes, not from the combo, so callers must store the kind before
        ' calling this.
        Dim line As Boolean = (_probes(ui.Index).Kind = ProbeKind.Line)
        For Each ctrl In ui.BOnlyControls
            ctrl.Enabled = line
        Next
        For Each c As Control In New Control() {ui.RadRunning, ui.RadFull, ui.ChkAutoX, ui.NumRunningWindow}
            c.Enabled = Not line
        Next
        ui.TxtMinY.Enabled = Not ui.ChkAutoY.Checked
        ui.TxtMaxY.Enabled = Not ui.ChkAutoY.Checked
        ui.TxtStartAfter.Enabled = ui.ChkStartAfter.Checked
    End Sub

    ''' <summary>Sets the ranges allowed for the numeric updown controls of the position values based on the picture canvas</summary>
    Private Sub SetProbeRanges()
        ' This can be called before InitializeProbeControls has built the sets.
        If _probeUi Is Nothing Then Return

        For Each ui In _probeUi
            SetProbeRanges(ui)
        Next
    End Sub

    ''' <summary>Sets the ranges allowed for the numeric updown controls of the position values of one copy based on the picture canvas</summary>
    Private Sub SetProbeRanges(ui As ProbeControlSet)
        Dim area As Size = EffectiveCanvas()
        ' Last pixel index: a canvas 800 wide allows 0..799. An unknown size (0) keeps the initial
        ' limit of 16383.
        Dim maxX As Decimal = If(area.Width > 0, CDec(area.Width - 1), 16383D)
        Dim maxY As Decimal = If(area.Height > 0, CDec(area.Height - 1), 16383D)
        ' Saved and restored rather than reset to False, because this runs inside
        ' ShowProbeInControls while the guard is already on; clearing it here would let the
        ' handlers fire for the rest of that load. Lowering Maximum can move a control's Value,
        ' which raises ValueChanged, so the guard covers these four assignments.
        Dim savedLoading As Boolean = _loadingProbe
        _loadingProbe = True
        Try
            ui.NumAPosX.Maximum = maxX
            ui.NumBPosX.Maximum = maxX
            ui.NumAPosY.Maximum = maxY
            ui.NumBPosY.Maximum = maxY
        Finally
            _loadingProbe = savedLoading
        End Try
    End Sub

    ''' <summary>
    ''' Reads the state of a copy on the screen and stores it in the _probes object
    ''' It is used when there is an action that would be cumbersome to do directly on the _probes object, eg. changing the type from line to point
    ''' Note. It is not used in situations when the _probes is not up-to-date with the controls eg. when a project is loaded
    ''' </summary>
    Private Sub ReadProbeControls(ui As ProbeControlSet)
        Dim p As ProbeSettings = _probes(ui.Index)

        p.Active = ui.ChkOn.Checked
        If ui.CmbPlaceOn.SelectedIndex >= 0 Then p.PlaceOn = CType(ui.CmbPlaceOn.SelectedIndex, ProbePlaceOn)
        If ui.CmbMeasurement.SelectedIndex >= 0 Then p.Measurement = MeasurementFromIndex(p.PlaceOn, ui.CmbMeasurement.SelectedIndex)
        If ui.CmbProbeType.SelectedIndex >= 0 Then p.Kind = CType(ui.CmbProbeType.SelectedIndex, ProbeKind)
        If ui.CmbBoxSize.SelectedIndex >= 0 Then p.BoxSize = CType(ui.CmbBoxSize.SelectedIndex, ProbeBoxSize)
        ' forcing validations of values still being typed in the numeric updown controls
        ui.NumAPosX.Validate()
        ui.NumAPosY.Validate()
        ui.NumBPosX.Validate()
        ui.NumBPosY.Validate()
        ' storing values for easier use
        p.PosAX = CInt(ui.NumAPosX.Value)
        p.PosAY = CInt(ui.NumAPosY.Value)
        p.PosBX = CInt(ui.NumBPosX.Value)
        p.PosBY = CInt(ui.NumBPosY.Value)
        p.ScaleMode = If(ui.RadFull.Checked, ProbeScaleMode.Full, ProbeScaleMode.Running)
        p.AutoScaleX = ui.ChkAutoX.Checked
        p.AutoScaleY = ui.ChkAutoY.Checked

        Dim v As Double
        Dim s As Integer
        ' The typed Y range is kept only when auto Y is off. Text that does not parse leaves the
        ' stored value unchanged, and the same holds for the start step below.
        If Not ui.ChkAutoY.Checked Then
            If Double.TryParse(ui.TxtMinY.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then p.YMin = v
            If Double.TryParse(ui.TxtMaxY.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then p.YMax = v
        End If
        p.UseStartAfterStep = ui.ChkStartAfter.Checked
        If Integer.TryParse(ui.TxtStartAfter.Text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, s) Then p.StartAfterStep = s
        ui.NumRunningWindow.Validate()
        p.RunningWindow = CInt(ui.NumRunningWindow.Value)

        ' Normalize runs after all fields are read, so one combined correction applies to values
        ' that came from different controls.
        p.Normalize()
    End Sub

    ''' <summary>Handles changes in a combo box</summary>
    Private Sub ProbeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPlaceOn.SelectedIndexChanged,
            cmbMeasurement.SelectedIndexChanged, cmbProbeType.SelectedIndexChanged, cmbBoxSize.SelectedIndexChanged
        HandleProbeComboChanged(ProbeUi(0), sender)
    End Sub

    ''' <summary>Handles changes in a position numeric updown value</summary>
    Private Sub ProbePosition_ValueChanged(sender As Object, e As EventArgs) Handles numAPosX.ValueChanged, numAPosY.ValueChanged,
            numBPosX.ValueChanged, numBPosY.ValueChanged
        HandleProbePositionChanged(ProbeUi(0))
    End Sub

    ''' <summary>Handles changes in the on check box</summary>
    Private Sub ProbeOn_CheckedChanged(sender As Object, e As EventArgs) Handles chkProbeOn1.CheckedChanged
        HandleProbeOnChanged(ProbeUi(0))
    End Sub

    ''' <summary>Handles changes in a textbox value</summary>
    Private Sub ProbeTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMinScaleY.KeyDown, txtMaxScaleY.KeyDown, txtStartAfterStep.KeyDown
        HandleProbeTextBoxKeyDown(ProbeUi(0), e)
    End Sub

    ''' <summary>Handles changes in the scale mode of the probe</summary>
    Private Sub ProbeScaleMode_CheckedChanged(sender As Object, e As EventArgs) Handles radFullScale.CheckedChanged, radRunningScale.CheckedChanged
        HandleProbeScaleModeChanged(ProbeUi(0))
    End Sub

    ''' <summary>Handles changes in the auto scale properties</summary>
    Private Sub ProbeAutoScale_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoScaleX.CheckedChanged, chkAutoScaleY.CheckedChanged
        HandleProbeAutoScaleChanged(ProbeUi(0))
    End Sub

    ''' <summary>Handles settings after changes in different controls that affect the showing or other needs to be applied</summary>
    Private Sub ProbeYRange_Validated(sender As Object, e As EventArgs) Handles txtMinScaleY.Validated, txtMaxScaleY.Validated
        HandleProbeControlApplied(ProbeUi(0))
    End Sub

    ''' <summary>Handles changes in the number of steps to skip before showing of the probe</summary>
    Private Sub ProbeStartAfterStep_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartAfterStep.CheckedChanged
        HandleProbeStartAfterStepChanged(ProbeUi(0))
    End Sub

    ''' <summary>Handles settings after changes in different controls that affect the showing or other needs to be applied</summary>
    Private Sub ProbeStartAfterStep_Validated(sender As Object, e As EventArgs) Handles txtStartAfterStep.Validated
        HandleProbeControlApplied(ProbeUi(0))
    End Sub

    ''' <summary>
    ''' Handles settings after changes in different controls that affect the showing or other needs to be applied
    ''' </summary>
    Private Sub ProbeRunningWindow_ValueChanged(sender As Object, e As EventArgs) Handles numRunningWindow.ValueChanged
        HandleProbeControlApplied(ProbeUi(0))
    End Sub

#End Region

#Region "Probes of the second copy"

    ''' <summary>Handles changes in a combo box</summary>
    Private Sub ProbeCombo2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPlaceOn2.SelectedIndexChanged,
            cmbMeasurement2.SelectedIndexChanged, cmbProbeType2.SelectedIndexChanged, cmbBoxSize2.SelectedIndexChanged
        HandleProbeComboChanged(ProbeUi(1), sender)
    End Sub

    ''' <summary>Handles changes in a position numeric updown value</summary>
    Private Sub ProbePosition2_ValueChanged(sender As Object, e As EventArgs) Handles numAPosX2.ValueChanged, numAPosY2.ValueChanged,
            numBPosX2.ValueChanged, numBPosY2.ValueChanged
        HandleProbePositionChanged(ProbeUi(1))
    End Sub

    ''' <summary>Handles changes in the on check box</summary>
    Private Sub ProbeOn2_CheckedChanged(sender As Object, e As EventArgs) Handles chkProbeOn2.CheckedChanged
        HandleProbeOnChanged(ProbeUi(1))
    End Sub

    ''' <summary>Handles changes in a textbox value</summary>
    Private Sub ProbeTextBox2_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMinScaleY2.KeyDown, txtMaxScaleY2.KeyDown, txtStartAfterStep2.KeyDown
        HandleProbeTextBoxKeyDown(ProbeUi(1), e)
    End Sub

    ''' <summary>Handles changes in the scale mode of the probe</summary>
    Private Sub ProbeScaleMode2_CheckedChanged(sender As Object, e As EventArgs) Handles radFullScale2.CheckedChanged, radRunningScale2.CheckedChanged
        HandleProbeScaleModeChanged(ProbeUi(1))
    End Sub

    ''' <summary>Handles changes in the auto scale properties</summary>
    Private Sub ProbeAutoScale2_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoScaleX2.CheckedChanged, chkAutoScaleY2.CheckedChanged
        HandleProbeAutoScaleChanged(ProbeUi(1))
    End Sub

    ''' <summary>Handles settings after changes in different controls that affect the showing or other needs to be applied</summary>
    Private Sub ProbeYRange2_Validated(sender As Object, e As EventArgs) Handles txtMinScaleY2.Validated, txtMaxScaleY2.Validated
        HandleProbeControlApplied(ProbeUi(1))
    End Sub

    ''' <summary>Handles changes in the number of steps to skip before showing of the probe</summary>
    Private Sub ProbeStartAfterStep2_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartAfterStep2.CheckedChanged
        HandleProbeStartAfterStepChanged(ProbeUi(1))
    End Sub

    ''' <summary>Handles settings after changes in different controls that affect the showing or other needs to be applied</summary>
    Private Sub ProbeStartAfterStep2_Validated(sender As Object, e As EventArgs) Handles txtStartAfterStep2.Validated
        HandleProbeControlApplied(ProbeUi(1))
    End Sub

    ''' <summary>
    ''' Handles settings after changes in different controls that affect the showing or other needs to be applied
    ''' </summary>
    Private Sub ProbeRunningWindow2_ValueChanged(sender As Object, e As EventArgs) Handles numRunningWindow2.ValueChanged
        HandleProbeControlApplied(ProbeUi(1))
    End Sub

#End Region

#Region "Probes - shared helpers"

    Private Sub HandleProbeComboChanged(ui As ProbeControlSet, sender As Object)
        ' The handlers can run with no control set, and during programmatic updates _loadingProbe
        ' blocks them.
        If ui Is Nothing OrElse _loadingProbe Then Return

        ' changing the type (point /line) or moving the probe while picking would sure cause a lot of problems, let's stop that
        If sender Is ui.CmbProbeType AndAlso _pickStep <> 0 AndAlso _pickIndex = ui.Index Then EndPick()

        If sender Is ui.CmbPlaceOn AndAlso ui.CmbPlaceOn.SelectedIndex >= 0 Then
            Dim p As ProbeSettings = _probes(ui.Index)
            p.PlaceOn = CType(ui.CmbPlaceOn.SelectedIndex, ProbePlaceOn)
            p.Normalize()

            _loadingProbe = True
            Try
                ' The measurement list is rebuilt under the guard because Clear and SelectedIndex
                ' raise SelectedIndexChanged, which would re-enter this handler. It has to happen
                ' before ReadProbeControls, which would otherwise read an index from the old list.
                FillMeasurementCombo(ui, p)
            Finally
                _loadingProbe = False
            End Try
        End If

        ReadProbeControls(ui)
        UpdateProbeControlState(ui)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbePositionChanged(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        Dim p As ProbeSettings = _probes(ui.Index)
        p.PosAX = CInt(ui.NumAPosX.Value)
        p.PosAY = CInt(ui.NumAPosY.Value)
        p.PosBX = CInt(ui.NumBPosX.Value)
        p.PosBY = CInt(ui.NumBPosY.Value)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeOnChanged(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        _probes(ui.Index).Active = ui.ChkOn.Checked
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeTextBoxKeyDown(ui As ProbeControlSet, e As KeyEventArgs)
        ' Enter is checked before the guard, so the key press is suppressed even while loading.
        If e.KeyCode <> Keys.Enter Then Return

        ' SuppressKeyPress stops the Enter key press from reaching the text box.
        e.SuppressKeyPress = True
        e.Handled = True
        If ui Is Nothing OrElse _loadingProbe Then Return

        ReadProbeControls(ui)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeScaleModeChanged(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        _probes(ui.Index).ScaleMode = If(ui.RadFull.Checked, ProbeScaleMode.Full, ProbeScaleMode.Running)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeAutoScaleChanged(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        Dim p As ProbeSettings = _probes(ui.Index)
        ' Captured before the overwrite below, since only a switch from automatic to manual Y
        ' freezes the range.
        Dim wasAuto As Boolean = p.AutoScaleY
        p.AutoScaleX = ui.ChkAutoX.Checked
        p.AutoScaleY = ui.ChkAutoY.Checked

        If wasAuto AndAlso Not p.AutoScaleY Then
            FreezeValueRange(ui, p) ' switching off automatic y range... the current range is set to the values of the controls
            _loadingProbe = True
            Try
                ' The frozen range is written back to the text boxes so they show the values now
                ' stored in _probes.
                ui.TxtMinY.Text = p.YMin.ToString("G6", Globalization.CultureInfo.InvariantCulture)
                ui.TxtMaxY.Text = p.YMax.ToString("G6", Globalization.CultureInfo.InvariantCulture)
            Finally
                _loadingProbe = False
            End Try
        End If

        UpdateProbeControlState(ui)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeControlApplied(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        ReadProbeControls(ui)
        ProbeSettingsChanged()
    End Sub

    Private Sub HandleProbeStartAfterStepChanged(ui As ProbeControlSet)
        If ui Is Nothing OrElse _loadingProbe Then Return

        _probes(ui.Index).UseStartAfterStep = ui.ChkStartAfter.Checked
        UpdateProbeControlState(ui)
        ProbeSettingsChanged()
    End Sub

    ''' <summary>Freezes the automatic value range as the current manual value range</summary>
    Private Sub FreezeValueRange(ui As ProbeControlSet, p As ProbeSettings)
        Dim index As Integer = ui.Index
        ' No freeze without a trace and a run probe at this index.
        If _probeTraces.Count <= index OrElse _runProbes Is Nothing OrElse _runProbes.Count <= index Then Return
        ' A trace recorded for the other kind (point or line) is not used for this probe's range.
        If _runProbes(index).Kind <> p.Kind Then Return


        Dim trace As ProbeTrace = _probeTraces(index)

        ' only freeze if there is data
        If p.Kind = ProbeKind.Line Then
            ' For a line, nothing is frozen before its start step has been sampled or while it has
            ' no profile; for a point, nothing is frozen without samples.
            If p.UseStartAfterStep AndAlso trace.StepsSampled < p.StartAfterStep Then Return
            If trace.Profile Is Nothing Then Return
        Else
            If trace.Series.Count = 0 Then Return
        End If

        Dim clone As ProbeSettings = p.Clone()
        ' The clone with AutoScaleY on makes ComputeRanges return the automatic range; p itself
        ' keeps its setting.
        clone.AutoScaleY = True
        Dim yMin As Double
        Dim yMax As Double
        Dim valueMin As Double
        Dim valueMax As Double
        ProbeGraphPainter.ComputeRanges(clone, trace, _runSteps, yMin, yMax, valueMin, valueMax)
        ' A flat or empty range (max not above min) leaves the previous manual range in place.
        If valueMax > valueMin Then
            p.YMin = valueMin
            p.YMax = valueMax
        End If
    End Sub

    ''' <summary>Handles the consequences of any probe settings change directly on the _probes object</summary>
    Private Sub ProbeSettingsChanged()
        MarkProjectChanged()
        InvalidateProbePictures()
    End Sub

    Private Sub InvalidateProbePictures()
        If _picProbe IsNot Nothing Then _picProbe.Invalidate()
        If _picField IsNot Nothing Then _picField.Invalidate()
        If _picIntensity IsNot Nothing Then _picIntensity.Invalidate()
    End Sub

#End Region

#Region "probe pick"

    Private Sub ProbeTabChanged(sender As Object, e As EventArgs) Handles tabMainFunctions.SelectedIndexChanged
        EndPick()
        ' The canvas may have changed on another tab, so the position limits are reapplied.
        SetProbeRanges()
        If tabMainFunctions.SelectedTab Is tabProbeList Then
            AutoLoadSceneImageIfEmpty(_picProbe)
        End If
    End Sub

    Private Sub butPicPositions_Click(sender As Object, e As EventArgs) Handles butPicPositions.Click
        StartOrCancelPick(ProbeUi(0))
    End Sub

    Private Sub butPicPositions2_Click(sender As Object, e As EventArgs) Handles butPicPositions2.Click
        StartOrCancelPick(ProbeUi(1))
    End Sub

    Private Sub StartOrCancelPick(ui As ProbeControlSet)
        If ui Is Nothing Then Return

        ' interpreted as a toggle button on the pick copy
        Dim wasThisPicking As Boolean = (_pickStep <> 0 AndAlso _pickIndex = ui.Index)
        ' EndPick always runs; a new pick starts only if this probe was not the one being picked.
        ' The button of the other probe therefore switches the pick over.
        EndPick()
        If Not wasThisPicking Then StartPick(ui)
    End Sub

    ''' <summary>Creates a black picture of the canvas size and puts it in the picture box on the probe tab</summary>
    Private Sub EnsureProbePicture()
        Dim area As Size = EffectiveCanvas()
        ' With no known canvas size no picture is made, and StartPick then shows its message.
        If area.Width <= 0 OrElse area.Height <= 0 Then Return

        Dim bmp As New Bitmap(area.Width, area.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
        End Using
        _picProbe.Image = bmp
    End Sub

    ''' <summary>
    ''' Starts picking for one probe: first position A, for lines then position B, and last the top left corner of the graph box
    ''' Inserts a black picture if there is none to pick from
    ''' </summary>
    Private Sub StartPick(ui As ProbeControlSet)
        ' ensuring there is something to pick from, else go for a black picture of the canvas size
        If _picProbe.Image Is Nothing Then EnsureProbePicture()
        If _picProbe.Image Is Nothing Then
            MessageBox.Show(Me,
                            "There is no picture to pick from yet, and the canvas size is not known either" & vbCrLf &
                            "(choose a scene image, or a user defined width and height, on the Configuration tab first).",
                            "Probe positions", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        _pickIndex = ui.Index
        _pickStep = 1
        _pickHover = Nothing
        _picProbe.Cursor = Cursors.Cross
        ui.ButPick.Text = "Cancel"
        ShowPickInstruction()
    End Sub

    Private Sub ShowPickInstruction()
        Dim ui As ProbeControlSet = _probeUi(_pickIndex)
        Select Case _pickStep
            Case 1
                If _probes(_pickIndex).Kind = ProbeKind.Line Then
                    ToolStripStatusLabel1.Text = ui.Title & ": click in the picture for position A, the start of the line (press Cancel to stop picking)."
                Else
                    ToolStripStatusLabel1.Text = ui.Title & ": click in the picture for the position of the probe (press Cancel to stop picking)."
                End If
            Case 2
                ToolStripStatusLabel1.Text = ui.Title & ": click in the picture for position B, the end of the line."
            Case 3
                ToolStripStatusLabel1.Text = ui.Title & ": click in the picture for the top left corner of the graph box."
            Case Else
                ToolStripStatusLabel1.Text = ""
        End Select
    End Sub

    Private Sub EndPick()

        ' overall picking mode turns off
        Dim wasPicking As Boolean = (_pickStep <> 0)
        ' The button text is restored before _pickStep is cleared, since _pickIndex only refers to
        ' a pick while the step is not 0.
        If wasPicking Then _probeUi(_pickIndex).ButPick.Text = _probeUi(_pickIndex).PickButtonText

        _pickStep = 0
        _pickHover = Nothing
        If _picProbe IsNot Nothing Then
            _picProbe.Cursor = Cursors.Default
            _picProbe.Invalidate()
        End If
        ' The status line is cleared only when a pick was running, so other messages stay.
        If wasPicking Then ToolStripStatusLabel1.Text = ""

    End Sub

    ''' <summary>Handles clicks in the picture in any phase of the picking process</summary>
    Private Sub ProbePicture_MouseClick(sender As Object, e As MouseEventArgs)
        If _pickStep = 0 OrElse e.Button <> MouseButtons.Left Then Return

        Dim ui As ProbeControlSet = _probeUi(_pickIndex)
        Dim x As Integer, y As Integer
        ' A click outside the drawn image is ignored and the pick step stays the same.
        If Not TryPictureToCanvas(_picProbe, e.Location, x, y) Then Return

        ' user picked a position so turn the probe on automatically
        If Not ui.ChkOn.Checked Then ui.ChkOn.Checked = True

        Select Case _pickStep
            Case 1
                ' Setting these Values raises ValueChanged, whose handler stores the position in
                ' _probes.
                ui.NumAPosX.Value = ClampToRange(ui.NumAPosX, x)
                ui.NumAPosY.Value = ClampToRange(ui.NumAPosY, y)
                ' A point has no position B, so it goes straight to step 3, the graph box corner.
                _pickStep = If(_probes(_pickIndex).Kind = ProbeKind.Line, 2, 3)
                ShowPickInstruction()
            Case 2
                ui.NumBPosX.Value = ClampToRange(ui.NumBPosX, x)
                ui.NumBPosY.Value = ClampToRange(ui.NumBPosY, y)
                _pickStep = 3
                ShowPickInstruction()
            Case Else
                ' The box corner has no control of its own, so it is written to _probes directly
                ' and the change is announced explicitly.
                _probes(_pickIndex).BoxX = x
                _probes(_pickIndex).BoxY = y
                ProbeSettingsChanged()
                EndPick()
                ToolStripStatusLabel1.Text = ""
        End Select
        _picProbe.Invalidate()
    End Sub

    ''' <summary>Handles moves of the mouse</summary>
    Private Sub ProbePicture_MouseMove(sender As Object, e As MouseEventArgs)
        ' Hover is tracked only in step 3, where the graph box follows the mouse.
        If _pickStep <> 3 Then Return
        _pickHover = e.Location
        _picProbe.Invalidate()
    End Sub

    ''' <summary>Handles the mouse leaving the picture</summary>
    Private Sub ProbePicture_MouseLeave(sender As Object, e As EventArgs)
        If _pickHover.HasValue Then
            _pickHover = Nothing
            _picProbe.Invalidate()
        End If
    End Sub

    ''' <summary>Converts a point clicked in the picture box into canvas pixel coordinates</summary>
    Private Function TryPictureToCanvas(box As PictureBox, point As Point, ByRef x As Integer, ByRef y As Integer) _
            As Boolean

        If box.Image Is Nothing Then Return False
        Dim area As RectangleF = ZoomedImageRectangle(box)
        If area.Width <= 0 OrElse area.Height <= 0 OrElse Not area.Contains(point.X, point.Y) Then Return False

        Dim canvas As Size = EffectiveCanvas()
        ' Without a known canvas width the image size is used; only the width is tested.
        If canvas.Width <= 0 Then canvas = box.Image.Size
        ' Example: image drawn 400 px wide from area.X 50 with a canvas 800 wide; a click at X 250
        ' gives (250 - 50) / 400 * 800 = 400.
        x = CInt(Math.Floor((point.X - area.X) / area.Width * canvas.Width))
        y = CInt(Math.Floor((point.Y - area.Y) / area.Height * canvas.Height))
        ' The clamp keeps the result in 0..Width-1 even when float rounding lands on the far edge.
        x = Math.Max(0, Math.Min(canvas.Width - 1, x))
        y = Math.Max(0, Math.Min(canvas.Height - 1, y))
        Return True
    End Function

    ''' <summary>
    ''' The area of a zoomed picture in a picture box excluding the borders
    ''' </summary>
    Private Shared Function ZoomedImageRectangle(box As PictureBox) As RectangleF
        Dim img As Image = box.Image
        If img Is Nothing OrElse img.Width <= 0 OrElse img.Height <= 0 Then Return RectangleF.Empty

        Dim clientWidth As Single = box.ClientSize.Width
        Dim clientHeight As Single = box.ClientSize.Height
        ' A uniform scale that fits the whole image, centred in the box. Example: client 600 x 400
        ' and image 800 x 400 give scale 0.75, a 600 x 300 area at (0, 50).
        Dim scale As Single = Math.Min(clientWidth / img.Width, clientHeight / img.Height)

        Dim width As Single = img.Width * scale
        Dim height As Single = img.Height * scale
        Return New RectangleF((clientWidth - width) / 2, (clientHeight - height) / 2, width, height)
    End Function

    ''' <summary>
    ''' Converts a rectangle with canvas point coordinates to screen
    ''' </summary>
    Private Shared Function ToScreen(r As Rectangle, area As RectangleF, sx As Single, sy As Single) As Rectangle
        ' Canvas coordinates scaled by sx, sy and offset by the image area; CInt rounds to the
        ' nearest integer.
        Return New Rectangle(CInt(area.X + r.X * sx), CInt(area.Y + r.Y * sy), CInt(r.Width * sx), CInt(r.Height * sy))
    End Function

    ''' <summary>Shows the markers and the graphs of the probes of the run in the two preview pictures</summary>
    Private Sub PreviewPicture_Paint(sender As Object, e As PaintEventArgs)
        Dim box As PictureBox = CType(sender, PictureBox)
        ' The previews use the settings and canvas of the current run, so markers and graphs match
        ' the recorded traces.
        If box.Image Is Nothing OrElse _runProbes Is Nothing OrElse _runCanvas.Width <= 0 Then Return

        Dim placeOn As ProbePlaceOn = If(box Is _picField, ProbePlaceOn.Field, ProbePlaceOn.Intensity)
        Dim area As RectangleF = ZoomedImageRectangle(box)
        If area.Width <= 0 Then Return
        Dim sx As Single = area.Width / _runCanvas.Width
        Dim sy As Single = area.Height / _runCanvas.Height

        For i As Integer = 0 To _runProbes.Count - 1
            ' Works on a clone of the run's settings; CopyDisplayFrom is applied from the current
            ' entry of the same index when there is one.
            Dim p As ProbeSettings = _runProbes(i).Clone()
            If i < _probes.Count Then p.CopyDisplayFrom(_probes(i))
            If p.PlaceOn <> placeOn OrElse Not p.Active Then Continue For

            ProbeGraphPainter.DrawMarkers(e.Graphics, p, i, area.X, area.Y, sx, sy)
            Dim trace As ProbeTrace = Nothing
            ' Trace stays Nothing when there are fewer traces than run probes, and DrawGraph is
            ' called with it as is.
            If i < _probeTraces.Count Then trace = _probeTraces(i)
            Dim r As Rectangle = ToScreen(ProbeGraphPainter.BoxInCanvas(p, _runCanvas.Width, _runCanvas.Height), area, sx, sy)
            ProbeGraphPainter.DrawGraph(e.Graphics, r, p.Title(i), p, trace, _runSteps)
        Next
    End Sub

    ''' <summary>
    ''' Shows the probe markers and the graph box on the probe tab
    ''' While picking, the probe being picked is shown even if it is off, and its graph box follows the mouse when its corner is picked
    ''' </summary>
    Private Sub ProbePicture_Paint(sender As Object, e As PaintEventArgs)
        ' Unlike the previews, this uses the current _probes and canvas, not those of the run.
        If _picProbe.Image Is Nothing Then Return
        Dim canvas As Size = EffectiveCanvas()
        If canvas.Width <= 0 Then canvas = _picProbe.Image.Size
        Dim area As RectangleF = ZoomedImageRectangle(_picProbe)
        If area.Width <= 0 Then Return
        Dim sx As Single = area.Width / canvas.Width
        Dim sy As Single = area.Height / canvas.Height

        For i As Integer = 0 To _probes.Count - 1
            Dim p As ProbeSettings = _probes(i)
            Dim isPicking As Boolean = (_pickStep <> 0 AndAlso _pickIndex = i)
            ' The probe being picked is drawn even while it is off, so its positions can be seen.
            If Not p.Active AndAlso Not isPicking Then Continue For

            ProbeGraphPainter.DrawMarkers(e.Graphics, p, i, area.X, area.Y, sx, sy)

            Dim shown As ProbeSettings = p
            Dim hx As Integer, hy As Integer
            ' The hover box is drawn from a clone, so _probes changes only on the click.
            If _pickStep = 3 AndAlso _pickIndex = i AndAlso _pickHover.HasValue AndAlso
                TryPictureToCanvas(_picProbe, _pickHover.Value, hx, hy) Then
                shown = p.Clone()
                shown.BoxX = hx
                shown.BoxY = hy
            End If

            Dim r As Rectangle = ToScreen(ProbeGraphPainter.BoxInCanvas(shown, canvas.Width, canvas.Height), area, sx, sy)
            Using fill As New SolidBrush(Color.FromArgb(40, 255, 208, 64))
                e.Graphics.FillRectangle(fill, r)
            End Using
            Using pen As New Pen(Color.FromArgb(230, 255, 208, 64), 1.5F)
                pen.DashStyle = Drawing2D.DashStyle.Dash
                e.Graphics.DrawRectangle(pen, r)
            End Using
            Using font As New Font("Segoe UI", 12, FontStyle.Bold, GraphicsUnit.Pixel)
                Using brush As New SolidBrush(Color.FromArgb(240, 255, 208, 64))
                    e.Graphics.DrawString(p.Title(i), font, brush, r.X + 4, r.Y + 3)
                End Using
            End Using
        Next
    End Sub

#End Region

#Region "Probes to/from the project"

    ''' <summary>Figures out the probes from the config and shows them in the control</summary>
    Private Sub LoadProbesFromProject()
        If _project Is Nothing Then Return

        _probes = ProbeSettings.ListFromConfig(_project.Config)
        ' The count is fixed before showing, because ShowProbeInControls reads _probes at the
        ' index of each control set.
        NormalizeProbeCount()
        ShowProbesInControls() ' showing...
    End Sub

    ''' <summary>Sets the list of probes to a new list with two probes</summary>
    Private Sub ResetProbes()
        _probes = NewProbeList()
        ShowProbesInControls() ' showing...
    End Sub

    ''' <summary>Returns a list of probes and reads the changes from the controls</summary>
    Private Function ProbesForRun() As List(Of ProbeSettings)
        For Each ui In _probeUi
            ' Controls are read first, so values typed but not yet committed go into the run.
            ReadProbeControls(ui)
        Next
        Dim runList As New List(Of ProbeSettings)
        For Each p As ProbeSettings In _probes
            ' The run gets clones, so later edits in the controls do not change the list the run
            ' holds.
            runList.Add(p.Clone())
        Next
        Return runList
    End Function

#End Region

End Class
