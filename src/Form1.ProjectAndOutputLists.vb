Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "project list"

    'populates a project list view from the given project entries - used for both the Settings tab and the output tab project lists
    Private Sub PopulateProjectListView(list As ListView, entries As List(Of ProjectListEntry))

        ' EndUpdate sits in the Finally block, so the list is never left with drawing suspended,
        ' even if an entry throws while being added.
        list.BeginUpdate()
        Try
            list.Items.Clear()
            For Each entry In entries
                Dim row As New ListViewItem(entry.Name)
                ' The date uses a fixed invariant format with the largest unit first, so its text
                ' reads the same on every system locale.
                row.SubItems.Add(entry.LastModified.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture))
                ' The Tag keeps the whole entry, and SelectedProjectName and SelectProjectInList
                ' read it back from there.
                row.Tag = entry
                list.Items.Add(row)
            Next
        Finally
            list.EndUpdate()
        End Try


    End Sub

    'returns the name of the currently selected project in the given list view - empty if nothing is selected
    Private Function SelectedProjectName(list As ListView) As String

        If list.SelectedItems.Count = 0 Then Return ""

        ' A Tag that is not a ProjectListEntry gives the same empty result as having no selection.
        Dim entry = TryCast(list.SelectedItems(0).Tag, ProjectListEntry)
        Return If(entry IsNot Nothing, entry.Name, "")

    End Function

    ' selects (and scrolls to) the project with the given name in the given list view - does nothing if the project is not in the list
    Private Sub SelectProjectInList(list As ListView, name As String)

        ' An empty name means there is nothing to select, and the first case-insensitive match
        ' ends the search.
        If name.Length = 0 Then Return

        For Each row As ListViewItem In list.Items
            ' Every row's Tag must be a ProjectListEntry, as PopulateProjectListView sets it. Any
            ' other Tag makes this line or the next one throw.
            Dim entry = CType(row.Tag, ProjectListEntry)
            If String.Equals(entry.Name, name, StringComparison.OrdinalIgnoreCase) Then
                row.Selected = True
                row.EnsureVisible()
                Return
            End If
        Next

    End Sub

    ' rebuilds and repopulates the Settings tab project list, and updates the button states
    Private Sub RefreshProjectList()

        ' The name is read before the list is repopulated, because repopulating clears the items
        ' and with them the selection.
        Dim preferredName = SelectedProjectName(lstAllProjects)

        Dim entries = BuildProjectEntries()
        SortProjectEntries(entries, _projectSortColumn, _projectSortAscending)
        PopulateProjectListView(lstAllProjects, entries)
        UpdateProjectListSortHeaders()

        ' The selection is restored by name with a case-insensitive match. If the project has
        ' gone, nothing is selected.
        SelectProjectInList(lstAllProjects, preferredName)

        ' This runs after the selection is restored, because the button states depend on whether
        ' something is selected.
        UpdateProjectListButtons()


    End Sub

    ' column header click on the Settings tab project list - sort by the clicked column and repopulate the view
    Private Sub lstAllProjects_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstAllProjects.ColumnClick

        ' Clicking the current column reverses its direction, and clicking another column starts
        ' it ascending.
        If e.Column = _projectSortColumn Then
            _projectSortAscending = Not _projectSortAscending
        Else
            _projectSortColumn = e.Column
            _projectSortAscending = True
        End If

        RefreshProjectList()

    End Sub

    'updates the Settings tab project list column headers to reflect the current sort column and direction
    Private Sub UpdateProjectListSortHeaders()

        ' The arrow is only added to the header of the sorted column, where 0 is the name column
        ' and 1 is the date column.
        Dim arrow = If(_projectSortAscending, " ^", " v")
        colProjectName.Text = "Project name" & If(_projectSortColumn = 0, arrow, "")
        colLastEdit.Text = "Last edited" & If(_projectSortColumn = 1, arrow, "")

    End Sub

    ' enables or disables the project list buttons based on whether a project is selected
    Private Sub UpdateProjectListButtons()

        Dim hasSelection = lstAllProjects.SelectedItems.Count > 0

        ' A new project needs a project root, and _settings may not be loaded yet.
        btnNewProject.Enabled = _settings IsNot Nothing AndAlso _settings.ProjectRoot.Length > 0
        btnLoadProject.Enabled = hasSelection
        btnDeleteProject.Enabled = hasSelection
        btnRenameProject.Enabled = hasSelection

    End Sub

    ' asks for a name (default) and creates a new project in the project root
    Private Sub btnNewProject_Click(sender As Object, e As EventArgs) Handles btnNewProject.Click, NewToolStripMenuItem.Click

        ' This handler also serves the menu item, which UpdateProjectListButtons does not disable,
        ' so the missing root must be checked here as well.
        If _settings.ProjectRoot.Length = 0 Then
            MessageBox.Show(Me, "Choose a project root folder first (File > Choose project root).", "New project",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not ConfirmSaveProject() Then Return

        Dim suggestion = ""
        Do
            ' The same variable is passed as the default and receives the answer, so a retry shows
            ' the name the user typed last. Cancel leaves the loop.
            If Not PromptForText("New project", "Name for the new project:", suggestion, suggestion) Then Return

            ' The name is trimmed before validation and before the existence check, so " wave "
            ' and "wave" count as the same name.
            suggestion = suggestion.Trim()
            Dim problem = ProjectStore.ValidateName(suggestion)
            If problem.Length > 0 Then
                MessageBox.Show(Me, problem, "New project", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf ProjectStore.IsProjectFolder(ProjectStore.FolderPathFor(_settings.ProjectRoot, suggestion)) Then
                MessageBox.Show(Me, "A project named '" & suggestion & "' already exists in this root folder. Choose a different name.", "New project",
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Try
                    Dim newProject = ProjectStore.Create(_settings.ProjectRoot, suggestion)
                    ' start from a clean settings set for the new project
                    StartNewProject()
                    _scene.ToConfig(newProject.Config)
                    _simulation.ToConfig(newProject.Config)
                    ProbeSettings.ListToConfig(_probes, newProject.Config)
                    SourceSettings.ListToConfig(_sources, newProject.Config)
                    ' The config is saved to disk before the project becomes the current one.
                    newProject.Save()
                    SetCurrentProject(newProject)
                    ' This only selects the new project if it already appears as a row in the
                    ' list.
                    SelectProjectInList(lstAllProjects, suggestion)

                    ToolStripStatusLabel1.Text = "Project '" & suggestion & "' created."

                Catch ex As Exception
                    MessageBox.Show(Me, "The project could not be created:" & vbCrLf & vbCrLf & ex.Message, "New project",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' A failed create asks again with the same name, and only a successful create
                    ' reaches Exit Do.
                    Continue Do
                End Try
                Exit Do
            End If
        Loop

    End Sub

    Private Sub lstAllProjects_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstAllProjects.SelectedIndexChanged

        UpdateProjectListButtons()

    End Sub

    Private Sub lstAllProjects_DoubleClick(sender As Object, e As EventArgs) Handles lstAllProjects.DoubleClick

        ' A double click on a project does the same as the load button.
        btnLoadProject_Click(sender, e)

    End Sub

    'returns the folder path of the project selected on the Settings tab - empty when nothing is selected
    Private Function SelectedProjectFolder() As String

        Dim name = SelectedProjectName(lstAllProjects)
        If name.Length = 0 Then Return ""

        Return ProjectStore.FolderPathFor(_settings.ProjectRoot, name)

    End Function

    'true if the given project folder is open and its simulation is still running
    Private Function IsOpenProjectRunning(folder As String) As Boolean

        ' The open project only counts as running when a runner exists and its folder matches the
        ' given folder, compared without regard to case.
        Return _project IsNot Nothing AndAlso _runner IsNot Nothing AndAlso
               String.Equals(_project.FolderPath, folder, StringComparison.OrdinalIgnoreCase)

    End Function

    'opens the selected project in the editor
    Private Sub btnLoadProject_Click(sender As Object, e As EventArgs) Handles btnLoadProject.Click

        Dim folder = SelectedProjectFolder()
        If folder.Length = 0 Then Return

        Try
            ' The save prompt runs inside the Try, so an exception while saving is also reported
            ' as a failure to open.
            If Not ConfirmSaveProject() Then Return
            SetCurrentProject(ProjectStore.Open(folder))

        Catch ex As Exception
            MessageBox.Show(Me, "The project could not be opened:" & vbCrLf & vbCrLf & ex.Message, "Load project",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    'permanently deletes the selected project and everything in its folder
    Private Sub btnDeleteProject_Click(sender As Object, e As EventArgs) Handles btnDeleteProject.Click

        ' The name is captured before the delete so the status message can still show it
        ' afterwards.
        Dim name = SelectedProjectName(lstAllProjects)
        Dim folder = SelectedProjectFolder()
        If folder.Length = 0 Then Return

        ' A project whose simulation is still running can't be deleted.
        If IsOpenProjectRunning(folder) Then
            MessageBox.Show(Me, "A simulation is running for this project. Stop it first.", "Delete project",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim question = "Permanently delete the project '" & name & "' and everything in its folder?" & vbCrLf & vbCrLf & folder

        ' warn about any files in the assets folder before deleting them
        Dim assetCount = CountFilesIn(Path.Combine(folder, "assets"))
        If assetCount > 0 Then
            question &= vbCrLf & vbCrLf & "This includes " & assetCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                " file(s) in its assets folder - copy them elsewhere first if you want to keep them."
        End If

        Dim result = MessageBox.Show(Me, question, "Delete project", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result <> DialogResult.Yes Then Return

        ' This is decided before the delete, because after that the folder comparison is the only
        ' link left to the open project.
        Dim wasOpen = _project IsNot Nothing AndAlso String.Equals(_project.FolderPath, folder, StringComparison.OrdinalIgnoreCase)

        Try
            ProjectStore.Delete(folder)
        Catch ex As Exception
            MessageBox.Show(Me, "The project could not be deleted:" & vbCrLf & vbCrLf & ex.Message, "Delete project",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The list is refreshed even when the delete fails, so it shows whatever is on disk
            ' after the attempt.
            RefreshProjectList()
            Return
        End Try

        ' the open project has been deleted: put the program into the no project state
        If wasOpen Then
            ' The deleted project was open, so the program returns to the no-project state before
            ' access is updated.
            StartNewProject()
            UpdateProjectAccess()
        End If

        RefreshProjectList()

        ToolStripStatusLabel1.Text = "Project '" & name & "' deleted."

    End Sub

    'renames the selected project and moves it to a folder with the corresponding name
    Private Sub btnRenameProject_Click(sender As Object, e As EventArgs) Handles btnRenameProject.Click

        Dim name = SelectedProjectName(lstAllProjects)
        Dim folder = SelectedProjectFolder()
        If folder.Length = 0 Then Return

        If IsOpenProjectRunning(folder) Then
            MessageBox.Show(Me, "A simulation is running for this project. Stop it first.", "Rename project",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim newName = name
        ' The current name is offered as the default answer.
        If Not PromptForText("Rename project", "New name for '" & name & "':", name, newName) Then Return

        newName = newName.Trim()
        ' An unchanged name after trimming is not passed to the store.
        If newName = name Then Return


        Dim wasOpen = _project IsNot Nothing AndAlso String.Equals(_project.FolderPath, folder, StringComparison.OrdinalIgnoreCase)

        ' keep any unsaved changes in the open project before handing its folder to the store
        If wasOpen AndAlso _projectDirty Then
            ' If saving fails or is cancelled, the rename is abandoned, so unsaved changes are
            ' never lost by moving the folder.
            If Not SaveProject() Then Return
        End If

        Try
            Dim newFolder = ProjectStore.Rename(folder, newName)
            ' The open project is reopened from its new folder, so later saves go to the moved
            ' folder and not the old path.
            If wasOpen Then SetCurrentProject(ProjectStore.Open(newFolder))
            RefreshProjectList()
            SelectProjectInList(lstAllProjects, newName)

            ToolStripStatusLabel1.Text = "Project '" & name & "' renamed to '" & newName & "'."

        Catch ex As Exception
            MessageBox.Show(Me, "The project could not be renamed:" & vbCrLf & vbCrLf & ex.Message, "Rename project",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub


#End Region


#Region "saved outputs"

    ' adds the project list, the output file lists and the preview panel to the output tab
    Private Sub InitializeOutputsTab()

        ' the preview panel on the right gets an image control which fills it - preview images are 
        ' always drawn to fit the panel, preserving their aspect ratio
        _outputPreviewPic = New PictureBox()
        _outputPreviewPic.Dock = DockStyle.Fill
        ' Zoom scales each image to fit the panel while keeping its aspect ratio.
        _outputPreviewPic.SizeMode = PictureBoxSizeMode.Zoom
        pnlPreview.Controls.Add(_outputPreviewPic)

        ' start with the project list
        RefreshOutputProjectList()

        UpdateShareWithEditorsButton()

    End Sub

    ' rebuilds and repopulates the output tab project list
    Private Sub RefreshOutputProjectList(Optional preferredName As String = "")

        ' keep the selection if possible, but give an explicitly requested name priority
        Dim wantedName = If(preferredName.Length > 0, preferredName, SelectedProjectName(lstAllProjects3))

        Dim entries = BuildProjectEntries()
        SortProjectEntries(entries, _outputProjectSortColumn, _outputProjectSortAscending)
        PopulateProjectListView(lstAllProjects3, entries)

        UpdateOutputProjectSortHeaders()

        ' select the preferred project if it is still there
        SelectProjectInList(lstAllProjects3, wantedName)

    End Sub

    ' column header click on the output tab project list - sort by the clicked column and repopulate the view
    Private Sub lstAllProjects3_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstAllProjects3.ColumnClick

        If e.Column = _outputProjectSortColumn Then
            _outputProjectSortAscending = Not _outputProjectSortAscending
        Else
            _outputProjectSortColumn = e.Column
            _outputProjectSortAscending = True
        End If

        RefreshOutputProjectList()

    End Sub

    ' updates the output tab project list column headers to reflect the current sort column and direction
    Private Sub UpdateOutputProjectSortHeaders()

        Dim arrow = If(_outputProjectSortAscending, " ^", " v")
        colProjectName2.Text = "Project name" & If(_outputProjectSortColumn = 0, arrow, "")
        colLastEdited2.Text = "Last edited" & If(_outputProjectSortColumn = 1, arrow, "")

    End Sub

    Private Function SelectedOutputProjectFolder() As String
        'returns the folder path of the project selected on the output tab - empty when nothing is selected
        Dim name = SelectedProjectName(lstAllProjects3)
        If name.Length = 0 Then Return ""

        Return ProjectStore.FolderPathFor(_settings.ProjectRoot, name)

    End Function


    Private Sub lstAllProjects3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstAllProjects3.SelectedIndexChanged

        RefreshOutputFileLists()

    End Sub

    ' fills all three file lists for the selected project
    Private Sub RefreshOutputFileLists()
        ' This is empty when no project is selected, and FillFileList then leaves all three lists
        ' empty.
        Dim folder = SelectedOutputProjectFolder()

        FillFileList(lstScenes, folder, "scene_images", SceneImageExtensions, _sceneSortColumn, _sceneSortAscending)
        FillFileList(lstImages, folder, "output_frames", OutputImageExtensions, _imageSortColumn, _imageSortAscending)
        FillFileList(lstVideo, folder, "output_video", OutputVideoExtensions, _videoSortColumn, _videoSortAscending)

        UpdateFileListSortHeaders(colSceneName, "Scene file name", colSceneCreated, "Created on", _sceneSortColumn, _sceneSortAscending)
        UpdateFileListSortHeaders(colImageName, "Image file name", colCreatedOn, "Created on", _imageSortColumn, _imageSortAscending)
        UpdateFileListSortHeaders(colVideoName, "Video file name", colCreatedOn2, "Created on", _videoSortColumn, _videoSortAscending)

        ' a different project or an emptied list: drop any previous preview selection
        ClearOutputPreview()
        UpdateCopyToClipboardButton()

    End Sub

#Region "file lists"

    ' (re)populates an output tab file list from the given subfolder of the selected project,
    ' listing all files with one of the given extensions, sorted on the requested column
    Private Sub FillFileList(list As ListView, projectFolder As String, subfolderName As String,
                             extensions As String(), sortColumn As Integer, sortAscending As Boolean)

        list.BeginUpdate()
        Try
            list.Items.Clear()
            ' Returning here still runs the Finally block, so EndUpdate is called and the list is
            ' left empty when no project is selected.
            If projectFolder.Length = 0 Then Return

            Dim folder = Path.Combine(projectFolder, subfolderName)
            If Not Directory.Exists(folder) Then Return

            ' only keep files with one of the accepted extensions
            Dim files = New List(Of String)(Directory.GetFiles(folder))
            ' Extensions are compared in lower case with the leading dot, so the extension arrays
            ' must hold entries like ".png". For example "Frame.PNG" gives ".png" and is kept.
            files.RemoveAll(Function(candidate) Array.IndexOf(extensions, Path.GetExtension(candidate).ToLower()) < 0)
            ' A list with a single column has no date column, so it always sorts by name whatever
            ' the stored sort column says.
            Dim byCreatedDate = list.Columns.Count > 1 AndAlso sortColumn = 1 ' only the name/date layout sorts by date
            files.Sort(Function(a, b) CompareFileEntries(a, b, byCreatedDate, sortAscending))

            For Each filePath As String In files
                Dim row As New ListViewItem(Path.GetFileName(filePath))
                If list.Columns.Count > 1 Then
                    row.SubItems.Add(File.GetCreationTime(filePath).ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture))
                End If
                ' Callers read this Tag as a String path.
                row.Tag = filePath ' full path - used for deleting the file
                list.Items.Add(row)
            Next
        Finally
            list.EndUpdate()
        End Try

    End Sub

    ' orders two file paths on the requested column: by name (case-insensitive) or by file creation date
    Private Shared Function CompareFileEntries(a As String, b As String, byCreatedDate As Boolean, ascending As Boolean) As Integer

        Dim result As Integer
        If byCreatedDate Then
            result = File.GetCreationTime(a).CompareTo(File.GetCreationTime(b))
        Else
            result = String.Compare(Path.GetFileName(a), Path.GetFileName(b), StringComparison.OrdinalIgnoreCase)
        End If
        ' Descending order is made by negating the ascending result.
        If Not ascending Then result = -result

        Return result

    End Function

    ' updates the column headers of a two or three column file list to reflect the current sort column and direction
    Private Sub UpdateFileListSortHeaders(nameColumn As ColumnHeader, nameLabel As String,
                                          dateColumn As ColumnHeader, dateLabel As String,
                                          sortColumn As Integer, ascending As Boolean)

        Dim arrow = If(ascending, " ^", " v")
        nameColumn.Text = nameLabel & If(sortColumn = 0, arrow, "")
        dateColumn.Text = dateLabel & If(sortColumn = 1, arrow, "")

    End Sub

    ' full paths of the currently selected files in the given list
    Private Function SelectedFilePaths(list As ListView) As List(Of String)

        Dim paths As New List(Of String)
        For Each row As ListViewItem In list.SelectedItems
            Dim path = TryCast(row.Tag, String)
            If Not String.IsNullOrEmpty(path) Then paths.Add(path)
        Next

        Return paths

    End Function

    ' selects every item of the given list whose file path is in the given list of paths
    Private Sub ReselectFiles(list As ListView, paths As List(Of String))

        If paths.Count = 0 Then Return

        For Each row As ListViewItem In list.Items
            Dim path = TryCast(row.Tag, String)
            ' The paths are matched case-insensitively, so a file keeps its selection even if its
            ' path differs only in letter case.
            If path IsNot Nothing AndAlso paths.Contains(path, StringComparer.OrdinalIgnoreCase) Then
                row.Selected = True
            End If
        Next

    End Sub
    'rebuilds and repopulates the scene images list, keeping the selection
    Private Sub RefillSceneList()
        ' The selected paths are captured before FillFileList clears the items. They are restored
        ' by full path, compared without regard to case.
        Dim previousSelection = SelectedFilePaths(lstScenes)

        FillFileList(lstScenes, SelectedOutputProjectFolder(), "scene_images", SceneImageExtensions, _sceneSortColumn, _sceneSortAscending)
        UpdateFileListSortHeaders(colSceneName, "Scene file name", colSceneCreated, "Created on", _sceneSortColumn, _sceneSortAscending)

        ReselectFiles(lstScenes, previousSelection)

    End Sub
    'rebuilds and repopulates the image list, keeping the selection
    Private Sub RefillImageList()

        Dim previousSelection = SelectedFilePaths(lstImages)

        FillFileList(lstImages, SelectedOutputProjectFolder(), "output_frames", OutputImageExtensions, _imageSortColumn, _imageSortAscending)
        UpdateFileListSortHeaders(colImageName, "Image file name", colCreatedOn, "Created on", _imageSortColumn, _imageSortAscending)

        ReselectFiles(lstImages, previousSelection)

    End Sub

    Private Sub RefillVideoList()
        Dim previousSelection = SelectedFilePaths(lstVideo)

        FillFileList(lstVideo, SelectedOutputProjectFolder(), "output_video", OutputVideoExtensions, _videoSortColumn, _videoSortAscending)
        UpdateFileListSortHeaders(colVideoName, "Video file name", colCreatedOn2, "Created on", _videoSortColumn, _videoSortAscending)

        ReselectFiles(lstVideo, previousSelection)

    End Sub

    ' column header click on the output tab scene list - sort by the clicked column and repopulate the view
    Private Sub lstScenes_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstScenes.ColumnClick

        ' The sort fields are passed ByRef, so ToggleFileSort updates the fields themselves before
        ' the list is refilled.
        ToggleFileSort(_sceneSortColumn, _sceneSortAscending, e.Column)
        RefillSceneList()

    End Sub

    ' column header click on the output tab image list - sort by the clicked column and repopulate the view
    Private Sub lstImages_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstImages.ColumnClick

        ToggleFileSort(_imageSortColumn, _imageSortAscending, e.Column)
        RefillImageList()

    End Sub

    ' column header click on the output tab video list - sort by the clicked column and repopulate the view
    Private Sub lstVideo_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lstVideo.ColumnClick

        ToggleFileSort(_videoSortColumn, _videoSortAscending, e.Column)
        RefillVideoList()

    End Sub

    ' shared column header click logic: reverse the direction on the current column, new columns start ascending
    Private Shared Sub ToggleFileSort(ByRef sortColumn As Integer, ByRef sortAscending As Boolean, clickedColumn As Integer)

        If clickedColumn = sortColumn Then
            sortAscending = Not sortAscending
        Else
            sortColumn = clickedColumn
            sortAscending = True
        End If

    End Sub

    ' clears the selection of every file list on the output tab, except the one that is about to take the selection
    Private Sub ClearOtherFileListSelections(active As ListView)

        ' The flag makes the other lists' SelectedIndexChanged handlers return at once while their
        ' selections are cleared here, so they don't clear this list in turn or replace the
        ' preview. Finally resets it even if clearing throws.
        _clearingFileListSelection = True
        Try
            If Not ReferenceEquals(active, lstScenes) Then lstScenes.SelectedItems.Clear()
            If Not ReferenceEquals(active, lstImages) Then lstImages.SelectedItems.Clear()
            If Not ReferenceEquals(active, lstVideo) Then lstVideo.SelectedItems.Clear()
        Finally
            _clearingFileListSelection = False
        End Try
        ' A cleared image selection also turns off the copy button, which works on images only.
        UpdateCopyToClipboardButton()

    End Sub

    ' selecting a scene in the list: clear the selections in the other lists and show it in the preview panel
    Private Sub lstScenes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstScenes.SelectedIndexChanged

        ' This returns early while another list is clearing this one, so the selection change it
        ' causes is ignored.
        If _clearingFileListSelection Then Return
        ClearOtherFileListSelections(lstScenes)
        ShowOutputPreview(lstScenes)

    End Sub

    ' selecting an image in the list: clear the selections in the other lists and show it in the preview panel
    Private Sub lstImages_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstImages.SelectedIndexChanged

        If _clearingFileListSelection Then Return
        ClearOtherFileListSelections(lstImages)
        ShowOutputPreview(lstImages)
        ' The copy button follows the image selection, because the clipboard copy works on images
        ' only.
        UpdateCopyToClipboardButton()

    End Sub

    ' shows the file selected in the given list in the preview panel on the right side of the output tab
    Private Sub ShowOutputPreview(list As ListView)

        ' With no selection the current preview is left as it is. With several files selected, the
        ' first one is shown.
        If list.SelectedItems.Count = 0 Then Return
        Dim path = TryCast(list.SelectedItems(0).Tag, String)
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            ClearOutputPreview()
            Return
        End If

        Try
            SetOutputPreviewImage(LoadImageCopy(path))
        Catch ex As Exception
            ClearOutputPreview()
            ' if the file is not a valid image: don't show a preview
        End Try

    End Sub

    ' selecting a video: clear the selections in the other lists and show a frame of the video in the preview panel
    Private Sub lstVideo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstVideo.SelectedIndexChanged

        If _clearingFileListSelection Then Return
        ClearOtherFileListSelections(lstVideo)

        ' A video preview is only shown when exactly one video is selected. Otherwise the panel is
        ' cleared.
        If lstVideo.SelectedItems.Count <> 1 Then
            ClearOutputPreview()
            Return
        End If

        Dim path = TryCast(lstVideo.SelectedItems(0).Tag, String)
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            ClearOutputPreview()
            Return
        End If

        Try
            ' render as large as possible within the preview area
            Dim previewWidth = Math.Max(64, _outputPreviewPic.ClientSize.Width)
            Dim previewHeight = Math.Max(64, _outputPreviewPic.ClientSize.Height)
            ' The preview is marked as a video so the share button can reflect that.
            SetOutputPreviewImage(GetShellThumbnail(path, previewWidth, previewHeight), True)
        Catch ex As Exception
            ClearOutputPreview()
            ' if the video format is not recognised: don't show a preview
        End Try

    End Sub

    ' sets the given image as the preview image, disposing of the previous one
    Private Sub SetOutputPreviewImage(image As Image, Optional isVideo As Boolean = False)

        ' The new image is assigned before the old one is disposed, so the picture box never holds
        ' a disposed image.
        Dim previous = _outputPreviewPic.Image
        _outputPreviewPic.Image = image
        If previous IsNot Nothing Then previous.Dispose()

        _outputPreviewIsVideo = isVideo
        UpdateShareWithEditorsButton()

    End Sub

    ' removes the current preview image, if any
    Private Sub ClearOutputPreview()
        ' The picture box only exists after InitializeOutputsTab has run, so earlier calls do
        ' nothing.
        If Not _outputPreviewPic Is Nothing Then
            SetOutputPreviewImage(Nothing)
        End If


    End Sub

#End Region


#Region "delete and load files - list buttons (output tab right hand side)"

    ' permanently deletes the file(s) selected in the scene list on the output tab
    Private Sub btnDeleteScene_Click(sender As Object, e As EventArgs) Handles btnDeleteScene.Click

        If lstScenes.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "Select a scene image in the list first.", "Delete scene",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' collect the selected file paths before deleting
        Dim paths As New List(Of String)
        For Each row As ListViewItem In lstScenes.SelectedItems
            paths.Add(CStr(row.Tag))
        Next

        ' the scene image file of the project loaded in the settings, if it is described by a scene image file
        Dim loadedIsSelected = _project IsNot Nothing AndAlso
            String.Equals(_project.FolderPath, SelectedOutputProjectFolder(), StringComparison.OrdinalIgnoreCase)
        ' A loaded image only counts when the output tab shows the open project and its scene uses an image
        ' file. Otherwise the path is empty and no warning is added.
        Dim loadedImagePath = If(loadedIsSelected AndAlso _scene.UseImage,
            SceneSettings.ToFullPath(_project.FolderPath, _scene.ImageFile), "")
        Dim loadedImageSelected = loadedImagePath.Length > 0 AndAlso paths.Exists(Function(p) String.Equals(p, loadedImagePath, StringComparison.OrdinalIgnoreCase))

        Dim question = If(paths.Count = 1, "Permanently delete '" & Path.GetFileName(paths(0)) & "'?",
                          "Permanently delete these " & paths.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " scene images?")
        If loadedImageSelected Then question &= vbCrLf & vbCrLf &
            "This is the scene image currently used by the open project. Deleting it will switch the scene to ""User defined"" instead."

        Dim result = MessageBox.Show(Me, question, "Delete scene", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result <> DialogResult.Yes Then Return

        Dim errors As New List(Of String)
        For Each filePath As String In paths
            Try
                ' Each file is deleted on its own. A failure is recorded and the loop goes on with
                ' the remaining files.
                File.Delete(filePath)
            Catch ex As Exception
                errors.Add(Path.GetFileName(filePath) & ": " & ex.Message)
            End Try
        Next

        ' the loaded scene used the deleted image: don't leave an image based scene pointing needlessly at the missing file
        If loadedImageSelected Then radUserDefinedScene.Checked = True

        ' The lists are refreshed after deleting, which also clears the preview of a file that may
        ' be gone.
        RefreshOutputFileLists()
        ShowDeleteErrorsIfAny(errors, "Delete scene")

    End Sub


    Private Sub btnLoadExternal_Click(sender As Object, e As EventArgs) Handles btnLoadExternal.Click
        btnLoadSceneImage_Click(sender, e)
        ' The file lists only show the folders of the project selected on the output tab, so they are
        ' refreshed only when that project is the open one.
        If _project IsNot Nothing AndAlso
           String.Equals(_project.FolderPath, SelectedOutputProjectFolder(), StringComparison.OrdinalIgnoreCase) Then
            RefreshOutputFileLists()
        End If
    End Sub

    ' permanently deletes the image(s) selected in the image list on the output tab
    Private Sub btnDeleteImages_Click(sender As Object, e As EventArgs) Handles btnDeleteImages.Click

        DeleteSelectedImages()

    End Sub

    Private Sub lstImages_KeyDown(sender As Object, e As KeyEventArgs) Handles lstImages.KeyDown

        If e.KeyCode = Keys.Delete Then
            ' The key is marked as handled so the list does no further processing of Delete.
            e.Handled = True
            DeleteSelectedImages()
        End If

    End Sub

    ' permanently deletes the image(s) currently selected in the image list of the output tab
    Private Sub DeleteSelectedImages()

        If lstImages.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "Select one or more images in the list first.", "Delete images",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim count = lstImages.SelectedItems.Count
        Dim question = If(count = 1, "Permanently delete '" & lstImages.SelectedItems(0).Text & "'?",
                          "Permanently delete these " & count.ToString(Globalization.CultureInfo.InvariantCulture) & " images?")
        Dim result = MessageBox.Show(Me, question, "Delete images", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result <> DialogResult.Yes Then Return

        Dim errors As New List(Of String)
        ' Only the files are deleted here, not the rows, so iterating the selected items stays
        ' valid until the refresh.
        For Each row As ListViewItem In lstImages.SelectedItems
            Dim path = CStr(row.Tag)
            Try
                File.Delete(path)
            Catch ex As Exception
                errors.Add(row.Text & ": " & ex.Message)
            End Try
        Next

        ' The lists are rebuilt from disk, so any file that failed to delete stays listed.
        RefreshOutputFileLists()
        ShowDeleteErrorsIfAny(errors, "Delete images")

    End Sub

#End Region

#Region "copy to clipboard (output tab right hand side)"

    ' copies the file selected in the image list on the output tab to the system clipboard
    Private Sub btnCopyToClipboard_Click(sender As Object, e As EventArgs) Handles btnCopyToClipboard.Click

        ' Copying only works with exactly one selected image, matching the button state.
        If lstImages.SelectedItems.Count <> 1 Then Return
        Dim filePath = TryCast(lstImages.SelectedItems(0).Tag, String)
        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return

        Try
            ' a bitmap copy of the image file
            Using img = LoadImageCopy(filePath)
                Clipboard.SetImage(img)
            End Using

            ToolStripStatusLabel1.Text = "Copied '" & Path.GetFileName(filePath) & "' to the clipboard."

        Catch ex As Exception
            MessageBox.Show(Me, "The image could not be copied to the clipboard:" & vbCrLf & vbCrLf & ex.Message,
                "Copy to clipboard", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

    ' enables the copy to clipboard button only when exactly one image is selected in the image list
    Private Sub UpdateCopyToClipboardButton()
        btnCopyToClipboard.Enabled = lstImages.SelectedItems.Count = 1
    End Sub

#End Region

#Region "very left hand side buttons (output tab)"

    Private Sub btnOpenImageFolder2_Click(sender As Object, e As EventArgs) Handles btnOpenImageFolder2.Click

        Dim projectFolder = SelectedOutputProjectFolder()
        If projectFolder.Length = 0 Then
            MessageBox.Show(Me, "Select a project in the list first.", "Open image folder",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            OpenFolderInExplorer(Path.Combine(projectFolder, "output_frames"), FVM_ICON)
        Catch ex As Exception
            MessageBox.Show(Me, "The image folder could not be opened:" & vbCrLf & vbCrLf & ex.Message,
                "Open image folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub


#End Region


#End Region

End Class
