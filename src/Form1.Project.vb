Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' File extensions offered for scene (background) images
    Private Shared ReadOnly SceneImageExtensions As String() =
        {".png", ".jpg", ".jpeg", ".bmp", ".tif", ".tiff", ".gif"}
    ' File extensions offered for saving a preview image
    Private Shared ReadOnly OutputImageExtensions As String() = {".png"}
    ' File extensions offered for saving a captured video
    Private Shared ReadOnly OutputVideoExtensions As String() = {".mp4", ".avi"}

#Region "Color scheme editor"

    ' ---- Editor state ----
    Private _schemes As New List(Of ColorScheme)
    Private _schemeIndexByPath As Dictionary(Of String, Integer)
    Private _selectedStop As Integer = -1
    Private _loadingScheme As Boolean
    Private _currentFilePath As String
    Private _PreviewUpdated As Boolean

    ' Thumbnail images for the scheme list (one per list row)
    Private ReadOnly _thumbs As New ImageList()
    'Index of current color scheme preview
    Private _ThumbnailIndex As Integer
    'Instance of preview colorscheme
    Private _PreviewColorScheme As ColorScheme
    Private _CurrentSimulation As SimulationRunner

    ' ---- List sorting ----
    ' Sort state of the project list (0 = name, otherwise date)
    Private _projectSortColumn As Integer = 1
    Private _projectSortAscending As Boolean = False
    ' Sort state of the outputs' project list
    Private _outputProjectSortColumn As Integer = 1
    Private _outputProjectSortAscending As Boolean = False
    ' Lists whose column headers show sort direction arrows
    Private _sortableListViews As ListView()
    ' Sort state of the scheme list
    Private _schemeSortColumn As Integer = 2
    Private _schemeSortAscending As Boolean = True
    ' Sort state of the scene and source lists
    Private _sceneSortColumn As Integer = 1
    Private _sceneSortAscending As Boolean = False
    Private _imageSortColumn As Integer = 1
    Private _imageSortAscending As Boolean = False
    'Sort state of the video's list
    Private _videoSortColumn As Integer = 1
    Private _videoSortAscending As Boolean = False

    ' Thumbnails of the scheme previews, disposed when the form closes (see Form1_FormClosed).
    Private ReadOnly _thumbBitmaps As New List(Of Bitmap)

#End Region

    ' ---- Application settings (remembered between sessions) and the current project ----
    Private _settings As New AppSettings()
    Private _projectAccessEnabled As Boolean
    ' While no project root folder has been chosen, the button that chooses one flashes;
    ' this timer flips the button's highlight.
    Private WithEvents _rootBlinkTimer As New Timer() With {.Interval = 700}

