''' <summary>
''' Checks the project store against a fresh temporary root. A project written through every
''' settings class, saved and reopened by its folder must give back equal values. Listing shows only
''' folders that hold a configuration file, and renaming and deleting move or remove whole folders.
''' ValidateName returns an empty string for usable names and a reason otherwise, and the section
''' readers fall back on bad input and clamp to a range. Each test instance gets its own root under
''' the temp path, and Dispose removes it with everything in it, so tests never see each other's
''' projects. Settings are compared through AssertSameProperties, which sees only plain-valued
''' properties, so lists such as source elements are compared by hand.
''' </summary>
Public Class ProjectStoreTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance makes the root unique. It is not created here, so Create must make
    ''' it, and some tests start with it missing.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "wavesim-projects-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The check is needed because a test may never create the root. The recursive delete takes
        ' project folders and their assets with it.
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    ''' <summary>Every public read-write property of a and b, by name, with its two values.</summary>
    Private Shared Sub AssertSameProperties(a As Object, b As Object)
        ' Indexers are skipped because GetValue would need index arguments for them.
        For Each p In a.GetType().GetProperties().Where(Function(x) x.CanRead AndAlso x.CanWrite AndAlso x.GetIndexParameters().Length = 0)
            ' Only value types and strings are compared. Any other property, such as a list, is
            ' left for the caller to check element by element.
            If p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String) Then
                ' The message names the property and both values, e.g. "Steps: 1234 <> 10", so a
                ' failure shows which setting did not survive.
                Assert.True(Equals(p.GetValue(a), p.GetValue(b)), p.Name & ": " & CStr(p.GetValue(a)) & " <> " & CStr(p.GetValue(b)))
            End If
        Next
    End Sub

    <Fact>
    Public Sub ProjectSavedThroughEverySettingsClassOpensWithTheSameValues()
        Dim scene As New SceneSettings With {.UseImage = True, .ImageFile = "scene_images/a.png", .UserWidth = 640, .UserHeight = 480,
            .DampingEdgeEnabled = True, .DampingEdgeSize = 12, .UseSources = True, .ImageSourceScale = 2.5, .UseObjectSources = True,
            .BackgroundRefractiveIndex = 1.33}
        ' The values mix booleans, strings, integers, fractions and negative numbers, so a write
        ' or read that truncates, drops a sign or swaps fields shows as a mismatch.
        Dim sim As New SimulationSettings With {.Steps = 1234, .VisualizeEvery = 3, .ExportField = True, .PreviewIntensity = False,
            .FieldColorScheme = "Mine", .FieldBrightness = 12.5, .FieldBlackLevel = -0.25, .VideoFps = 30, .VideoQuality = 90,
            .ClipSteps = True, .MaxStepsPerSecond = 50, .UseGpu = True, .Use4thOrderLaplacian = False, .WaveSpeedC = 0.5,
            .TimeDecayFactor = 20, .IntensityScale = 3}
        Dim source As New SourceSettings With {.Name = "Array", .MainType = SourceMainType.Composite, .PosX = 40, .PosY = 50,
            .HasPosition = True, .DetachSource = True, .DetachAfterSteps = 77, .Frequency = 12.34, .Amplitude = 60, .PhaseDeg = -90,
            .Mode = SourceMode.Pulsed, .PulseShape = SourcePulseShape.SmoothedSquare, .ArraySizeX = 3, .ArraySizeY = 2,
            .RandomizePhase = True, .RandomizePhaseAmount = 15}
        ' A fixed seed keeps the generated elements the same on every run of the test.
        source.GenerateElements(New Random(1))
        Dim probe As New ProbeSettings With {.Active = True, .Kind = ProbeKind.Line, .PosAX = 5, .PosAY = 6, .PosBX = 70, .PosBY = 80,
            .BoxSize = ProbeBoxSize.Large, .BoxX = 10, .BoxY = 11, .ScaleMode = ProbeScaleMode.Full, .AutoScaleY = False,
            .YMin = -0.5, .YMax = 0.75, .RunningWindow = 200, .UseStartAfterStep = True, .StartAfterStep = 100}

        ' Create makes a folder named after the project under the root, and Open later finds it by
        ' that same combined path.
        Dim project = ProjectStore.Create(_root, "Wave one")
        scene.ToConfig(project.Config)
        sim.ToConfig(project.Config)
        SourceSettings.ListToConfig(New List(Of SourceSettings) From {source}, project.Config)
        ' A second default probe checks that the list keeps its count; only the first probe is
        ' compared by value.
        ProbeSettings.ListToConfig(New List(Of ProbeSettings) From {probe, New ProbeSettings()}, project.Config)
        project.Config.Description = "A test"
        ' Save writes what was put into Config above. Create alone already leaves an openable
        ' project, as the last test shows.
        project.Save()

        ' Only the folder path is given here, so the name must come back from what is stored on
        ' disk.
        Dim opened = ProjectStore.Open(Path.Combine(_root, "Wave one"))
        Assert.Equal("Wave one", opened.Name)
        Assert.Equal("A test", opened.Config.Description)
        AssertSameProperties(scene, SceneSettings.FromConfig(opened.Config))
        AssertSameProperties(sim, SimulationSettings.FromConfig(opened.Config))
        Dim sources = SourceSettings.ListFromConfig(opened.Config)
        ' Single also asserts that exactly one source came back.
        AssertSameProperties(source, sources.Single())
        Assert.Equal(source.Elements.Count, sources(0).Elements.Count)
        ' Elements are compared one by one because AssertSameProperties skips list-valued
        ' properties.
        For i = 0 To source.Elements.Count - 1
            AssertSameProperties(source.Elements(i), sources(0).Elements(i))
        Next
        Dim probes = ProbeSettings.ListFromConfig(opened.Config)
        Assert.Equal(2, probes.Count)
        AssertSameProperties(probe, probes(0))
    End Sub

    <Fact>
    Public Sub ListingShowsOnlyProjectFoldersAndNothingForAMissingRoot()
        ' Neither a root that does not exist yet nor an empty root path throws; both list nothing.
        Assert.Empty(ProjectStore.ListProjects(_root))
        Assert.Empty(ProjectStore.ListProjects(""))
        ProjectStore.Create(_root, "b")
        ProjectStore.Create(_root, "A")
        ' A folder without a configuration file must not be listed.
        Directory.CreateDirectory(Path.Combine(_root, "not a project"))

        ' Only the two created projects appear, "A" before "b".
        Assert.Equal({"A", "b"}, ProjectStore.ListProjects(_root).ToArray())
        Assert.True(ProjectStore.IsProjectFolder(ProjectStore.FolderPathFor(_root, "A")))
        Assert.False(ProjectStore.IsProjectFolder(Path.Combine(_root, "not a project")))
        ' Opening a folder without configuration.json fails with a message that names the missing
        ' file.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() ProjectStore.Open(Path.Combine(_root, "not a project")))
        Assert.Contains("configuration.json", ex.Message)
    End Sub

    <Fact>
    Public Sub RenameMovesTheFolderAndRefusesATakenName()
        Dim first = ProjectStore.Create(_root, "first")
        File.WriteAllText(Path.Combine(first.FolderPath, "note.txt"), "kept")
        ProjectStore.Create(_root, "taken")

        ' Renaming onto an existing project's name must throw and leave the source folder in
        ' place.
        Assert.ThrowsAny(Of Exception)(Function() ProjectStore.Rename(first.FolderPath, "taken"))
        Assert.True(Directory.Exists(first.FolderPath))

        ' Rename returns the new folder path, and the file written into the old folder must travel
        ' with it.
        Dim moved = ProjectStore.Rename(first.FolderPath, "second")
        Assert.False(Directory.Exists(first.FolderPath))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(moved, "note.txt")))
        ' The name seen after reopening follows the new folder name.
        Assert.Equal("second", ProjectStore.Open(moved).Name)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheFolderWithAllItHolds()
        Dim project = ProjectStore.Create(_root, "gone")
        ' The assets folder and a file inside it give Delete nested contents to remove.
        Directory.CreateDirectory(project.AssetsFolder)
        File.WriteAllText(Path.Combine(project.AssetsFolder, "a.png"), "x")

        ProjectStore.Delete(project.FolderPath)

        Assert.False(Directory.Exists(project.FolderPath))
        Assert.Empty(ProjectStore.ListProjects(_root))
    End Sub

    <Fact>
    Public Sub ValidateNameGivesAReasonOnlyForNamesThatCantBeFolders()
        ' An empty string means the name is usable; spaces, digits and parentheses are allowed.
        Assert.Equal("", ProjectStore.ValidateName("Wave 1 (copy)"))
        ' Empty and blank names, path separators, characters Windows forbids in file names and a
        ' trailing dot each get a non-empty reason.
        For Each bad In {"", "   ", "a/b", "a\b", "a:b", "a*b", "a?b", "a|b", "end."}
            Assert.NotEqual("", ProjectStore.ValidateName(bad))
        Next
    End Sub

    <Fact>
    Public Sub ReadersFallBackOnMissingOrNonNumbersAndClamp()
        ' Values are boxed in several numeric types plus one string, to check what each reader
        ' accepts.
        Dim section As New Dictionary(Of String, Object) From {
            {"int", 5}, {"dec", 5D}, {"dbl", 2.5}, {"text", "5"}, {"big", 1000}, {"small", -3}}

        ' The arguments are section, key, fallback, minimum and maximum; an Integer is read as is
        ' by both readers.
        Assert.Equal(5, ReadInt(section, "int", 1, 0, 10))
        Assert.Equal(5.0, ReadDouble(section, "int", 1, 0, 10))
        ' A Decimal 5 converts to the Integer 5.
        Assert.Equal(5, ReadInt(section, "dec", 1, 0, 10))
        Assert.Equal(2.5, ReadDouble(section, "dbl", 1, 0, 10))
        Assert.Equal(7, ReadInt(section, "missing", 7, 0, 10))
        ' The string "5" is not taken as a number, so the fallback 7 is returned.
        Assert.Equal(7.0, ReadDouble(section, "text", 7, 0, 10))
        ' 1000 is clamped to the maximum 10, and below -3 is clamped to the minimum 0.
        Assert.Equal(10, ReadInt(section, "big", 1, 0, 10))
        Assert.Equal(0.0, ReadDouble(section, "small", 1, 0, 10))
    End Sub

    <Fact>
    Public Sub ProjectWithoutASimulationSectionGetsTheDefaultStepsAndDecay()
        ' A project that is created and opened without saving any settings has no simulation
        ' section to read.
        Dim opened = ProjectStore.Open(ProjectStore.Create(_root, "bare").FolderPath)

        Dim sim = SimulationSettings.FromConfig(opened.Config)
        Assert.Equal(SimulationSettings.DefaultSteps, sim.Steps)
        ' 10 is the decay value used when the section is absent.
        Assert.Equal(10.0, sim.TimeDecayFactor)
    End Sub
End Class
