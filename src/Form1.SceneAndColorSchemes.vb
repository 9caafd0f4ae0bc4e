Option Strict On
Imports System.IO
Imports System.Drawing.Imaging


Partial Public Class Form1
    Inherits Form
#Region "Subroutines and functions for dealing with Scene control elements (buttons and text boxes)"


    Private Sub btnLoadSceneImage_Click(sender As Object, e As EventArgs) Handles btnLoadSceneImage.Click
        'choose the folder where the scene image is stored
        Dim startFolder As String = If(_project Is Nothing, "", _project.FolderPath)
        'We will need to verify file location if we have an open project

        'Display a file open dialog to choose the scene image file
        Using ofd As New OpenFileDialog()
            ofd.Title = "Choose the scene image"
            ofd.Filter = "Images (*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.tif;*.tiff;*.gif|All files (*.*)|*.*"
            ' If we have an open project we start in the folder used on loading images
            If _project IsNot Nothing Then
                If Directory.Exists(_project.SceneImageFolder) Then
                    ofd.InitialDirectory = _project.SceneImageFolder
                Else
                    ofd.InitialDirectory = _project.FolderPath
                End If
            End If

            ' Cancelling returns before any scene setting changes.
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Check that file has been successfully loaded and is not corrupt etc
            Dim img As Bitmap = Nothing
            Try
                ' If the file can't be read, the current scene image is kept, since
                ' ReplaceSceneImage is not reached.
                img = LoadImageCopy(ofd.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, "The file could not be read as an image:" & vbCrLf & vbCrLf & ex.Message,
                                "Scene image", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End Try
            ' Replace scene control image with new image. The mode is the image mode first, so
            ' ReplaceSceneImage computes its edges ("Load external..." may start from a user
            ' defined scene).
            _scene.UseImage = True
            ReplaceSceneImage(img)

            'If we have an open project we copy the scene file into the project if it is not already in the project folder.
            Dim storedFile As String = ofd.FileName
            ' Files already inside the project folder are used where they are, without being
            ' copied.
            If _project IsNot Nothing AndAlso Not IsInsideFolder(storedFile, _project.FolderPath) Then
                storedFile = CopyIntoSceneImageFolder(_project, ofd.FileName)
            End If
            'Save project scene settings to record the new image.
            _scene.ImageFile = SceneSettings.ToStoredPath(startFolder, storedFile)
        End Using
        'All of this is to enable the calls in ReplaceSceneImage to update the radio buttons etc to the correct values.
        _loadingScene = True
        Try
            radUseSceneImage.Checked = True
        Finally
            _loadingScene = False
        End Try
        UpdateSceneControlState()
        UpdateScenePreview()
        ShowDampingValidity()
        MarkProjectChanged()
    End Sub
    ''' <summary>
    ''' Both size boxes share this handler. ReferenceEquals picks the width or the height.
    ''' </summary>
    Private Sub CanvasSize_TextChanged(sender As Object, e As EventArgs) _
         Handles txtXSize.TextChanged, txtYsize.TextChanged
        'The Scene Canvas size (Height and Width) will be changed.
        If _loadingScene Then Return
        Dim box = CType(sender, TextBox)
        Dim value As Integer
        ' An out-of-range or non-integer entry leaves the stored size unchanged and the text shown
        ' in red.
        If TryParseInt(box.Text, SceneSettings.MinCanvasSize, SceneSettings.MaxCanvasSize, value) Then
            'if we have a valid integer we store it in the appropriate variable and remove any error tips
            'set to the width or height variable depending on which text box makes thecall.
            box.ForeColor = SystemColors.WindowText
            _sceneTip.Hide(box)
            If ReferenceEquals(box, txtXSize) Then _scene.UserWidth = value _
            Else _scene.UserHeight = value
            UpdateScenePreview()
            ShowDampingValidity()
            MarkProjectChanged()
        Else
            'Put up a tooltop to tell the user to eneter something sensible.
            box.ForeColor = Color.Red
            ' The tip shows just below the box for 3 seconds.
            _sceneTip.Show("Enter a whole number of pixels from " & SceneSettings.MinCanvasSize.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                           " to " & SceneSettings.MaxCanvasSize.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".",
                           box, 0, box.Height + 2, 3000)
        End If
    End Sub
    Private Sub chkDampingEdge_CheckedChanged(sender As Object, e As EventArgs) Handles chkDampingEdge.CheckedChanged
        'The damping edge checkbox need to be checked...update the UI state so that the Damping size variable will be displayed.
        If _loadingScene Then Return
        _scene.DampingEdgeEnabled = chkDampingEdge.Checked
        UpdateSceneControlState() ' enables / disables the damping-size box
        MarkProjectChanged()
    End Sub
    Private Sub DampingSize_TextChanged(sender As Object, e As EventArgs) Handles txtDampingEdgeSize.TextChanged
        'The size of the damping edge may be adjusted up and down. This changes the number of pixels but if is way to small the pulie overruns the edge.
        'If it is too big then it will infringe on the volume.
        If _loadingScene Then Return
        Dim value As Integer
        ' DampingProblem returns an empty string when the value is acceptable.
        Dim problem = DampingProblem(txtDampingEdgeSize.Text, value)
        If problem.Length = 0 Then
            'No problem, store the number of pixels and display no error (asumng we have enough pixels for the damping pulse)
            _scene.DampingEdgeSize = value
            txtDampingEdgeSize.ForeColor = SystemColors.WindowText
            _sceneTip.Hide(txtDampingEdgeSize)
            MarkProjectChanged()
        Else
            'Problem! the value is not acceptable, alert the user, using a small information box

            txtDampingEdgeSize.ForeColor = Color.Red
            _sceneTip.Show(problem, txtDampingEdgeSize, 0, txtDampingEdgeSize.Height + 2, 3000)
        End If
    End Sub
    Private Sub SceneText_Leave(sender As Object, e As EventArgs) _
                               Handles txtXSize.Leave, txtYsize.Leave, txtDampingEdgeSize.Leave
        'If we have entered something which can't be interpreted however we tried to, then when we take the focus away from the text box  just put back the old value.
        'The error Handling (displaying small information box) should already have alerted the user to the problem.

        Dim box = CType(sender, TextBox)
        _sceneTip.Hide(box)
        ' Writing Text would raise TextChanged again, so the flag suppresses that. Every box is
        ' rewritten from the stored value, valid or not. For example "0100" was stored as 100 and
        ' is shown back as "100", and an invalid entry goes back to the last accepted value.
        _loadingScene = True
        Try
            If ReferenceEquals(box, txtXSize) Then
                box.Text = _scene.UserWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ElseIf ReferenceEquals(box, txtYsize) Then
                box.Text = _scene.UserHeight.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                box.Text = _scene.DampingEdgeSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            box.ForeColor = SystemColors.WindowText
        Finally
            _loadingScene = False
        End Try
        ShowDampingValidity()
    End Sub
    Private Sub chkUseImageSources_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseImageSources.CheckedChanged
        'Check or Uncheck the use image sources as sources of waves - the check box must have triggered this.
        If _loadingScene Then Return
        _scene.UseSources = chkUseImageSources.Checked
        UpdateSceneControlState()
        MarkProjectChanged()
    End Sub
    Private Sub chkUseObjectSources_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseObjectSources.CheckedChanged
        'Check or Uncheck the use object sources as sources of waves - the check box must have triggered this.
        If _loadingScene Then Return
        _scene.UseObjectSources = chkUseObjectSources.Checked
        MarkProjectChanged()
    End Sub
    Private Sub ImageSourceScale_ValueChanged(sender As Object, e As EventArgs) Handles numScaleImageSource.ValueChanged
        'numScaleImageSource value has been changed.
        If _loadingScene Then Return
        _scene.ImageSourceScale = Convert.ToDouble(numScaleImageSource.Value)
        MarkProjectChanged()
    End Sub
    Private Sub RefractiveIndex_ValueChanged(sender As Object, e As EventArgs) Handles numRefractiveIndex.ValueChanged
        'numRefractiveIndex value has been changed.
        If _loadingScene Then Return
        _scene.BackgroundRefractiveIndex = Convert.ToDouble(numRefractiveIndex.Value)
        MarkProjectChanged()

    End Sub
    ''' <summary>
    ''' Keeps a value within the control's limits. For example, with limits 1 to 3, a value of 5.2
    ''' becomes 3.
    ''' </summary>
    Private Shared Function ClampToRange(box As NumericUpDown, value As Double) As Decimal
        'Ensure that the value is kept within the range of the Upper abd Lower limits - it Should be fine but justin case.
        Return If(value < CDbl(box.Minimum), box.Minimum,
                            If(value > CDbl(box.Maximum), box.Maximum, CDec(value)))
    End Function
#End Region


#Region "Subroutines and functions for dealing with Source List control elements (buttons)"
    Private Sub btnEditObjectSourceList_Click(sender As Object, e As EventArgs) Handles btnEditObjectSourceList.Click
        'Bring up the Source List Tabe (rather than the Object List page)
        tabMainFunctions.SelectedTab = tabSourceList
    End Sub
#End Region

#Region "Subroutines and functions for dealing with Color Scheme control elements (buttons and text boxes)"
    Private Sub btbChooseFFolder_Click(sender As Object, e As EventArgs) Handles btbChooseFFolder.Click
        'Get the folder storing the color scheme files (.json) and pass this to the loadSchemeList routine.
        Using fbd As New FolderBrowserDialog()
            fbd.Description = "Choose the folder that contains the color scheme (.json) files"
            If Directory.Exists(txtSchemeFolder.Text) Then fbd.SelectedPath = txtSchemeFolder.Text
            If fbd.ShowDialog(Me) = DialogResult.OK Then
                txtSchemeFolder.Text = fbd.SelectedPath
                LoadSchemeList()
            End If
        End Using
    End Sub
    Private Sub txtSchemeFolder_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSchemeFolder.KeyDown
        'Reload the color scheme list from the typed folder when Enter is pressed.
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops the Enter key press from going on to the text box.
            e.SuppressKeyPress = True
            LoadSchemeList()
        End If
    End Sub
    Private Sub LoadSchemeList()

        'Load the Color Scheme files and display th eavailable schemes on the list in the Dispaly Tab > Background Tab
        ' used by:
        '       txtSchemeFolder_KeyDown
        '       ListView1_ColumnClick
        '       btbChooseFFolder_Click
        '       btnDeleteColorScheme_Click
        '       btnRenameColorScheme_Click
        '       ReloadListAfterSave

        'refusal to load if the entered directory does not exist.
        Dim folder = txtSchemeFolder.Text.Trim()
        ' A missing folder leaves the current list and thumbnails unchanged.
        If Not Directory.Exists(folder) Then
            MessageBox.Show(Me, "The folder '" & folder & "' does not exist.", "Color schemes",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' Find and Load all of the scheme files in the folder.
        ' Any failed file imports (errors for any reason in a gicen file etc) are displayed to the user in a an error message box.
        Dim problems As New List(Of String)()
        _schemes = ColorSchemeStore.LoadFolder(folder, problems)
        ' Sorting happens before the items are built, so the list order is the sort order.
        SortSchemes(_schemes, _schemeSortColumn, _schemeSortAscending)

        'BeginUpdate() and EndUpdate() are used to flicker free reloads.
        ListView1.BeginUpdate()
        Try
            'Clear all the lists and thumnail arrays. Everything will be reloaded as we are changing the order of the list.
            ListView1.Items.Clear()
            _thumbs.Images.Clear()
            ' The bitmaps are disposed only after the list view and image list no longer show
            ' them.
            For Each old In _thumbBitmaps : old.Dispose() : Next
            _thumbBitmaps.Clear()

            'Load the files (and the order by which they will be sorted)
            For Each scheme In _schemes
                Dim thumb = MakeThumbnail(scheme)
                _thumbBitmaps.Add(thumb) : _thumbs.Images.Add(thumb)
                ' Thumbnails and items are added together, so the item's image index is the
                ' thumbnail just added.
                Dim item As New ListViewItem(scheme.Name, _thumbs.Images.Count - 1)
                item.SubItems.Add(If(scheme.HasStops, "9-stop", "table"))
                item.SubItems.Add(If(String.IsNullOrEmpty(scheme.SchemeType), "-", scheme.SchemeType))
                ' The Tag holds the scheme object from _schemes itself. Rename therefore changes
                ' the listed instance.
                item.Tag = scheme
                ListView1.Items.Add(item)
            Next
        Finally
            ListView1.EndUpdate()
        End Try
        UpdateSchemeListSortHeaders()

        If problems.Count > 0 Then
            'Ghow a very brief summary of failed file loads - that should not happen for standard files.
            Dim shown = Math.Min(problems.Count, 8)
            Dim detail = String.Join(vbCrLf, problems.GetRange(0, shown))
            If problems.Count > shown Then detail &= vbCrLf & "... and " & (problems.Count - shown).ToString() & " more"
            MessageBox.Show(Me, "Some files could not be read as color schemes:" & vbCrLf & vbCrLf & detail,
                            "Color schemes", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        RefreshSchemeCombos()
        ' Rebuilding the list drops the selection, so the preview is cleared to match.
        _previewScheme = Nothing
        RefreshEditorState()
    End Sub
    Private Sub SortSchemes(schemes As List(Of ColorScheme), sortColumn As Integer, ascending As Boolean)
        ' Sorts the list by Type or Name alphabetically
        If sortColumn = 0 Then
            ' List.Sort is not stable, so names that are equal ignoring case can come out in
            ' either order.
            schemes.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))
        Else
            schemes.Sort(Function(a, b)
                             ' A scheme with no type sorts before any typed scheme when ascending.
                             ' These are the ones shown as "-".
                             Dim first As Integer = String.Compare(a.SchemeType, b.SchemeType, StringComparison.OrdinalIgnoreCase)
                             If first <> 0 Then Return first
                             Return String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
                         End Function)
        End If

        'Reverses the list order for a descending sort.
        If Not ascending Then schemes.Reverse()
    End Sub
    Private Sub ListView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListView1.ColumnClick
        'Sort the list alphabetically by Name of Type
        If e.Column <> 0 AndAlso e.Column <> 2 Then Return 'Only sort by name or type
        If e.Column = _schemeSortColumn Then
            'If we are already sorted by this column reverse the order
            _schemeSortAscending = Not _schemeSortAscending
        Else
            'First change of sort in scheme list
            _schemeSortColumn = e.Column
            ' A newly chosen sort column always starts ascending.
            _schemeSortAscending = True
        End If
        'Re-sort the list and redisplay
        LoadSchemeList()

    End Sub
    Private Sub UpdateSchemeListSortHeaders()
        ' Find whether we need to display the arrows to indicate sorted list order.
        If ListView1.Columns.Count < 3 Then Return
        Dim arrow = If(_schemeSortAscending, " ^", " v")
        ListView1.Columns(0).Text = "Scheme" & If(_schemeSortColumn = 0, arrow, "")
        ListView1.Columns(2).Text = "Type" & If(_schemeSortColumn = 2, arrow, "")
    End Sub
    Private Sub ListView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListView1.SelectedIndexChanged
        'Code runs when a [Color Scheme] item is selected in the list box. The selected scheme is shown as a preview
        ' in the Colour Scheme Editor window
        If ListView1.SelectedItems.Count = 0 Then
            _previewScheme = Nothing
        Else
            _previewScheme = CType(ListView1.SelectedItems(0).Tag, ColorScheme)
        End If
        RefreshEditorState()
    End Sub
    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        'Load the double - clicked scheme like "Load" (see btnLoadScheme_Click).
        LoadPreviewedScheme()
    End Sub
    Private Sub btnLoadScheme_Click(sender As Object, e As EventArgs) Handles btnLoadScheme.Click
        'Load the Selected color scheme into the Color Scheme Editor
        If _previewScheme Is Nothing Then
            MessageBox.Show(Me, "Select a scheme in the list first.", "Load scheme", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        LoadPreviewedScheme()
    End Sub
    Private Sub ListView1_KeyDown(sender As Object, e As KeyEventArgs) Handles ListView1.KeyDown
        ' The current selected item is deselected if the ESC key is pressed. This will result in the Current Color Scheme
        ' being the displayed Color Scheme
        If e.KeyCode = Keys.Escape Then
            ' SelectedIndexChanged clears the preview and refreshes the editor.
            ListView1.SelectedItems.Clear() ' deselect -> _previewScheme = Nothing
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Returns False when nothing is previewed or the user keeps the unsaved changes.
    ''' </summary>
    Private Function LoadPreviewedScheme() As Boolean
        'checks there that it is not trying to load an empty scheme and that unsaved changes may be discarded
        If _previewScheme Is Nothing Then Return False
        ' This is asked before anything is replaced. Declining keeps the current scheme, its edits
        ' and the preview.
        If Not ConfirmDiscardChanges() Then Return False
        Dim scheme = _previewScheme
        ' Editing works on a clone, so the listed scheme stays unchanged until it is saved.
        ' FilePath is set so that Save writes back to the same file.
        _current = scheme.Clone(scheme.Name)
        _current.FilePath = scheme.FilePath
        _dirty = False
        _selectedStop = -1
        ' Clearing the selection raises SelectedIndexChanged, which sets _previewScheme to
        ' Nothing. The editor then shows _current.
        ListView1.SelectedItems.Clear() ' deselect -> _previewScheme = Nothing
        RefreshEditorState()
        Return True
    End Function
    Private Function ConfirmDiscardChanges() As Boolean
        ' If there are unsaved changes then a box is raised to confirm.
        If Not _dirty Then Return True
        Dim answer = MessageBox.Show(Me, "The current color scheme '" & _current.Name & "' has unsaved changes. Discard them?",
                                     "Unsaved changes", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        Return answer = DialogResult.Yes
    End Function
    Private Sub StopButton_Click(sender As Object, e As EventArgs) _
        Handles btnColor1.Click, btnCOlor2.Click, btnColor3.Click, btnColor4.Click, btnColor5.Click,
                btnColor6.Click, btnColor7.Click, btnColor8.Click, btnColor9.Click
        'A colour stop button has been clicked: select that stop for editing in the Colour Scheme Editor
        Dim index = Array.IndexOf(_stopButtons, CType(sender, Button))
        'Ignore senders that are not one of the stop buttons.
        If index < 0 Then Return
        If _previewScheme IsNot Nothing Then
            ' A stop click during a preview first loads that scheme. If the user keeps the unsaved
            ' changes, nothing is edited.
            If Not LoadPreviewedScheme() Then Return ' don't clobber loaded scheme
        End If

        'No schemes avaiable so Stop editing and Return to user.
        If _current Is Nothing Then Return
        'If a scheme is being used but it is not a Stop Scheme then we will need to create one which will not destroy 
        ' the existing saved scheme file
        If Not _current.HasStops Then
            Dim answer As DialogResult = MessageBox.Show(Me,
                "The scheme '" & _current.Name & "' is a full table of 255 colors without 9 editable stops." & vbCrLf & vbCrLf &
                 "Editing it creates a smooth 9-stop approximation as a new, unsaved scheme (the original file stays unchanged). Continue?",
                "Edit scheme", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If answer <> DialogResult.Yes Then Return
            ' The 9-stop version exists only in memory, so it is marked dirty and the save buttons
            ' turn on.
            _current = _current.ToStopScheme(_current.Name & " (9-stop)")
            _dirty = True
        End If
        ' The Stop Button is loaded and the scheme picker updated to the stop selected.
        _selectedStop = index
        Dim color = _current.Stops(index)
        ' Setting both colors the same gives the picker its starting point for the stop being
        ' edited.
        _picker.OriginalColor = color
        _picker.SelectedColor = color
        RefreshEditorState()
    End Sub
    Private Sub Picker_ColorChanged(sender As Object, e As EventArgs)
        ' The Stop Scheme has been changed and so fed back to the Color Scheme Editor
        ' When a color is choosen from the Picker pane then the picker changes the scheme (only while editing a stop scheme).
        If _current Is Nothing OrElse Not _current.HasStops OrElse _selectedStop < 0 Then Return
        _current.SetStop(_selectedStop, _picker.SelectedColor)
        _dirty = True
        RefreshEditorState()
    End Sub
    Private Sub btnSaveCurrentScheme_Click(sender As Object, e As EventArgs) Handles btnSaveCurrentScheme.Click
        'Save the currently loaded scheme to replace an existing scheme (thumbanil). Saving the scheme triggers reloading the list so all are in order.
        If _current Is Nothing Then Return
        ' No file path covers a 9-stop approximation or a scheme whose file was deleted.
        If String.IsNullOrEmpty(_current.FilePath) Then
            SaveAsNew() ' a scheme without a file is saved as a new one
        Else
            Try
                ColorSchemeStore.Save(_current, _current.FilePath)
                ' _dirty is cleared only after Save succeeds. A failed save keeps the changes
                ' marked unsaved.
                _dirty = False
            Catch ex As Exception
                MessageBox.Show(Me, "The scheme could not be saved:" & vbCrLf & ex.Message, "Save scheme",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ReloadListAfterSave()
        End If
    End Sub
    Private Sub btnSaveAsColorScheme_Click(sender As Object, e As EventArgs) Handles btnSaveAsColorScheme.Click
        'Save the current color scheme under a new name
        SaveAsNew()
    End Sub
    Private Sub SaveAsNew()
        ' Ask for a name and save the current scheme as a new file in the scheme folder
        If _current Is Nothing Then Return
        Dim folder = txtSchemeFolder.Text.Trim()
        If Not Directory.Exists(folder) Then
            MessageBox.Show(Me, "Choose an existing scheme folder first.", "Save scheme", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' InputBox returns an empty string on Cancel, so both Cancel and a blank name stop here.
        Dim name = InputBox("Name for the new color scheme:", "Save as new scheme", _current.Name).Trim()
        If name.Length = 0 Then Return
        Dim schemePath = ColorSchemeStore.PathFor(folder, name)
        ' If the file already exists then ask the User whether the existing file should be overwritten with the new file.
        If File.Exists(schemePath) Then
            Dim answer = MessageBox.Show(Me, "A scheme file named '" & Path.GetFileName(schemePath) & "' already exists. Overwrite it?",
                                         "Save scheme", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If answer <> DialogResult.Yes Then Return
        End If
        Try
            ' Saving from a clone means a failed save leaves _current and its dirty flag as they
            ' were.
            Dim saved As ColorScheme = _current.Clone(name)
            ' A 9-stop scheme with no category is saved as "custom".
            If saved.HasStops AndAlso String.IsNullOrEmpty(saved.Category) Then saved.Category = "custom"
            ColorSchemeStore.Save(saved, schemePath)
            _current = saved ' now live on disk under the new name
            _dirty = False
        Catch ex As Exception
            MessageBox.Show(Me, "The scheme could not be saved:" & vbCrLf & ex.Message, "Save scheme", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ReloadListAfterSave()
    End Sub
    Private Sub ReloadListAfterSave()
        ' At any time we may save or rename or delete a file - we will reload a whole new list with the file changes included and correctly sorted.
        LoadSchemeList() ' listof schemes
    End Sub
    Private Sub btnRenameColorScheme_Click(sender As Object, e As EventArgs) Handles btnRenameColorScheme.Click


        If _previewScheme Is Nothing Then
            MessageBox.Show(Me, "Select a scheme in the list first.", "Rename color scheme",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim scheme = _previewScheme
        Dim oldName = scheme.Name
        Dim oldPath = scheme.FilePath

        Dim newName = oldName
        If Not PromptForText("Rename color scheme", "New name for '" & oldName & "':", oldName, newName) Then Return
        newName = newName.Trim()
        ' The name check is case-sensitive, so a change of case alone still goes ahead.
        If newName.Length = 0 OrElse newName = oldName Then Return

        ' A scheme with a file is renamed inside its own folder. Otherwise the folder in the text
        ' box is used.
        Dim folder = If(String.IsNullOrEmpty(oldPath), txtSchemeFolder.Text.Trim(), Path.GetDirectoryName(oldPath))
        Dim newPath = ColorSchemeStore.PathFor(folder, newName)

        ' Paths are compared ignoring case so that a case-only rename is not blocked by finding
        ' its own file.
        If Not String.Equals(newPath, oldPath, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(newPath) Then
            MessageBox.Show(Me, "A scheme file named '" & Path.GetFileName(newPath) & "' already exists.",
                            "Rename color scheme", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Try
            scheme.Name = newName
            ColorSchemeStore.Save(scheme, newPath)
            ' The old file is deleted only when the paths differ ignoring case. A case-only rename
            ' such as "ocean" to "Ocean" writes over the same file, so deleting it would lose the
            ' scheme. The new file is written before the old one is deleted, so a failed save
            ' leaves the old file in place.
            If Not String.IsNullOrEmpty(oldPath) AndAlso Not String.Equals(oldPath, newPath, StringComparison.OrdinalIgnoreCase) _
               AndAlso File.Exists(oldPath) Then File.Delete(oldPath)
            ' If the editor holds the renamed file, it follows the new path so later saves go
            ' there.
            If _current IsNot Nothing AndAlso Not String.IsNullOrEmpty(oldPath) _
               AndAlso String.Equals(_current.FilePath, oldPath, StringComparison.OrdinalIgnoreCase) Then
                _current.Name = newName
                _current.FilePath = newPath
            End If
        Catch ex As Exception
            ' Unless its new file was written, the scheme keeps the name its file still has.
            If scheme.FilePath <> newPath Then scheme.Name = oldName
            MessageBox.Show(Me, "The scheme could not be renamed:" & vbCrLf & ex.Message, "Rename color scheme",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        LoadSchemeList()
        ' The list was rebuilt, so the renamed scheme is found by name. Selecting it previews it
        ' again.
        SelectSchemeInList(newName)
        ToolStripStatusLabel1.Text = "Color scheme '" & oldName & "' renamed to '" & newName & "'."
    End Sub
    Private Sub btnDeleteColorScheme_Click(sender As Object, e As EventArgs) Handles btnDeleteColorScheme.Click
        If _previewScheme Is Nothing Then
            MessageBox.Show(Me, "Select a scheme in the list first.", "Delete color scheme",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim scheme = _previewScheme
        Dim name = scheme.Name
        Dim path = scheme.FilePath
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            MessageBox.Show(Me, "That scheme has no file on disk (nothing to delete).", "Delete color scheme",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim answer = MessageBox.Show(Me, "Permanently delete the color scheme '" & name & "'?" & vbCrLf & vbCrLf & path,
                                 "Delete color scheme", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If answer <> DialogResult.Yes Then Return
        Try
            File.Delete(path)
        Catch ex As Exception
            MessageBox.Show(Me, "The scheme could not be deleted:" & vbCrLf & ex.Message, "Delete color scheme",
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
        ' The editor copy loses its path, so its next Save goes through SaveAsNew instead of
        ' writing the deleted file again.
        If _current IsNot Nothing AndAlso String.Equals(_current.FilePath, path, StringComparison.OrdinalIgnoreCase) Then
            _current.FilePath = Nothing
        End If
        ' Cleared before the reload, because the previewed scheme no longer has a file.
        _previewScheme = Nothing
        LoadSchemeList()
        ToolStripStatusLabel1.Text = "Color scheme '" & name & "' deleted."
    End Sub
    Private Sub SelectSchemeInList(name As String)
        For Each item As ListViewItem In ListView1.Items
            Dim scheme = TryCast(item.Tag, ColorScheme)
            ' Selects the first name that matches, ignoring case.
            If scheme IsNot Nothing AndAlso String.Equals(scheme.Name, name, StringComparison.OrdinalIgnoreCase) Then
                item.Selected = True
                item.EnsureVisible()
                Exit For
            End If
        Next
    End Sub
    Private Sub SchemeType_CheckedChanged(sender As Object, e As EventArgs) _
        Handles radSchemeTypeField.CheckedChanged, radSchemeTypeIntensity.CheckedChanged
        ' Toggle the scheme type betwen Field and Intensity Scale
        If _updatingRadios OrElse _current Is Nothing OrElse _previewScheme IsNot Nothing Then Return
        Dim radio = CType(sender, RadioButton)
        ' Switching radios raises CheckedChanged on both buttons. Only the newly checked one acts.
        If Not radio.Checked Then Return ' only the checked one reacts - avoids double-toggling
        Dim newType As String = If(radio Is radSchemeTypeField, "field", "intensity")
        If _current.SchemeType <> newType Then
            _current.SchemeType = newType
            _dirty = True ' marks changes in the scheme - to be shown as un-saved modifications
            RefreshEditorState()
        End If
    End Sub
    Private Function DisplayedScheme() As ColorScheme
        'The previewed scheme if there is one, otherwise the current scheme.
        Return If(_previewScheme, _current)
    End Function
    Private Sub RefreshEditorState()
        'Update widgets starting with label text for the currently displayed scheme.
        ' Then update the 9 stop buttons and their colours, and the picker if a stop is being edited.
        Dim previewing As Boolean = _previewScheme IsNot Nothing
        Dim shown = DisplayedScheme()
        Dim hasCurrent As Boolean = _current IsNot Nothing
        ' A stop can only be edited when a scheme is loaded and not being previewed.
        Dim editingStop As Boolean = hasCurrent AndAlso Not previewing AndAlso _selectedStop >= 0

        txtCurrentColorScheme.Text = If(hasCurrent, _current.Name & If(_dirty, "   (unsaved changes)", ""), "(none loaded)")

        Dim i As Integer
        For i = 0 To 8
            Dim b As Button = _stopButtons(i)
            b.Enabled = shown IsNot Nothing
            If shown IsNot Nothing Then
                Dim color = StopColorOf(shown, i)
                b.BackColor = color
                b.ForeColor = ContrastColor(color)
            Else
                b.BackColor = SystemColors.Control
                b.ForeColor = SystemColors.ControlText
            End If
            ' A 4 px border marks the stop being edited.
            b.FlatAppearance.BorderSize = If(editingStop AndAlso i = _selectedStop, 4, 1) ' thicker = focus
        Next

        _picker.Enabled = editingStop
        lblColorPicker.Text = If(editingStop,
            "Color Picker - editing Color " & (_selectedStop + 1).ToString() & StopRole(_selectedStop),
            "Color Picker (click a Color button to edit it)")

        btnLoadScheme.Enabled = previewing

        ' Save needs unsaved changes. Save As only needs a loaded scheme.
        btnSaveCurrentScheme.Enabled = hasCurrent AndAlso _dirty
        btnSaveAsColorScheme.Enabled = hasCurrent

        _updatingRadios = True
        Try
            ' An empty or unknown type leaves both radios unchecked.
            Dim type As String = If(shown Is Nothing, "", shown.SchemeType)
            radSchemeTypeField.Checked = (type = "field")
            radSchemeTypeIntensity.Checked = (type = "intensity")
            radSchemeTypeField.Enabled = hasCurrent AndAlso Not previewing
            radSchemeTypeIntensity.Enabled = hasCurrent AndAlso Not previewing
        Finally
            _updatingRadios = False
        End Try
        pnlScheme.Invalidate()
    End Sub
    Private Sub pnlScheme_Paint(sender As Object, e As PaintEventArgs) Handles pnlScheme.Paint
        'Determine the correct scaling to produce the bar in the Color Scheme Panel
        Dim scheme = DisplayedScheme()
        Dim g = e.Graphics
        Dim bar = pnlScheme.ClientRectangle
        If scheme Is Nothing Then
            g.Clear(SystemColors.ControlLight)
            Return
        End If

        ' The strip is one pixel wide and holds entries 0 to 254. NearestNeighbor with Half pixel
        ' offset gives each entry a sharp band with no blending at the edges. A 510 px bar gets 2
        ' px per entry.
        Using strip As New Bitmap(1, ColorScheme.EntryCount, PixelFormat.Format32bppArgb)
            For i = 0 To 254
                strip.SetPixel(0, i, scheme.GetEntry(i)) ' one pixel per table entry
            Next
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(strip, bar) ' blows it up in one call
        End Using

        ' During a preview no mark is highlighted, even if a stop was selected before.
        Dim marksActive As Boolean = (_previewScheme Is Nothing AndAlso _selectedStop >= 0) ' highlight a mark only while editing a stop.
        For i = 0 To 8
            ' Stop marks are spaced evenly from the top row to the bottom row. For a bar 257 px
            ' high, y is 0, 32, 64, ... 256.
            Dim y As Integer = CInt(i * (bar.Height - 1) / 8.0)
            Dim selected As Boolean = marksActive AndAlso i = _selectedStop
            ' Unselected marks are 9 px ticks at each side. The selected mark spans the full
            ' width.
            Dim inset As Integer = If(selected, bar.Width, 9)
            Dim thickness As Integer = If(selected, 3, 1)
            ' The black pen is 2 px wider and drawn first, so the white line shows against any bar
            ' color.
            Using halo As New Pen(Color.Black, thickness + 2)         ' contrast on any bar color
                g.DrawLine(halo, 0, y, inset, y)
                g.DrawLine(halo, bar.Width - inset, y, bar.Width, y)
            End Using
            Using line As New Pen(Color.White, thickness)
                g.DrawLine(line, 0, y, inset, y)
                g.DrawLine(line, bar.Width - inset, y, bar.Width, y)
            End Using
        Next

        ' Scale labels putting numerals onto the colour Scheme chart
        If scheme.SchemeType = "field" Then                      ' symmetric field scale
            DrawScaleLabel(g, bar, "-1", 0, scheme)
            ' Entry 127 is the middle of 0 to 254, which is zero on the field scale.
            DrawScaleLabel(g, bar, "0", 127, scheme)
            DrawScaleLabel(g, bar, "+1", 254, scheme)
        ElseIf scheme.SchemeType = "intensity" Then              ' one-sided intensity scale
            DrawScaleLabel(g, bar, "0", 0, scheme)
            DrawScaleLabel(g, bar, "max", 254, scheme)
        End If
    End Sub
    Private Sub DrawScaleLabel(g As Graphics, bar As Rectangle, text As String, entryIndex As Integer, scheme As ColorScheme)
        Dim textSize As Size = TextRenderer.MeasureText(g, text, pnlScheme.Font)

        ' Entry 0 maps to the top row and entry 254 to the bottom row. With a 255 px bar, entry
        ' 127 maps to row 127.
        Dim y As Integer = CInt(entryIndex * (bar.Height - 1) / 254.0) ' pixel row of that entry
        Dim top As Integer = y - textSize.Height \ 2                 ' centre the text on it...
        ' Keeps a 12 px margin at the top and at the bottom. If the panel is shorter than the text
        ' plus 24 px, the bottom margin wins.
        If top < 12 Then top = 12                                    ' ...but stay inside the margins
        If top + textSize.Height > bar.Height - 12 Then top = bar.Height - 12 - textSize.Height
        Dim cell As New Rectangle(0, top, bar.Width, textSize.Height)
        TextRenderer.DrawText(g, text, pnlScheme.Font, cell, ContrastColor(scheme.GetEntry(entryIndex)),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
    Private Shared Function StopColorOf(scheme As ColorScheme, k As Integer) As Color
        If scheme.HasStops Then Return scheme.Stops(k)
        ' A table scheme is sampled at the stop's place on the 0 to 254 scale. For example k=4
        ' gives 127, k=8 gives 254, and k=1 gives the fractional 31.75.
        Return scheme.SampleAt(k * 254 / 8.0)                        ' a table scheme, sampled at the position
    End Function
    Private Shared Function StopRole(k As Integer) As String
        If k = 0 Then Return " (start of the scale)"
        If k = 8 Then Return " (end of the scale)"
        ' Stop 4 falls on entry 127, the "0" label of a field scheme.
        If k = 4 Then Return " (centre = zero field)"
        Return ""
    End Function
    Private Shared Function ContrastColor(c As Color) As Color
        ' Rec. 601 luma weights. Pure green gives about 150, which is above 140, so the text is
        ' black. Pure red gives about 76, so the text is white.
        Dim luma As Double = 0.299 * c.R + 0.587 * c.G + 0.114 * c.B ' perceived brightness
        Return If(luma > 140, Color.Black, Color.White)
    End Function
#End Region

End Class
