Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Web.Script.Serialization
Imports System.Windows.Forms.VisualStyles


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '####################### Running the simulation loop #################################################


    Private Sub BeginProbeRun(ByVal probes As List(Of ProbeSettings), ByVal canvas As Size, ByVal steps As Integer)
        ' One trace per probe, in the same order. ShowProbeSamples relies on sample i belonging to
        ' trace i.
        _runProbes = probes
        _runCanvas = canvas
        _runSteps = steps
        _probeTraces.Clear()
        If probes IsNot Nothing Then
            For i As Integer = 0 To probes.Count - 1
                _probeTraces.Add(New ProbeTrace())
            Next
        End If
        InvalidateProbePictures()
    End Sub

    Private Sub ShowProbeSamples(ByVal runner As SimulationRunner, ByVal update As ProbeUpdate)
        ' Updates from a runner that is no longer the current one, or that arrive after the form
        ' is disposed, are dropped.
        If runner IsNot _runner OrElse Me.IsDisposed Then Return
        ' Samples are matched to traces by position, and only as many as both sides hold are used.
        ' A count mismatch cannot index out of range.
        For i As Integer = 0 To Math.Min(update.Samples.Length, _probeTraces.Count) - 1
            _probeTraces(i).Series.Add(update.Samples(i))
            ' Profiles are optional per update. Without one, the trace keeps its last profile.
            If update.Profiles(i) IsNot Nothing Then
                _probeTraces(i).SetProfile(update.Profiles(i), update.Lengths(i))
            End If
            _probeTraces(i).StepsSampled = update.StepsDone
        Next
        If _picField IsNot Nothing Then _picField.Invalidate()
        If _picIntensity IsNot Nothing Then _picIntensity.Invalidate()
    End Sub


    '########################### Sources #############################################
    ' The list of sources lives in the Source list tab: a checkbox list on the left, the
    ' properties of the source being edited on the right and a picture of the scene to
    ' pick the position of the source in.

    '------------------------------------------------------------------------------------
    ' Setting up the controls
    '------------------------------------------------------------------------------------
    Private Sub InitializeSourceControls()
        ' remember some defaults
        _pickSourceButtonText = btnPickSourcePosition.Text
        ' Kept so ClearSourceDirty can restore the original colour.
        _sourceSaveButtonDefaultBackColor = btnSaveSource.BackColor

        ' one handler which notices every change in source properties and marks the
        ' "Save source" button so the user knows there are unsaved changes
        WireSourceDirtyTracking(grpSourceDetails)

        ' get the different values into the right format for our needs
        numSourcePositionX.DecimalPlaces = 0
        numSourcePositionX.Minimum = 0
        numSourcePositionX.Maximum = 16383

        numSourcePositionY.DecimalPlaces = 0
        numSourcePositionY.Minimum = 0
        numSourcePositionY.Maximum = 16383

        numArraySizeX.DecimalPlaces = 0
        numArraySizeX.Minimum = 1
        numArraySizeX.Maximum = 999
        ' Steps of 2 from the minimum of 1 stay odd, but typed values can still be even.
        ' ArraySize_Validating catches those.
        numArraySizeX.Increment = 2 ' to prevent input of even numbers

        numArraySizeY.DecimalPlaces = 0
        numArraySizeY.Minimum = 1
        numArraySizeY.Maximum = 999
        numArraySizeY.Increment = 2 ' to prevent input of even numbers

        numSpacingSizeX.DecimalPlaces = 0
        numSpacingSizeX.Minimum = 0
        numSpacingSizeX.Maximum = 16384

        numSpacingSizeY.DecimalPlaces = 0
        numSpacingSizeY.Minimum = 0
        numSpacingSizeY.Maximum = 16384

        numFrequency.DecimalPlaces = 2

        numAmplitude.DecimalPlaces = 0

        numPulseWidthCycles.DecimalPlaces = 0
        ' The designer minimum is only raised, never lowered, so a pulse always lasts at least one
        ' cycle.
        If numPulseWidthCycles.Minimum < 1 Then numPulseWidthCycles.Minimum = 1

        numOffStateCycles.DecimalPlaces = 0

        numRandomizeFrequency.DecimalPlaces = 0

        numRandomizeOffWidth.DecimalPlaces = 0

        numRandomizePosition.DecimalPlaces = 0

        NumRandomizePhase.DecimalPlaces = 0

        ' the picture on the left
        AddHandler _picSource.Paint, AddressOf SourcePicture_Paint
        AddHandler _picSource.MouseClick, AddressOf SourcePicture_MouseClick

        ' the source list as an owner drawn check box list, so that the on/off state of
        ' each source can be seen and toggled directly in the list
        lstSources.DrawMode = DrawMode.OwnerDrawFixed

        ' nothing is loaded yet - that happens with the project, see LoadSourcesFromProject
        RefreshSourceList()
        ShowSourceInControls(_editing)
        ClearSourceDirty()
        UpdateListButtonState()
    End Sub

    '------------------------------------------------------------------------------------
    ' Loading and resetting the sources
    '------------------------------------------------------------------------------------
    Private Sub LoadSourcesFromProject()
        If _project Is Nothing Then Return

        ' The first source is loaded into the editor as a clone, so edits stay separate until
        ' saved.
        _sources = SourceSettings.ListFromConfig(_project.Config)
        If _sources.Count > 0 Then
            _currentSourceIndex = 0
            _editing = _sources(0).Clone()
        Else
            _currentSourceIndex = -1
            _editing = New SourceSettings()
        End If
        RefreshSourceList()
        ' The sync flag keeps SelectedIndexChanged from reloading the editor or ending a pick.
        _syncingSourceList = True
        Try
            lstSources.SelectedIndex = _currentSourceIndex
        Finally
            _syncingSourceList = False
        End Try
        ShowSourceInControls(_editing)
        ClearSourceDirty()
        UpdateListButtonState()
    End Sub

    Private Sub ResetSources()
        _sources = New List(Of SourceSettings)()
        _currentSourceIndex = -1
        _editing = New SourceSettings()
        RefreshSourceList()
        ' The editor controls are only filled once the picture box exists.
        If _picSource IsNot Nothing Then
            ShowSourceInControls(_editing)
            ClearSourceDirty()
        End If
        UpdateListButtonState()
    End Sub

    '------------------------------------------------------------------------------------
    ' handing the sources which are switched on over to the simulation
    '------------------------------------------------------------------------------------
    Private Function SourcesForRun() As List(Of SourceElement)
        ' Returns Nothing when object sources are off or the list is empty. If every source is
        ' switched off, the result is an empty list.
        If _scene Is Nothing OrElse Not _scene.UseObjectSources Then Return Nothing
        If _sources.Count = 0 Then Return Nothing

        Dim result As New List(Of SourceElement)
        For Each s In _sources
            If Not s.SourceOn Then Continue For
            ' elements may be missing if the source never got its composite expansion
            If s.Elements Is Nothing OrElse s.Elements.Count = 0 Then s.GenerateElements(_sourceRandom)
            result.AddRange(s.Elements)
        Next
        Return result
    End Function

    '------------------------------------------------------------------------------------
    ' the list of sources in the "Source list" tab (owner drawn)
    '------------------------------------------------------------------------------------

    ' rebuild the texts of the entries - everything else is painted by lstSources_DrawItem
    Private Sub RefreshSourceList()
        ' Items.Clear drops the selection, so it is restored if the index still exists.
        Dim savedIndex As Integer = lstSources.SelectedIndex
        _syncingSourceList = True
        Try
            lstSources.Items.Clear()
            For Each s In _sources
                lstSources.Items.Add(SourceListText(s))
            Next
            If savedIndex >= 0 AndAlso savedIndex < lstSources.Items.Count Then
                lstSources.SelectedIndex = savedIndex
            End If
        Finally
            _syncingSourceList = False
        End Try
    End Sub

    Private Shared Function SourceListText(ByVal s As SourceSettings) As String
        If s.MainType = SourceMainType.Composite Then
            Return s.Name & " (composite, " & s.ArraySizeX.ToString(CultureInfo.InvariantCulture) &
                       " x " & s.ArraySizeY.ToString(CultureInfo.InvariantCulture) & ")"
        Else
            Return s.Name & " (single)"
        End If
    End Function

    ' painting of the entries of the source list: a check box in front of every entry
    Private Sub lstSources_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lstSources.DrawItem
        If e.Index < 0 OrElse e.Index >= lstSources.Items.Count Then Return
        e.DrawBackground()

        ' Entries without a matching source (list and _sources briefly out of step) are drawn as
        ' on.
        Dim isOn As Boolean = (e.Index >= _sources.Count OrElse _sources(e.Index).SourceOn)
        Dim textColor As Color = If(isOn, e.ForeColor, Color.Gray)

        Dim glyphSize As Size = CheckBoxRenderer.GetGlyphSize(e.Graphics,
                If(isOn, CheckBoxState.CheckedNormal, CheckBoxState.UncheckedNormal))
        Dim glyphLocation As New Point(e.Bounds.Left + 3, e.Bounds.Top + (e.Bounds.Height - glyphSize.Height) \ 2)
        CheckBoxRenderer.DrawCheckBox(e.Graphics, glyphLocation,
                If(isOn, CheckBoxState.CheckedNormal, CheckBoxState.UncheckedNormal))

        ' The same SourceCheckWidth is the hit area in MouseDown and MouseOnSourceCheckbox, so
        ' drawing and clicking line up.
        Dim textRect As New Rectangle(e.Bounds.Left + SourceCheckWidth, e.Bounds.Top,
                                      e.Bounds.Width - SourceCheckWidth, e.Bounds.Height)
        Using brush As New SolidBrush(textColor)
            e.Graphics.DrawString(lstSources.Items(e.Index).ToString(), e.Font, brush, textRect)
        End Using
        e.DrawFocusRectangle()
    End Sub

    ' is the left mouse button down over the check box part of the source list?
    Private Function MouseOnSourceCheckbox() As Boolean
        ' This reads the live mouse state, not event arguments. That lets SelectedIndexChanged
        ' tell that the change came from a left click in the checkbox column handled by MouseDown.
        If (Control.MouseButtons And MouseButtons.Left) = 0 Then Return False
        Return (lstSources.PointToClient(Cursor.Position).X < SourceCheckWidth)
    End Function

    ' a click onto the check box part of the source list switches the source on or off
    Private Sub lstSources_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstSources.MouseDown
        If e.Button <> MouseButtons.Left OrElse e.X >= SourceCheckWidth Then Return

        ' IndexFromPoint gives -1 below the last entry. That case and any index outside _sources
        ' are ignored.
        Dim entry As Integer = lstSources.IndexFromPoint(e.Location)
        If entry < 0 OrElse entry >= _sources.Count Then Return

        Dim newState As Boolean = Not _sources(entry).SourceOn
        _sources(entry).SourceOn = newState
        ' the source being edited takes the new state, too (so that saving the editor
        ' does not switch it back)
        If entry = _currentSourceIndex Then
            _editing.SourceOn = newState
            ' The flag stops the programmatic Checked change from marking the editor dirty.
            _loadingSource = True
            Try
                chkSourceOn.Checked = newState
            Finally
                _loadingSource = False
            End Try
        End If
        lstSources.Invalidate()
        MarkProjectChanged()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ToolStripStatusLabel1.Text = "Source '" & _sources(entry).Name & "' switched " & If(newState, "on", "off") & "."
    End Sub

    ' selection in the list of sources: show the properties of the selected source
    Private Sub lstSources_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSources.SelectedIndexChanged
        UpdateListButtonState()
        ' The buttons follow every selection change, including programmatic ones made under the
        ' sync flag.
        If _syncingSourceList Then Return

        ' a click into the check box part switches the source on or off (done in
        ' MouseDown); keep the previously selected source in the editor.
        If MouseOnSourceCheckbox() Then
            _syncingSourceList = True
            Try
                ' This restores the previous selection so a checkbox click does not switch the
                ' editor to another source. An index beyond the list clears the selection.
                lstSources.SelectedIndex = If(_currentSourceIndex < lstSources.Items.Count, _currentSourceIndex, -1)
            Finally
                _syncingSourceList = False
            End Try
            Return
        End If

        ' selecting a source in the list takes over from picking its position
        EndSourcePick()

        If lstSources.SelectedIndex < 0 Then
            _currentSourceIndex = -1
            _editing = New SourceSettings()
        Else
            _currentSourceIndex = lstSources.SelectedIndex
            ' The editor works on a clone, and the list entry only changes on save.
            _editing = _sources(_currentSourceIndex).Clone()
        End If
        ShowSourceInControls(_editing)
        ClearSourceDirty()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ToolStripStatusLabel1.Text = If(_currentSourceIndex >= 0, "Editing '" & _editing.Name & "': press Save source to keep the changes.", "")
    End Sub

    Private Sub UpdateListButtonState()
        Dim hasSelection As Boolean = (lstSources.SelectedIndex >= 0)
        btnCopy.Enabled = hasSelection
        btnDelete.Enabled = hasSelection
    End Sub

    ' new source: fresh default settings in the editor ("Save source" afterwards adds
    ' it to the list)
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click
        EndSourcePick()
        _syncingSourceList = True
        Try
            lstSources.SelectedIndex = -1
        Finally
            _syncingSourceList = False
        End Try
        _currentSourceIndex = -1
        _editing = New SourceSettings()
        ' The default name uses the count plus one, e.g. "Source 4" with three sources.
        _editing.Name = "Source " & (_sources.Count + 1).ToString(CultureInfo.InvariantCulture)
        ShowSourceInControls(_editing)
        MarkSourceDirty()
        UpdateListButtonState()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ToolStripStatusLabel1.Text = "New source: fill in its properties, then press Save source."
        txtName.Focus()
        txtName.SelectAll()
    End Sub

    ' copy of the selected source: the copy starts in the editor (not in the list) so
    ' that the original cannot be changed by accident - press "Save source" to add it
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        If lstSources.SelectedIndex < 0 Then Return
        EndSourcePick()
        ' The name is read before the selection is cleared below.
        Dim originalName As String = _sources(lstSources.SelectedIndex).Name
        _editing = _sources(lstSources.SelectedIndex).Clone()
        _editing.Name = _editing.Name & " copy"
        _syncingSourceList = True
        Try
            ' The selection is cleared under the sync flag. Otherwise SelectedIndexChanged would
            ' replace the copy in the editor with a fresh source.
            lstSources.SelectedIndex = -1
        Finally
            _syncingSourceList = False
        End Try
        ' With index -1, the next commit adds the copy as a new entry instead of overwriting the
        ' original.
        _currentSourceIndex = -1
        ShowSourceInControls(_editing)
        MarkSourceDirty()
        UpdateListButtonState()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ToolStripStatusLabel1.Text = "Copy of '" & originalName & "': change it and press Save source to add it as a new source."
        txtName.Focus()
        txtName.SelectAll()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        If lstSources.SelectedIndex < 0 Then Return
        Dim index As Integer = lstSources.SelectedIndex
        Dim name As String = _sources(index).Name
        Dim answer = MessageBox.Show(Me, "Delete the source '" & name & "'?", "Delete source",
                                     MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If answer <> DialogResult.Yes Then Return

        _sources.RemoveAt(index)
        ' Keeps _currentSourceIndex on the same source after the removal shifts later entries down
        ' by one.
        If _currentSourceIndex = index Then
            ' the source being edited was deleted: go back to an empty editor, with no entry
            ' selected (RefreshSourceList would otherwise select the entry that moved up)
            _currentSourceIndex = -1
            _editing = New SourceSettings()
            ShowSourceInControls(_editing)
            ClearSourceDirty()
            _syncingSourceList = True
            Try
                lstSources.SelectedIndex = -1
            Finally
                _syncingSourceList = False
            End Try
        ElseIf _currentSourceIndex > index Then
            _currentSourceIndex -= 1
        End If
        RefreshSourceList()
        UpdateListButtonState()
        MarkProjectChanged()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ToolStripStatusLabel1.Text = "Source '" & name & "' deleted."
    End Sub

    ' "Save source": put the editor content into the list (added if new)
    Private Sub btnSaveSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSource.Click
        CommitSourceEdits()
    End Sub

    ' checks, expands the composite elements and commits the editor content into the list
    ' (replace if editing something, otherwise add) - used by the "Save source" button
    ' and after picking a position.
    ' The editor itself is replaced by a copy afterwards: the source which is in the
    ' list must not be changed any more (otherwise any later change - e.g. picking a
    ' position on the picture - would directly show up in the already saved source).
    Private Function CommitSourceEdits() As Boolean
        ' The controls are read first, so the name check and the save see what is on screen.
        ReadSourceControls(_editing)
        If _editing.Name.Trim().Length = 0 Then
            MessageBox.Show(Me, "Give the source a name first.", "Save source", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtName.Focus()
            Return False
        End If

        ' Composite elements are expanded once, at save time, with the shared random generator.
        ' SourcesForRun reuses them unchanged on later runs.
        _editing.GenerateElements(_sourceRandom)
        ' A stale or negative index falls through to adding, so a commit never writes outside the
        ' list.
        If _currentSourceIndex >= 0 AndAlso _currentSourceIndex < _sources.Count Then
            _sources(_currentSourceIndex) = _editing
        Else
            _sources.Add(_editing)
            _currentSourceIndex = _sources.Count - 1
        End If
        RefreshSourceList()
        ' Selecting under the sync flag avoids reloading the editor from the list.
        _syncingSourceList = True
        Try
            lstSources.SelectedIndex = _currentSourceIndex
        Finally
            _syncingSourceList = False
        End Try
        UpdateListButtonState()
        MarkProjectChanged()
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        picPreviewSource.Invalidate()
        ' The element count comes from GenerateElements above.
        ToolStripStatusLabel1.Text = "Source '" & _editing.Name & "' saved (" & _editing.Elements.Count.ToString(CultureInfo.InvariantCulture) & " element(s))."
        ' The list now holds the saved object, so the editor gets its own copy. Later edits or
        ' picks then cannot change the stored source without another save.
        _editing = _editing.Clone()
        ClearSourceDirty()
        Return True
    End Function

    '------------------------------------------------------------------------------------
    ' Showing and reading the properties of a source in the controls on the "Source list" tab
    '------------------------------------------------------------------------------------
    Private Sub ShowSourceInControls(ByVal s As SourceSettings)
        ' Normalize changes the passed source itself, not a copy of it.
        s.Normalize()
        ' While this flag is set, the change handlers neither mark the source dirty nor write
        ' positions back into the editor.
        _loadingSource = True
        Try
            txtName.Text = s.Name

            ' The enum values must match the order of the combo box entries.
            cmbMainType.SelectedIndex = CInt(s.MainType)

            chkSourceOn.Checked = s.SourceOn

            chkDetachSource.Checked = s.DetachSource
            txtDetachAfterSteps.Text = s.DetachAfterSteps.ToString(CultureInfo.InvariantCulture)

            numSourcePositionX.Value = ClampToRange(numSourcePositionX, s.PosX)
            numSourcePositionY.Value = ClampToRange(numSourcePositionY, s.PosY)

            ' NumericUpDown rejects values outside Minimum and Maximum, hence the clamping. The
            ' rounding matches the 2 decimal places shown.
            numFrequency.Value = Math.Round(ClampToRange(numFrequency, s.Frequency), 2)
            numAmplitude.Value = ClampToRange(numAmplitude, s.Amplitude)
            numPhase.Value = ClampToRange(numPhase, s.PhaseDeg)

            radModePulsed.Checked = (s.Mode = SourceMode.Pulsed)
            radModeContinuous.Checked = (s.Mode = SourceMode.Continuous)

            cmbPulseShape.SelectedIndex = CInt(s.PulseShape)

            numPulseWidthCycles.Value = ClampToRange(numPulseWidthCycles, s.PulseWidthCycles)
            numOffStateCycles.Value = ClampToRange(numOffStateCycles, s.OffStateCycles)

            numArraySizeX.Value = ClampToRange(numArraySizeX, s.ArraySizeX)
            numArraySizeY.Value = ClampToRange(numArraySizeY, s.ArraySizeY)
            numSpacingSizeX.Value = ClampToRange(numSpacingSizeX, s.SpacingX)
            numSpacingSizeY.Value = ClampToRange(numSpacingSizeY, s.SpacingY)

            ' The randomize maxima depend on frequency, off cycles, array size and spacing, which
            ' are all set above. They must be updated before the randomize values are clamped, or
            ' the clamps would use the previous source's limits.
            UpdateRandomizeLimits()

            cmbCompositeProperties.SelectedIndex = CInt(s.CompositeMode)

            chkRandomizeFrequency.Checked = s.RandomizeFrequency
            numRandomizeFrequency.Value = ClampToRange(numRandomizeFrequency, s.RandomizeFrequencyAmount)

            chkRandomizePhase.Checked = s.RandomizePhase
            NumRandomizePhase.Value = ClampToRange(NumRandomizePhase, s.RandomizePhaseAmount)

            chkOffWidth.Checked = s.RandomizeOffWidth
            numRandomizeOffWidth.Value = ClampToRange(numRandomizeOffWidth, s.RandomizeOffWidthAmount)

            chkRandomizePosition.Checked = s.RandomizePosition
            numRandomizePosition.Value = ClampToRange(numRandomizePosition, s.RandomizePositionAmount)
        Finally
            _loadingSource = False
        End Try
        ' This runs after the flag is cleared because the type, mode and checkbox handlers return
        ' early while loading.
        UpdateSourceControlState()
        UpdateLambdaLabel()
    End Sub

    ' every change in the tab controls marks the "Save source" button as dirty
    Private Sub WireSourceDirtyTracking(ByVal container As Control)
        For Each ctrl As Control In container.Controls
            Dim tb = TryCast(ctrl, TextBox)
            Dim nud = TryCast(ctrl, NumericUpDown)
            Dim chk = TryCast(ctrl, CheckBox)
            Dim rad = TryCast(ctrl, RadioButton)
            Dim ccb = TryCast(ctrl, ComboBox)
            ' Each control kind reports changes through a different event. Nested containers are
            ' covered by the recursion below.
            If tb IsNot Nothing Then AddHandler tb.TextChanged, AddressOf SourceDetail_Changed
            If nud IsNot Nothing Then AddHandler nud.ValueChanged, AddressOf SourceDetail_Changed
            If chk IsNot Nothing Then AddHandler chk.CheckedChanged, AddressOf SourceDetail_Changed
            If rad IsNot Nothing Then AddHandler rad.CheckedChanged, AddressOf SourceDetail_Changed
            If ccb IsNot Nothing Then AddHandler ccb.SelectedIndexChanged, AddressOf SourceDetail_Changed
            If ctrl.HasChildren Then WireSourceDirtyTracking(ctrl)
        Next
    End Sub

    ' a change in the tab controls: mark the "Save source" button unless the editor
    ' content is being loaded from a source
    Private Sub SourceDetail_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        If _loadingSource Then Return
        MarkSourceDirty()
    End Sub

    Private Sub MarkSourceDirty()
        btnSaveSource.BackColor = Color.Orange
    End Sub

    Private Sub ClearSourceDirty()
        btnSaveSource.BackColor = _sourceSaveButtonDefaultBackColor
    End Sub

    ' reading the content of the tab controls into a source (target is usually the
    ' editor)
    Private Sub ReadSourceControls(ByVal target As SourceSettings)
        target.Name = txtName.Text.Trim()

        ' Any index other than 1, including -1 for no selection, maps to 0.
        target.MainType = CType(If(cmbMainType.SelectedIndex = 1, 1, 0), SourceMainType)

        target.SourceOn = chkSourceOn.Checked

        target.DetachSource = chkDetachSource.Checked
        Dim detachAfterSteps As Integer
        ' Unparsable or negative input keeps the previous DetachAfterSteps value.
        If Integer.TryParse(txtDetachAfterSteps.Text.Trim(), NumberStyles.Integer,
                            CultureInfo.InvariantCulture, detachAfterSteps) AndAlso detachAfterSteps >= 0 Then
            target.DetachAfterSteps = detachAfterSteps
        End If

        target.PosX = Convert.ToInt32(numSourcePositionX.Value)
        target.PosY = Convert.ToInt32(numSourcePositionY.Value)

        target.Frequency = Convert.ToDouble(numFrequency.Value)
        target.Amplitude = Convert.ToInt32(numAmplitude.Value)
        target.PhaseDeg = Convert.ToInt32(numPhase.Value)

        target.Mode = CType(If(radModePulsed.Checked, 1, 0), SourceMode)

        target.PulseShape = CType(If(cmbPulseShape.SelectedIndex = 1, 1, 0), SourcePulseShape)
        target.PulseWidthCycles = Convert.ToInt32(numPulseWidthCycles.Value)
        target.OffStateCycles = Convert.ToInt32(numOffStateCycles.Value)

        target.ArraySizeX = Convert.ToInt32(numArraySizeX.Value)
        target.ArraySizeY = Convert.ToInt32(numArraySizeY.Value)
        target.SpacingX = Convert.ToInt32(numSpacingSizeX.Value)
        target.SpacingY = Convert.ToInt32(numSpacingSizeY.Value)

        target.CompositeMode = CType(If(cmbCompositeProperties.SelectedIndex = 1, 1, 0), SourceCompositeMode)

        target.RandomizeFrequency = chkRandomizeFrequency.Checked
        target.RandomizeFrequencyAmount = Convert.ToInt32(numRandomizeFrequency.Value)
        target.RandomizePhase = chkRandomizePhase.Checked
        target.RandomizePhaseAmount = Convert.ToInt32(NumRandomizePhase.Value)
        target.RandomizeOffWidth = chkOffWidth.Checked
        target.RandomizeOffWidthAmount = Convert.ToInt32(numRandomizeOffWidth.Value)
        target.RandomizePosition = chkRandomizePosition.Checked
        target.RandomizePositionAmount = Convert.ToInt32(numRandomizePosition.Value)

        ' Values are normalized on read as well as before display.
        target.Normalize()
    End Sub

    '------------------------------------------------------------------------------------
    ' Enabling and disabling of the controls for the different source types and modes
    '------------------------------------------------------------------------------------
    Private Sub UpdateSourceControlState()
        Dim composite As Boolean = (cmbMainType.SelectedIndex = 1)
        grpComposite.Enabled = composite

        Dim pulsed As Boolean = radModePulsed.Checked
        cmbPulseShape.Enabled = pulsed
        numPulseWidthCycles.Enabled = pulsed
        numOffStateCycles.Enabled = pulsed

        ' the number of steps is only editable with the detach option turned on
        txtDetachAfterSteps.Enabled = chkDetachSource.Checked

        ' Randomization only applies to composite sources with the second composite mode.
        Dim compositeRandomize As Boolean = composite AndAlso cmbCompositeProperties.SelectedIndex = 1
        cmbCompositeProperties.Enabled = composite
        numArraySizeX.Enabled = composite
        numArraySizeY.Enabled = composite
        numSpacingSizeX.Enabled = composite
        numSpacingSizeY.Enabled = composite

        chkRandomizeFrequency.Enabled = compositeRandomize
        chkRandomizePhase.Enabled = compositeRandomize
        chkOffWidth.Enabled = compositeRandomize
        chkRandomizePosition.Enabled = compositeRandomize
        numRandomizeFrequency.Enabled = compositeRandomize AndAlso chkRandomizeFrequency.Checked
        NumRandomizePhase.Enabled = compositeRandomize AndAlso chkRandomizePhase.Checked
        numRandomizeOffWidth.Enabled = compositeRandomize AndAlso chkOffWidth.Checked
        numRandomizePosition.Enabled = compositeRandomize AndAlso chkRandomizePosition.Checked
    End Sub

    Private Sub SourceMainType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMainType.SelectedIndexChanged, cmbCompositeProperties.SelectedIndexChanged
        ' During loading, ShowSourceInControls updates the control state once at the end.
        If _loadingSource Then Return
        UpdateSourceControlState()
    End Sub

    Private Sub SourceMode_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radModePulsed.CheckedChanged, radModeContinuous.CheckedChanged
        If _loadingSource Then Return
        UpdateSourceControlState()
    End Sub

    ' the wavelength at the running frequency is only shown to help with the setup of the
    ' source - the wave speed comes from the simulation if there is one
    Private Sub SourceFrequency_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numFrequency.ValueChanged
        UpdateLambdaLabel()
    End Sub

    Private Sub UpdateLambdaLabel()
        If lblLambdaIs Is Nothing Then Return
        Dim frequency As Double = Convert.ToDouble(numFrequency.Value)
        ' Values from the running simulation win. Without one, fixed defaults give an estimate.
        Dim scale As Double = If(_simulation IsNot Nothing, _simulation.SourceFrequencyScale, 2.0)
        ' Example with frequency 100 and the fallback scale 2.0: k = 100/255*0.5*2 ≈ 0.392 and f ≈
        ' 0.0624. With c = 0.563 that gives λ ≈ 9.0 px.
        Dim k As Double = frequency / 255.0 * 0.5 * scale
        Dim f As Double = k / (2 * Math.PI)
        ' Frequency 0 gives f = 0; the dash avoids dividing by zero.
        If f <= 0 Then
            lblLambdaIs.Text = "λ=  -  px"
        Else
            Dim c As Double = If(_simulation IsNot Nothing, _simulation.WaveSpeedC, 0.563)
            Dim wavelength As Double = c / f
            lblLambdaIs.Text = "λ=" & wavelength.ToString("0.0", CultureInfo.CurrentCulture) & " px"
        End If
    End Sub

    Private Sub SourceDetach_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDetachSource.CheckedChanged
        If _loadingSource Then Return
        UpdateSourceControlState()
    End Sub

    Private Sub SourceRandomizeCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRandomizeFrequency.CheckedChanged, chkRandomizePhase.CheckedChanged, chkOffWidth.CheckedChanged, chkRandomizePosition.CheckedChanged
        If _loadingSource Then Return
        UpdateSourceControlState()
    End Sub

    ' the allowed randomization widths depend on the other settings (they are the
    ' remaining room for the randomized values around the main values)
    Private Sub SourceRandomizeLimitInput_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numFrequency.ValueChanged, numOffStateCycles.ValueChanged, numSpacingSizeX.ValueChanged, numSpacingSizeY.ValueChanged, numArraySizeX.ValueChanged, numArraySizeY.ValueChanged
        UpdateRandomizeLimits()
    End Sub

    Private Sub UpdateRandomizeLimits()
        ' randomization of the frequency: room below and above the main frequency -
        ' frequency 0 and the maximum must not be reached
        Dim frequency As Double = Convert.ToDouble(numFrequency.Value)
        ' The range stays clear of 0 and 255. Frequency 10 allows 9, frequency 250 allows 5, and
        ' anything below 1 allows 0. A lower Maximum also pulls the current value down.
        numRandomizeFrequency.Maximum = CDec(Math.Max(0, Math.Min(Math.Floor(frequency - 1), Math.Floor(255.0 - frequency))))

        ' randomization of the off time: less than the off time itself
        Dim offStateCycles As Integer = Convert.ToInt32(numOffStateCycles.Value)
        ' Example: 5 off cycles allow up to 4. Zero off cycles allow 0.
        numRandomizeOffWidth.Maximum = CDec(Math.Max(0, offStateCycles - 1))

        ' randomization of the position: half of the smallest spacing (so that randomized
        ' neighbours do not exchange their order)
        Dim sizeX As Integer = Convert.ToInt32(numArraySizeX.Value)
        Dim sizeY As Integer = Convert.ToInt32(numArraySizeY.Value)
        ' A single element has no neighbours, so only the control's own limit applies.
        If sizeX <= 1 AndAlso sizeY <= 1 Then
            numRandomizePosition.Maximum = 16384
        Else
            ' Only axes with more than one element count. A 5 x 1 array with spacings 20 and 3
            ' allows 10, and the Y spacing is ignored.
            Dim spacings As New List(Of Integer)
            If sizeX > 1 Then spacings.Add(Convert.ToInt32(numSpacingSizeX.Value))
            If sizeY > 1 Then spacings.Add(Convert.ToInt32(numSpacingSizeY.Value))
            ' spacings holds at least one entry here because one of the sizes is above 1.
            Dim minSpacing As Integer = spacings(0)
            For idx As Integer = 1 To spacings.Count - 1
                If spacings(idx) < minSpacing Then minSpacing = spacings(idx)
            Next
            numRandomizePosition.Maximum = CDec(Math.Max(0, minSpacing \ 2))
        End If
    End Sub

    ' the array size is forced to be odd - even entries are corrected to the next
    ' larger odd number when the field is left
    Private Sub ArraySize_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles numArraySizeX.Validating, numArraySizeY.Validating
        Dim field = CType(sender, NumericUpDown)
        Dim entered As Integer = Convert.ToInt32(field.Value)
        If entered Mod 2 = 0 Then
            ' Example: an entered 4 becomes 5. The cap keeps the value within Maximum.
            Dim corrected As Integer = Math.Min(Convert.ToInt32(field.Maximum), entered + 1)
            field.Value = CDec(corrected)
            MessageBox.Show(Me, "Use uneven numbers only - the array size has been increased to " & corrected.ToString(CultureInfo.InvariantCulture) & ".",
                            "Array size", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' the scene picture is auto-loaded when the "Source list" tab is shown
    Private Sub SourceTabChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabMainFunctions.SelectedIndexChanged
        ' Any tab change cancels a running pick.
        EndSourcePick()
        If tabMainFunctions.SelectedTab Is tabSourceList Then
            AutoLoadSceneImageIfEmpty(_picSource)
            SyncSourceListSelectionToEditor()
        End If
    End Sub

    ' when switching to the "Source list" tab, select in the list the source which is
    ' currently shown in the editor; unsaved edits in the controls are kept
    Private Sub SyncSourceListSelectionToEditor()
        _syncingSourceList = True
        Try
            If _currentSourceIndex >= 0 AndAlso _currentSourceIndex < lstSources.Items.Count Then
                lstSources.SelectedIndex = _currentSourceIndex
            Else
                lstSources.SelectedIndex = -1
            End If
        Finally
            _syncingSourceList = False
        End Try
        ReadSourceControls(_editing)
        ShowSourceInControls(_editing)
    End Sub

    '------------------------------------------------------------------------------------
    ' Picking the position of a source in the scene picture
    '------------------------------------------------------------------------------------
    Private Sub PickSourcePosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPickSourcePosition.Click
        If _sourcePicking Then
            EndSourcePick()
        Else
            StartSourcePick()
        End If
    End Sub

    Private Sub StartSourcePick()
        ' A blank picture is only made when there is no scene image.
        If _picSource.Image Is Nothing Then EnsureSourcePicture()
        If _picSource.Image Is Nothing Then
            MessageBox.Show(Me, "There is no picture to pick from yet, and the canvas size is not known either" & vbCrLf &
                            "(choose a scene image, or a user defined width and height, on the Configuration tab first).",
                            "Source position", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _sourcePicking = True
        _picSource.Cursor = Cursors.Cross
        btnPickSourcePosition.Text = "Cancel"
        ToolStripStatusLabel1.Text = "Click in the picture for the position of the source (press Cancel to stop picking)."
    End Sub

    ' a blank picture (sized canvas but no scene image) to still be able to pick a position
    Private Sub EnsureSourcePicture()
        Dim canvas As Size = EffectiveCanvas()
        ' With an unknown canvas no picture is made, and StartSourcePick reports it.
        If canvas.Width <= 0 OrElse canvas.Height <= 0 Then Return
        ' The blank bitmap has the canvas size, so picture pixels map one to one onto canvas
        ' coordinates.
        Dim blank As New Bitmap(canvas.Width, canvas.Height)
        Using g As Graphics = Graphics.FromImage(blank)
            g.Clear(Color.Black)
        End Using
        _picSource.Image = blank
    End Sub

    Private Sub EndSourcePick()
        If Not _sourcePicking Then Return
        _sourcePicking = False
        btnPickSourcePosition.Text = _pickSourceButtonText
        If _picSource IsNot Nothing Then _picSource.Cursor = Cursors.Default
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub SourcePicture_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Not _sourcePicking OrElse e.Button <> MouseButtons.Left Then Return
        Dim xc As Integer, yc As Integer
        ' A click outside the image area is ignored and picking goes on.
        If Not TryPictureToCanvas(_picSource, e.Location, xc, yc) Then Return
        ' the position belongs to the source which is being edited (also a new,
        ' not yet saved source)
        numSourcePositionX.Value = ClampToRange(numSourcePositionX, xc)
        numSourcePositionY.Value = ClampToRange(numSourcePositionY, yc)
        If Not _loadingSource Then
            _editing.PosX = xc
            _editing.PosY = yc
            _editing.HasPosition = True
            ' marker of the position onto the picture
            _picSource.Invalidate()
        End If
        ' Picking has to end before committing. EndSourcePick clears the status label, so running
        ' it after the commit would wipe the "saved" message.
        EndSourcePick()
        ' a source which is already in the list is committed directly
        If _currentSourceIndex >= 0 Then CommitSourceEdits()
    End Sub

    ' changes of the position in the tab controls (also done by hand): keep the stored
    ' position in sync with the editor and show it in the picture
    Private Sub SourcePosition_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numSourcePositionX.ValueChanged, numSourcePositionY.ValueChanged
        If _loadingSource Then Return
        _editing.PosX = Convert.ToInt32(numSourcePositionX.Value)
        _editing.PosY = Convert.ToInt32(numSourcePositionY.Value)
        _editing.HasPosition = True
        If _picSource IsNot Nothing Then _picSource.Invalidate()
        MarkSourceDirty()
    End Sub

    ' marker of all sources with a position - drawn into the picture of the "Source list"
    ' tab (the source being edited is drawn from the editor)
    Private Sub SourcePicture_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        If _picSource.Image Is Nothing Then Return
        Dim canvas As Size = EffectiveCanvas()
        ' Without a known canvas, the image size serves as the canvas for scaling.
        If canvas.Width <= 0 Then canvas = _picSource.Image.Size
        Dim bounds As RectangleF = ZoomedImageRectangle(_picSource)
        ' An empty display area draws nothing and avoids a zero scale.
        If bounds.Width <= 0 Then Return
        ' Example: an 800 px wide canvas shown 400 px wide gives sx = 0.5.
        Dim sx As Single = bounds.Width / canvas.Width
        Dim sy As Single = bounds.Height / canvas.Height

        For idx As Integer = 0 To _sources.Count - 1
            Dim current As Boolean = (idx = _currentSourceIndex)
            ' The edited entry is drawn from the editor so unsaved changes show up.
            Dim s = If(current, _editing, _sources(idx))
            If Not s.HasPosition Then Continue For
            DrawSourceMarker(e.Graphics, s, bounds, sx, sy, current)
        Next
        ' a completely new (not yet saved) source with a picked position
        If _currentSourceIndex < 0 AndAlso _editing.HasPosition Then
            DrawSourceMarker(e.Graphics, _editing, bounds, sx, sy, True)
        End If
    End Sub

End Class