#Region "Project"

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        'The color boxes are created by the Designer; collect them into an array so they can be set up in loops
        _stopButtons = New Button() {btnColor1, btnCOlor2, btnColor3, btnColor4, btnColor5, btnColor6,
                                     btnColor7, btnColor8, btnColor9}
        Debug.Assert(_stopButtons.Length = ColorScheme.StopCount, "The number of Color buttons must equal ColorScheme.StopCount.")

        For Each stopButton In _stopButtons
            stopButton.UseVisualStyleBackColor = False
            stopButton.FlatStyle = FlatStyle.Flat
            stopButton.FlatAppearance.BorderSize = 1
            stopButton.FlatAppearance.BorderColor = Color.Black
        Next

        ' --- List of color schemes ---
        ' Each thumbnail is ThumbWidth x ThumbHeight pixels.
        _thumbs.ImageSize = New Size(ThumbWidth, ThumbHeight)
        ' 32-bit depth keeps the alpha channel of the thumbnails.
        _thumbs.ColorDepth = ColorDepth.Depth32Bit

        ' Full-row selection, a single selection only - but the headers must
        ' stay clickable (sorting). HideSelection=False keeps the selection visible
        ' even when another control has the focus.
        ListView1.View = View.Details
        ListView1.FullRowSelect = True
        ListView1.MultiSelect = False
        ListView1.HideSelection = False
        ListView1.HeaderStyle = ColumnHeaderStyle.Clickable
        ListView1.SmallImageList = _thumbs
        ' Rebuild the columns
        ListView1.Columns.Clear()
        ListView1.Columns.Add("Scheme", 250) ' color scheme name
        ListView1.Columns.Add("Kind", 55)
        ListView1.Columns.Add("Type", 62)

        UpdateSchemeListSortHeaders()

        pnlScheme.BorderStyle = BorderStyle.FixedSingle
        Panel2.BorderStyle = BorderStyle.FixedSingle

        'Create a new control object for the color picker
        _picker = New ColorPickerControl()
        _picker.Dock = DockStyle.Fill
        Panel2.Controls.Add(_picker)
        AddHandler _picker.ColorChanged, AddressOf Picker_ColorChanged

        txtCurrentColorScheme.ReadOnly = True

        ' Disabled tabs are drawn grey by tabMainFunctions_DrawItem
        tabMainFunctions.DrawMode = TabDrawMode.OwnerDrawFixed

        UpdateProjectListSortHeaders()

        ' If the application's own color scheme folder can be found, use it directly
        txtSchemeFolder.Text = ColorSchemeStore.FindDefaultFolder()
        ' The default scheme folder may not exist; the list is then left empty.
        If Directory.Exists(txtSchemeFolder.Text) Then LoadSchemeList()
        RefreshEditorState()

        ' The info label looks and acts like a link
        lblInfo.ForeColor = Color.Blue
        lblInfo.Cursor = Cursors.Hand

        InitializeSceneControls()
        InitializeSimulationControls()
        InitializeProbeControls()

        ' --- Project handling ---
        InitializeSourceControls()
        ' Move the original "Choose Project Root" button to the project configuration tab
        Dim newPoint = grpProjects.Location
        ' btnPickRoot.Location is relative to grpProjects; adding the group's own location gives
        ' the same spot in the group's container, e.g. group at (10, 20) plus button at (5, 8)
        ' gives (15, 28). The location must be read before the button is removed.
        newPoint.Offset(btnPickRoot.Location)
        grpProjects.Controls.Remove(btnPickRoot)
        tabConfiguration.Controls.Add(btnPickRoot)
        btnPickRoot.Location = newPoint
        ' The button now overlaps the group, so it is brought in front to stay visible and
        ' clickable.
        btnPickRoot.BringToFront()
        InitializeProject()
        InitializeOutputsTab()
        ' So that pressing Enter in a box with arrows (up/down, like the simulation steps) acts as a Tab
        HookNumericUpDownEnterKey(Me)
    End Sub

    ' Make Enter move to the next control (like Tab) in every NumericUpDown below root.
    Private Sub HookNumericUpDownEnterKey(root As Control)
        For Each ctl As Control In root.Controls
            Dim num = TryCast(ctl, NumericUpDown)
            If num IsNot Nothing Then AddHandler num.KeyDown, AddressOf NumericUpDown_KeyDown
            ' Recurses into panels, group boxes and tab pages, because Controls only lists direct
            ' children.
            If ctl.HasChildren Then HookNumericUpDownEnterKey(ctl)
        Next
    End Sub
    Private Sub NumericUpDown_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' Suppress the default Enter key handling
        e.SuppressKeyPress = True
        e.Handled = True
        ' Move to the next control 
        Dim current = TryCast(sender, Control)
        If current IsNot Nothing Then
            ' Forward, tab stops only, nested controls included, wrapping from the last control to
            ' the first.
            SelectNextControl(current, True, True, True, True)
        End If

    End Sub
#End Region

