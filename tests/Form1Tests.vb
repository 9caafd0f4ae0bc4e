''' <summary>
''' The main window under Xvfb: the settings file lives in a temporary XDG_CONFIG_HOME whose
''' project root is a temporary folder.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Everything the test writes goes under this folder, which Dispose removes whole. The project
    ''' root and the config folder are both inside it.
    ''' </summary>
    Private ReadOnly _temp As String = Path.Combine(Path.GetTempPath(), "wavesim-form-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _root As String = Path.Combine(_temp, "projects")
    ''' <summary>
    ''' Read while the instance is built, before the constructor overwrites the variable. Dispose
    ''' then puts the earlier value back; if that value was Nothing, restoring it removes the
    ''' variable.
    ''' </summary>
    Private ReadOnly _oldConfigHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        Dim configHome = Path.Combine(_temp, "config")
        ' The settings file goes to XDG_CONFIG_HOME/2D_wave_sim_V01/settings.json. Backslashes in
        ' the root are doubled so a Windows path stays a valid JSON string.
        Directory.CreateDirectory(Path.Combine(configHome, "2D_wave_sim_V01"))
        File.WriteAllText(Path.Combine(configHome, "2D_wave_sim_V01", "settings.json"),
                          "{""project_root"": """ & _root.Replace("\", "\\") & """}")
        ' Set after the file exists, so every Form1 built by these tests starts from this project
        ' root.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _oldConfigHome)
        Directory.Delete(_temp, True)
    End Sub

    ''' <summary>
    ''' Runs the message loop in 10 ms rounds until done returns True or the time limit passes. It
    ''' returns quietly on timeout, so the caller's own assertions report the failure.
    ''' </summary>
    Private Shared Sub PumpUntil(done As Func(Of Boolean), seconds As Integer)
        Dim watch = Stopwatch.StartNew()
        While Not done() AndAlso watch.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    <Fact>
    Public Sub WindowOpensAndListsTheProjectsOfTheRoot()
        ProjectStore.Create(_root, "First")
        Using form As New Form1()
            form.Show()
            ' Lets the messages queued by Show run before the list is read.
            Application.DoEvents()
            Assert.Equal({"First"}, form.lstAllProjects.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
            Assert.Equal(6, form.tabMainFunctions.TabPages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub StartSimulationShowsAPreviewAndWritesTheVideo()
        Dim project = ProjectStore.Create(_root, "Run")
        Dim scene As New SceneSettings With {.UserWidth = 64, .UserHeight = 48, .UseObjectSources = True}
        scene.ToConfig(project.Config)
        ' Call lets this New expression stand as a statement, so ToConfig runs on the unnamed
        ' settings object.
        Call New SimulationSettings With {.Steps = 400, .VisualizeEvery = 2, .ExportField = True, .PreviewIntensity = False}.ToConfig(project.Config)
        Dim source As New SourceSettings With {.PosX = 32, .PosY = 24, .HasPosition = True, .Frequency = 20}
        ' A fixed seed makes the generated source elements the same on every run.
        source.GenerateElements(New Random(1))
        SourceSettings.ListToConfig(New List(Of SourceSettings) From {source}, project.Config)
        project.Save()

        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            ' Selecting the only listed project and clicking Load follows the user's path. The
            ' name box then shows the project that was loaded.
            form.lstAllProjects.Items(0).Selected = True
            form.btnLoadProject.PerformClick()
            Assert.Equal("Run", form.txtProjectName.Text)

            form.btnStartSimulation.PerformClick()
            ' The button text returning to Start Simulation marks the end of the run. After 60
            ' seconds the wait gives up and the checks below fail.
            PumpUntil(Function() form.btnStartSimulation.Text = "Start Simulation", 60)

            Assert.Equal("Start Simulation", form.btnStartSimulation.Text)
            Dim preview = form.pnlPreviewField.Controls.OfType(Of PictureBox)().Single()
            Assert.NotNull(preview.Image)
            Dim videos = Directory.GetFiles(project.OutputVideoFolder)
            Assert.Single(videos)
            ' A length over 1000 bytes rules out an empty or nearly empty video file.
            Assert.True(New FileInfo(videos(0)).Length > 1000)
        End Using
    End Sub

    <Fact>
    Public Sub SceneImageEdgesExistOnlyWhileTheImageIsInUse()
        Dim project = ProjectStore.Create(_root, "Edges")
        Using img As New Bitmap(20, 20)
            img.SetPixel(10, 10, Color.White)
            img.Save(Path.Combine(project.FolderPath, "scene.png"), Imaging.ImageFormat.Png)
        End Using
        ' UseImage starts False, so loading this project must not build the edge image.
        Call New SceneSettings With {.ImageFile = "scene.png", .UseImage = False}.ToConfig(project.Config)
        project.Save()
        ' The private field is looked up by name, so renaming it in Form1 breaks this test.
        Dim edges = GetType(Form1).GetField("_glowEdgesImage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            form.lstAllProjects.Items(0).Selected = True
            form.btnLoadProject.PerformClick()
            Assert.Null(edges.GetValue(form))

            ' Checking the radio button alone, with no save or reload, must create the edges.
            form.radUseSceneImage.Checked = True
            Assert.NotNull(edges.GetValue(form))
        End Using
    End Sub

    <Fact>
    Public Sub UnsavedSourceEditsSurviveLeavingTheSourceTab()
        ProjectStore.Create(_root, "Sources")
        Using form As New Form1()
            form.Show()
            Application.DoEvents()
            form.lstAllProjects.Items(0).Selected = True
            form.btnLoadProject.PerformClick()
            form.tabMainFunctions.SelectedTab = form.tabSourceList
            form.txtName.Text = "Edited"
            form.numFrequency.Value = 42

            ' Leaving the tab and coming back must keep the typed values rather than restore the
            ' saved ones.
            form.tabMainFunctions.SelectedTab = form.tabConfiguration
            form.tabMainFunctions.SelectedTab = form.tabSourceList
            Assert.Equal("Edited", form.txtName.Text)
            Assert.Equal(42D, form.numFrequency.Value)
        End Using
    End Sub
End Class
