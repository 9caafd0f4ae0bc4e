''' <summary>
''' Saves colour schemes with ColorSchemeStore and loads them back, inside a temporary folder owned
''' by the test instance. xUnit builds a fresh instance for each test, so the constructor creates a
''' new folder and Dispose deletes it with everything inside. Stop-based and table-based schemes are
''' compared after the round trip by their ARGB values. LoadFolder is checked to load the good files
''' of a folder while reporting the one it cannot read.
''' </summary>
Public Class ColorSchemeStoreTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "wavesim-schemes-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Makes ColorScheme.StopCount distinct colours. The green channel 255 - i*30 stays in 0..255
    ''' only while i is at most 8, so this holds for up to nine stops.
    ''' </summary>
    Private Shared Function NineStops() As List(Of Color)
        Dim stops As New List(Of Color)
        For i = 0 To ColorScheme.StopCount - 1
            stops.Add(Color.FromArgb(i * 30, 255 - i * 30, 7 * i))
        Next
        Return stops
    End Function

    <Fact>
    Public Sub StopSchemeSavesAndLoadsBackWithItsStops()
        Dim scheme = ColorScheme.FromStops("Sunset", NineStops())
        scheme.SchemeType = ColorScheme.SchemeTypeField
        Dim file = Path.Combine(_folder, "sunset.json")
        ColorSchemeStore.Save(scheme, file)

        Dim loaded = ColorSchemeStore.Load(file)
        Assert.Equal("Sunset", loaded.Name)
        Assert.Equal(ColorScheme.SchemeTypeField, loaded.SchemeType)
        Assert.True(loaded.HasStops)
        ' Colours are compared as ToArgb integers, so only the channel values have to match.
        Assert.Equal(NineStops().Select(Function(c) c.ToArgb()), loaded.Stops.Select(Function(c) c.ToArgb()))
        ' The colour table of the stop scheme is compared too, so the loaded stops must rebuild
        ' the same entries.
        Assert.Equal(scheme.Entries.Select(Function(c) c.ToArgb()), loaded.Entries.Select(Function(c) c.ToArgb()))
    End Sub

    <Fact>
    Public Sub TableSchemeSavesAndLoadsBackWithoutStops()
        Dim colors As New List(Of Color)
        ' Ten table colours whose channels all stay in range: i*25 reaches 225, and 255 - i*25
        ' ends at 30.
        For i = 0 To 9
            colors.Add(Color.FromArgb(i * 25, i * 20, 255 - i * 25))
        Next
        Dim scheme As New ColorScheme("Table", colors)
        scheme.SchemeType = ColorScheme.SchemeTypeIntensity
        Dim file = Path.Combine(_folder, "table.json")
        ColorSchemeStore.Save(scheme, file)

        Dim loaded = ColorSchemeStore.Load(file)
        Assert.False(loaded.HasStops)
        Assert.Equal(ColorScheme.SchemeTypeIntensity, loaded.SchemeType)
        Assert.Equal(scheme.Entries.Select(Function(c) c.ToArgb()), loaded.Entries.Select(Function(c) c.ToArgb()))
    End Sub

    <Fact>
    Public Sub LoadFolderReportsABrokenFileAndLoadsTheRest()
        ColorSchemeStore.Save(ColorScheme.FromStops("Good", NineStops()), Path.Combine(_folder, "good.json"))
        ' A JSON object holding only a name, so Load has no colours to read from this file.
        File.WriteAllText(Path.Combine(_folder, "broken.json"), "{ ""name"": ""Broken"" }")
        Dim errors As New List(Of String)

        Dim loaded = ColorSchemeStore.LoadFolder(_folder, errors)

        Assert.Equal({"Good"}, loaded.Select(Function(s) s.Name).ToArray())
        Assert.Single(errors)
        ' Each error begins with the file name followed by a colon and a space. The other file
        ' still loads.
        Assert.StartsWith("broken.json: ", errors(0))
    End Sub
End Class