#Region "Closing the application"
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        ' Release the preview thumbnails
        ClearPreviews()
        For Each bmp In _thumbBitmaps
            bmp.Dispose()
        Next
        _thumbBitmaps.Clear()
        ReplaceSceneImage(Nothing)
        DisposeEmptyPreview()
        ClearOutputPreview()

    End Sub

    ''' <summary>
    ''' Checks run in this order: project, running simulation, color scheme. Each refusal cancels
    ''' closing, but a step already done (a save, a cancelled run) is not undone.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' If a project is open, make sure there are no unsaved changes; and if a simulation is
        ' running, make sure the user wants to stop (and close).
        If Not ConfirmSaveProject() Then
            e.Cancel = True
            Return
        End If

        If _runner IsNot Nothing Then
            Dim answer As DialogResult = MessageBox.Show(Me, "A simulation is running. Stop it and close the program?", "Simulation",
                                                         MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer <> DialogResult.Yes Then
                e.Cancel = True
                Return
            End If
            _runner.Cancel()
            ' Waits at most 15000 ms (15 s); the return value is not checked, so closing goes on
            ' after the timeout either way.
            _runner.WaitForExit(15000)
        End If

        If _dirty Then
            Dim answer As DialogResult = MessageBox.Show(Me, "The current color scheme has unsaved changes. Close anyway?",
                                                         "Unsaved changes",
                                                         MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If answer <> DialogResult.Yes Then e.Cancel = True
        End If
    End Sub

#End Region

#Region "Getting the project up and running"


    ' --- Project: init, open, save and root folder ---

    ' The tabs need a folder to work on - enable them only once a project root has been picked;
    ' the project's own settings are only enabled while a project is open.
    Private Sub UpdateProjectAccess()
        ' An empty ProjectRoot means no root has been chosen; it must not be Nothing.
        Dim rootChosen As Boolean = (_settings.ProjectRoot.Length > 0)
        Dim hasProject As Boolean = (_project IsNot Nothing)

        grpProjects.Enabled = rootChosen    ' project list and the create/open/save/path group
        tabOutput.Enabled = rootChosen      ' previews of a finished simulation

        ' While no root folder has been chosen, flash the button that chooses one - and stop
        ' flashing as soon as it has.
        If rootChosen Then
            ' Stopping also resets the highlight, so the button is not left coloured mid-blink.
            _rootBlinkTimer.Stop()
            _rootBlinkOn = False
            btnPickRoot.UseVisualStyleBackColor = True
        Else
            _rootBlinkTimer.Start()
        End If

        grpSceneProperties.Enabled = hasProject    ' properties of the open project incl. background
        grpSimulationSettings.Enabled = hasProject
        tabSourceList.Enabled = hasProject
        tabProbeList.Enabled = hasProject
        tabViewer.Enabled = hasProject
        btnGotoPreview.Enabled = hasProject
        btnGotoProbes.Enabled = hasProject
        btnGotoSources.Enabled = hasProject
        grpSimulationControlButtons.Enabled = hasProject
        grpShareImage.Enabled = hasProject
        ' The save buttons (configuration.json) and the description are about the current project,
        ' so they are disabled while no project is open
        btnSaveConfiguration.Enabled = hasProject
        btnSaveConfiguration2.Enabled = hasProject
        btnSaveAs.Enabled = hasProject
        btnDescription.Enabled = hasProject

        ' Tabs are owner-drawn, and a change of TabPage.Enabled does not repaint them on its own;
        ' the grey text would stay stale without this.
        tabMainFunctions.Invalidate() ' redraw the tabs, whose text colour depends on enabled
    End Sub

    ' The project-root button flashes until a root folder has been chosen.
    ' VisualStyleBackColor is switched off so that the back color can be changed.
    Private Sub RootBlinkTimer_Tick(sender As Object, e As EventArgs) Handles _rootBlinkTimer.Tick
        _rootBlinkOn = Not _rootBlinkOn
        ' Visual styles ignore BackColor, so they are switched off for the flash;
        ' UpdateProjectAccess switches them back on.
        btnPickRoot.UseVisualStyleBackColor = False
        btnPickRoot.BackColor = If(_rootBlinkOn, Color.LightBlue, SystemColors.Control)
    End Sub

    ' A tab's page may be disabled (see UpdateProjectAccess); attempts to select it are
    ' blocked with a message (otherwise the click just looks as though nothing happens).
    Private Sub tabMainFunctions_Selecting(sender As Object, e As TabControlCancelEventArgs) Handles tabMainFunctions.Selecting
        ' A disabled TabPage can still be selected by clicking its tab, so selection has to be
        ' cancelled here.
        If e.TabPage.Enabled Then Return
        e.Cancel = True
        MessageBox.Show(Me, "Please open or create a project first.", "No project",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub tabMainFunctions_DrawItem(sender As Object, e As DrawItemEventArgs) Handles tabMainFunctions.DrawItem
        Dim page As TabPage = tabMainFunctions.TabPages(e.Index)
        Dim tabArea As Rectangle = tabMainFunctions.GetTabRect(e.Index)

        ' The selected tab is drawn with the window colour, the others with the control colour.
        Dim background = If(e.Index = tabMainFunctions.SelectedIndex, SystemColors.Window, SystemColors.Control)
        Using backgroundBrush As New SolidBrush(background)
            e.Graphics.FillRectangle(backgroundBrush, tabArea)
        End Using

        ' DrawMode.OwnerDrawFixed also replaces the default text drawing - disabled tabs get grey text

        Dim textColor = If(page.Enabled, SystemColors.ControlText, Color.Silver)
        Dim flags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
        TextRenderer.DrawText(e.Graphics, page.Text, Me.tabMainFunctions.Font, tabArea, textColor, flags)
    End Sub

    Private Sub InitializeProject()
        ' Settings are loaded before UpdateProjectAccess and RefreshProjectList, which both read
        ' _settings.ProjectRoot.
        _settings = AppSettings.Load()
        txtRootFolder.Text = _settings.ProjectRoot

        txtProjectName.Text = ""
        UpdateProjectAccess()
        UpdateTitle()
        ' Show the projects available in the root folder
        RefreshProjectList()
    End Sub

    ' File > Open project: pick an existing project folder (the folder that contains
    ' configuration.json). Confirms saving before the current project is replaced.
    Private Sub OpenProject_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click
        Try
            Dim folder = BrowseForFolder("Choose the main folder of the project (the folder that contains configuration.json)",
                                         txtRootFolder.Text.Trim(), False)
            ' The folder is chosen before asking about unsaved changes, so cancelling the browse
            ' never triggers a save prompt.
            If folder.Length = 0 Then Return
            If Not ConfirmSaveProject() Then Return
            ' Exceptions from ProjectStore.Open end in the message below; the current project
            ' stays as it is.
            SetCurrentProject(ProjectStore.Open(folder))
        Catch ex As Exception
            MessageBox.Show(Me, "The project could not be opened:" & vbCrLf & vbCrLf & ex.Message, "Open project",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' File > Save Project and the Save button: save the current project's settings to its configuration.json.
    Private Sub SaveProject_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click, btnSaveConfiguration.Click
        SaveProject()
    End Sub

    ' Save Project As: save the current project under a new name in the current root folder
    ' and make it the current project.
    Private Sub SaveAs_Click(sender As Object, e As EventArgs) Handles btnSaveAs.Click
        Dim root = txtRootFolder.Text.Trim()
        If root.Length = 0 Then
            MessageBox.Show(Me, "Enter a root folder first (double-click the box to browse).", "Save project as",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim projectName = txtProjectName.Text.Trim()
        ' projectName is passed both as the default (copied at the call) and as the ByRef result;
        ' a cancel returns before the name is used.
        If Not PromptForText("Save project as", "New project name (saved in the current root folder):",
                             projectName, projectName) Then Return
        projectName = projectName.Trim()
        Dim issue As String = ProjectStore.ValidateName(projectName)
        If issue.Length > 0 Then
            MessageBox.Show(Me, issue, "Save project as", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        SaveProjectTo(root, projectName)
    End Sub

#Region "Project file details under Project"

    Private Sub btnDescription_Click(sender As Object, e As EventArgs) Handles btnDescription.Click
        If _project Is Nothing Then Return
        Using frm As New frmDescription()
            frm.DescriptionText = _project.Config.Description
            If frm.ShowDialog(Me) = DialogResult.OK Then
                _project.Config.Description = frm.DescriptionText
                ' Written to the project file at once, without Save Project; the dirty flag is
                ' left as it is.
                _project.Save()
            End If
        End Using
    End Sub

    Private Sub ExitProgram_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub HelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem.Click
        Using frm As New HelpForm()
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Using frm As New AboutForm()
            frm.ShowDialog(Me)
        End Using
    End Sub


    Private Sub ChooseProjectRootToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChooseProjectRootToolStripMenuItem.Click, txtRootFolder.DoubleClick, btnPickRoot.Click, btnBrowseRoot.Click
        ' The saved root is preferred; the text box is only a fallback when no root is stored yet.
        Dim startFolder = If(_settings.ProjectRoot.Length > 0, _settings.ProjectRoot, txtRootFolder.Text.Trim())
        Dim folder = BrowseForFolder("Choose the root folder that contains your project folders", startFolder, True)
        If folder.Length = 0 Then Return

        _settings.ProjectRoot = folder
        ' Saved at once, so the root is remembered even if no project is saved afterwards.
        _settings.Save()
        txtRootFolder.Text = folder
        UpdateProjectAccess()
        RefreshProjectList()
    End Sub

#End Region

#Region "4th order Laplacian value"

    Private Sub lblInfo_Click(sender As Object, e As EventArgs) Handles lblInfo.Click
        MessageBox.Show(Me,
"The standard 3rd order Laplacian processing inherently leads to large dispersion, meaning that longer wavelengths propagate faster through the medium. Choosing 4th order processing (including sub-step sampling) reduces this effect significantly. However, processing is somewhat slower. Another effect of 4th order processing is that it requires a different propagation speed (c). The value can be specified per project and set in the File menu. For 4th order processing choose 1.00 for c. For standard processing, this value can be quite a bit different. For example, with standard processing for waves with a frequency of 100, c = 0.56, leading in this case to a wavelength of only 9 pixels (instead of 15). Because of the dispersion present in standard processing, the exact value of c is strongly dependent on the frequency. (lower frequencies -> higher c value; higher frequencies -> lower c value).", "4th order Laplacian and wave speed (c)",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub SetCValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetCValueToolStripMenuItem.Click
        Dim newValue As Double
        ' Needs _simulation to be set; the dialog shows its current c.
        If Not PromptForCValue(_simulation.WaveSpeedC, newValue) Then Return

        ' Only a real change marks the project dirty; the wavelength label is refreshed either
        ' way.
        If newValue <> _simulation.WaveSpeedC Then
            _simulation.WaveSpeedC = newValue
            MarkProjectChanged()
        End If
        UpdateLambdaLabel()
    End Sub

    ' Small modal single value dialog, without a Designer form
    Private Function PromptForCValue(current As Double, ByRef result As Double) As Boolean
        Using dlg As New Form()
            dlg.Text = "Set c-value"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(340, 116)

            Dim info As New Label()
            info.Text = "Wave propagation speed c (in pixels per step)" & vbCrLf &
                        "(lambda = c / frequency)." & vbCrLf &
                        "Only used to estimate a source's wavelength in screen pixels"
            info.SetBounds(12, 10, 316, 44)

            Dim box As New NumericUpDown()
            box.DecimalPlaces = 3
            box.Minimum = 0.001D
            box.Maximum = 1000000D
            box.Increment = 0.1D
            box.SetBounds(12, 60, 110, 22)
            ' Clamp the (possibly imported) value into the allowed range
            Dim shown As Double = Math.Max(CDbl(box.Minimum), Math.Min(CDbl(box.Maximum), current))
            box.Value = CDec(shown)

            Dim ok As New Button()
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            ok.SetBounds(152, 80, 84, 26)
            Dim cancel As New Button()
            cancel.Text = "Cancel"
            cancel.DialogResult = DialogResult.Cancel
            cancel.SetBounds(244, 80, 84, 26)

            dlg.Controls.AddRange({info, box, ok, cancel})
            dlg.AcceptButton = ok
            dlg.CancelButton = cancel

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' The box has three decimals, so c is returned with at most three decimals.
                result = CDbl(box.Value)
                Return True
            End If
        End Using
        ' The ByRef result is assigned on every path; on cancel it keeps the current value.
        result = current
        Return False
    End Function

#End Region

    ' Small modal text prompt, like PromptForCValue. Returns False if cancelled.
    Private Function PromptForText(title As String, prompt As String, defaultValue As String, ByRef result As String) As Boolean
        Using dlg As New Form()
            dlg.Text = title
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.ClientSize = New Size(340, 110)

            Dim info As New Label()
            info.Text = prompt
            info.SetBounds(12, 10, 316, 20)

            Dim box As New TextBox()
            box.SetBounds(12, 34, 316, 22)
            box.Text = defaultValue
            ' Selecting the default text makes typing replace it.
            box.SelectAll()

            Dim ok As New Button()
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            ok.SetBounds(152, 68, 84, 26)
            Dim cancel As New Button()
            cancel.Text = "Cancel"
            cancel.DialogResult = DialogResult.Cancel
            cancel.SetBounds(244, 68, 84, 26)

            dlg.Controls.AddRange({info, box, ok, cancel})
            dlg.AcceptButton = ok
            dlg.CancelButton = cancel
            ' The text box has the focus when the dialog opens; Enter triggers OK through
            ' AcceptButton.
            dlg.ActiveControl = box

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                result = box.Text
                Return True
            End If
        End Using
        ' On cancel the ByRef result gets the default back, so callers always see a defined
        ' string.
        result = defaultValue
        Return False
    End Function

    ' ----- "Save Project" -----

    ' "Save Project" saves the current settings under the name in txtProjectName, in the
    ' root folder in txtRootFolder. Returns False if nothing was saved.
    Private Function SaveProject() As Boolean
        ' Set up variables
        Dim root As String = txtRootFolder.Text.Trim()
        Dim projectName As String = txtProjectName.Text.Trim()
        ' Check that the name and project root folder are set up
        If root.Length = 0 Then
            MessageBox.Show(Me, "Enter a root folder first (double-click the box to browse).", "Save project",
                           MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtRootFolder.Focus()
            Return False 'Failure to save
        End If
        Dim nameIssue As String = ProjectStore.ValidateName(projectName)
        If nameIssue.Length > 0 Then
            MessageBox.Show(Me, nameIssue, "Save project", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtProjectName.Focus()
            Return False 'Failure to save
        End If
        ' Call the function that saves the project
        Return SaveProjectTo(root, projectName)
    End Function

    ' Saves the current project's settings into the project folder under the given root
    ' folder, with the given name of the project - creating or overwriting the project folder
    ' there as needed. Used by SaveProject and SaveAs_Click. Returns success; overwriting another
    ' project and creating a missing root folder require confirmation.
    Private Function SaveProjectTo(root As String, projectName As String) As Boolean
        Try
            Dim rootDir As String = ProjectStore.NormalizeFolder(root)
            Dim folder As String = Path.Combine(rootDir, projectName)

            ' Is the current project the one that is saved?
            Dim previous As Project = _project
            Dim target As Project
            ' Saving under the current project's own folder overwrites it without asking; only
            ' another existing project needs confirmation.
            If previous IsNot Nothing AndAlso String.Equals(folder, previous.FolderPath, StringComparison.OrdinalIgnoreCase) Then
                target = previous 'overwrite current project
            ElseIf ProjectStore.IsProjectFolder(folder) Then 'Another project already exists:
                If MessageBox.Show(Me,
                        "A project named '" & projectName & "' already exists in the root folder" & vbCrLf & rootDir & vbCrLf & vbCrLf &
                        "Overwrite its configuration with the current settings?",
                        "Save project", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                    Return False
                End If
                ' The existing project is opened, and the settings written below replace those in
                ' its configuration.
                target = ProjectStore.Open(folder)
            Else ' New project:
                If Not Directory.Exists(rootDir) Then 'The root folder does not exist
                    ' Declining returns before ProjectStore.Create, so nothing is created.
                    If MessageBox.Show(Me, "The root folder does not exist:" & vbCrLf & rootDir & vbCrLf & vbCrLf & "Create it?",
                         "Save project", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False
                End If
                target = ProjectStore.Create(rootDir, projectName)
            End If


            ' Must run before _scene.ToConfig, so that the stored image path written into the
            ' target's configuration is already relative to the target folder and not to the
            ' previous one.
            PrepareSceneImageFor(target, previous) ' bring any new background image into the target project folder
            _scene.ToConfig(target.Config)
            _simulation.ToConfig(target.Config)
            ProbeSettings.ListToConfig(_probes, target.Config)
            SourceSettings.ListToConfig(_sources, target.Config)
            target.Save()
            ' Reloads all controls from target.Config and clears the dirty flag, so the form shows
            ' exactly what was saved.
            SetCurrentProject(target)
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, "The project could not be saved:" & vbCrLf & vbCrLf & ex.Message, "Save project",
                           MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ' _scene.ImageFile is stored relative to the previous project folder. If the background
    ' image lies outside the target project folder, it is copied into the target's scene image
    ' folder, and _scene.ImageFile is updated to the new project's folder accordingly.
    Private Sub PrepareSceneImageFor(target As Project, previous As Project)
        ' Nothing to move when there is no background image, or when saving over the same project
        ' object, whose folder the stored path already refers to.
        If _scene.ImageFile.Length = 0 OrElse ReferenceEquals(target, previous) Then Return
        Dim fromFolder As String = If(previous Is Nothing, "", previous.FolderPath)
        Dim full As String = SceneSettings.ToFullPath(fromFolder, _scene.ImageFile)
        ' A missing file is not copied; only its stored path is re-expressed relative to the
        ' target folder.
        If File.Exists(full) AndAlso Not IsInsideFolder(full, target.FolderPath) Then
            full = CopyIntoSceneImageFolder(target, full)
        End If
        _scene.ImageFile = SceneSettings.ToStoredPath(target.FolderPath, full)
    End Sub

    ' True if fullPath is located in folder or in one of its sub-folders
    Private Shared Function IsInsideFolder(fullPath As String, folder As String) As Boolean
        If String.IsNullOrEmpty(folder) Then Return False
        ' The separator is appended before comparing so that a sibling folder with a longer name
        ' does not count: "C:\Proj" becomes "C:\Proj\", which "C:\Project2\a.png" does not start
        ' with.
        Dim prefix = folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(fullPath).StartsWith(Path.GetFullPath(prefix), StringComparison.OrdinalIgnoreCase)
    End Function

    ' Copies the file into the project's scene image folder; returns the path of the copy
    Private Shared Function CopyIntoSceneImageFolder(project As Project, fullPath As String) As String
        Directory.CreateDirectory(project.SceneImageFolder)
        Dim fileName = Path.GetFileName(fullPath)
        Dim dest = Path.Combine(project.SceneImageFolder, fileName)
        Dim number = 2
        ' A file of the same name and the same length is taken to be the same image and reused; a
        ' different length moves on to "name (2).ext", then "name (3).ext", until a free or
        ' same-length name is found.
        Do While File.Exists(dest) AndAlso New FileInfo(dest).Length <> New FileInfo(fullPath).Length
            ' Another file with this name is already there and has a different length, save it with a sequence number
            dest = Path.Combine(project.SceneImageFolder, Path.GetFileNameWithoutExtension(fileName) & " (" &
                                                          number.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")" & Path.GetExtension(fileName))
            number += 1
        Loop
        ' File.Copy is called without overwrite, so it only runs when the loop ended on a free
        ' name.
        If Not File.Exists(dest) Then File.Copy(fullPath, dest)
        Return dest
    End Function

    ' "There are unsaved changes in the current project - save them first?" (if nothing is open
    ' or there are no changes, just go on). Returns False when the user cancels.
    Private Function ConfirmSaveProject() As Boolean
        If _project Is Nothing OrElse Not _projectDirty Then Return True
        Select Case MessageBox.Show(Me, "There are unsaved changes in the project '" & _project.Name & "'. Save them first?",
                                    "Unsaved changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            ' The result of the save is returned, so a failed save also stops the caller (closing,
            ' opening another project).
            Case DialogResult.Yes : Return SaveProject()
            Case DialogResult.No : Return True
            Case Else : Return False
        End Select
    End Function

    ' No project at all: reset the settings to their defaults and clear the project name.
    ' A name is then typed into the project name box and saved with Save project.
    Private Sub StartNewProject()
        ' With no project the settings start from defaults, except the values the controls already
        ' show, which are kept.
        _project = Nothing
        _scene = New SceneSettings()
        _scene.DampingEdgeEnabled = chkDampingEdge.Checked
        _scene.UseObjectSources = chkUseObjectSources.Checked
        ReplaceSceneImage(Nothing)
        txtProjectName.Text = ""
        ShowSceneInControls()

        _simulation = New SimulationSettings()
        _simulation.Steps = CInt(numSimulationSteps.Value)
        _simulation.TimeDecayFactor = CDbl(numTimeDecayFactor.Value)
        ShowSimulationInControls()

        ResetProbes()

        ResetSources()

        _fieldVideoFile = ""
        _intensityVideoFile = ""
        UpdateVideoButtons()

        ' A fresh, empty project has nothing to save.
        _projectDirty = False
        UpdateTitle()
        txtProjectName.Focus()
    End Sub

    ' Project to work on: show (open or saved) its settings; unsaved changes - if any - must
    ' already have been resolved (ConfirmSaveProject)
    Private Sub SetCurrentProject(opened As Project)
        ' Computed before _project is replaced; opened must not be Nothing. Folder paths are
        ' compared as text, ignoring case.
        Dim switched As Boolean = _project Is Nothing OrElse
                                  Not String.Equals(_project.FolderPath, opened.FolderPath, StringComparison.OrdinalIgnoreCase)
        _project = opened
        txtRootFolder.Text = opened.RootFolder
        txtProjectName.Text = opened.Name
        UpdateProjectAccess()
        ' Written to the settings file on every switch, including each save.
        _settings.LastRootFolder = opened.RootFolder
        _settings.LastProjectName = opened.Name
        _settings.Save()

        'If project has been switched then delete the preview
        If switched Then
            ClearPreviewImage(_picSource)
            ClearPreviewImage(_picProbe)
        End If

        LoadSceneFromProject()
        _simulation = SimulationSettings.FromConfig(_project.Config)
        ShowSimulationInControls()
        LoadProbesFromProject()
        LoadSourcesFromProject()

        ' Cleared only after every Load/Show call above, because those calls fill controls whose
        ' change handlers may run.
        _projectDirty = False
        UpdateTitle()
        RefreshProjectList()
    End Sub


    Private Sub ClearPreviewImage(pic As PictureBox)
        If pic Is Nothing OrElse pic.Image Is Nothing Then Return
        ' The image is detached before Dispose, so the PictureBox never paints a disposed image.
        Dim old As Image = pic.Image
        pic.Image = Nothing
        old.Dispose()
        pic.Invalidate()
    End Sub

    ' Any change to the project's settings marks them as unsaved
    Private Sub MarkProjectChanged()
        ' Filling the controls from loaded settings fires their change events; while any loading
        ' flag is set those events are not user edits and must not mark the project dirty.
        If _loadingScene OrElse _loadingSim OrElse _loadingProbe OrElse _loadingSource Then Return
        _projectDirty = True
        UpdateTitle()
    End Sub

    ' The title shows the open project's name (or a neutral label) and, after an asterisk, whether it has unsaved changes
    Private Sub UpdateTitle()
        Dim project As String = If(_project Is Nothing, "(new project)", _project.Name)
        ' Example: project "Demo" with unsaved changes and status "S" gives "2D wave simulation -
        ' Demo *   |   S".
        Me.Text = "2D wave simulation - " & project & If(_projectDirty, " *", "") &
            If(_simStatus.Length > 0, "   |   " & _simStatus, "")
    End Sub

    ' Open-folder dialog; returns "" if cancelled
    Private Function BrowseForFolder(description As String, startFolder As String, allowNewFolder As Boolean) As String
        Using dlg As New FolderBrowserDialog()
            dlg.Description = description
            dlg.ShowNewFolderButton = allowNewFolder
            ' SelectedPath is only set when the folder exists; otherwise the dialog opens at its
            ' default location.
            If Directory.Exists(startFolder) Then dlg.SelectedPath = startFolder
            If dlg.ShowDialog(Me) = DialogResult.OK Then Return dlg.SelectedPath
        End Using
        Return ""
    End Function

    Private Function BuildProjectEntries() As List(Of ProjectListEntry)
        Dim entries As New List(Of ProjectListEntry)
        For Each name As String In ProjectStore.ListProjects(_settings.ProjectRoot)
            Dim folder = ProjectStore.FolderPathFor(_settings.ProjectRoot, name)
            ' Use the configuration file's date if it exists, otherwise the folder's
            Dim configFile = Path.Combine(folder, ProjectStore.ConfigFileName)
            ' A project folder without configuration.json is dated by the folder itself.
            Dim lastModified = If(File.Exists(configFile),
                                  File.GetLastWriteTime(configFile), Directory.GetLastWriteTime(folder))
            entries.Add(New ProjectListEntry(name, lastModified))
        Next
        Return entries
    End Function

    ' Sorts the project entries by name (column 0) or by date (any other column)
    Private Sub SortProjectEntries(entries As List(Of ProjectListEntry), sortColumn As Integer, ascending As Boolean)
        ' Column 0 sorts by name, ignoring case; any other column sorts by date.
        If sortColumn = 0 Then
            entries.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
        Else
            entries.Sort(Function(a, b) Date.Compare(a.LastModified, b.LastModified))
        End If
        ' Descending order is the ascending sort reversed.
        If Not ascending Then entries.Reverse()
    End Sub

#End Region

End Class
