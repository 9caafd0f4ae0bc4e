Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Persistence layer for the color scheme editor: one JSON file per colour scheme in
''' the <c>ColorSchemeList</c> folder.
'''
''' <para>The format is deliberately plain and human-readable so that scheme
''' files can be inspected, edited and shared by hand:</para>
'''
''' <code lang="json">
''' {
'''   "name": "My Scheme",
'''   "origin": "Created with the color scheme editor",
'''   "bits_per_channel": 8,
'''   "entry_count": 255,
'''   "colors": [
'''     [0,0,0], [0,0,29], [0,0,59], [0,0,88], [0,0,118], [0,0,147], [0,0,177], [0,0,207]
'''   ]
''' }
''' </code>
'''
''' <para>Each row inside the square brackets carries eight colours and the
''' rows are comma separated, so the whole palette stays compact and
''' readable. The loader reads <c>name</c>, <c>origin</c>, an optional
''' <c>category</c>, an optional <c>scheme_type</c> (<c>field</c> or
''' <c>intensity</c>), the <c>colors</c> list and an optional <c>stops</c>
''' list (the nine interpolation stops).</para>
''' </summary>
Public NotInheritable Class ColorSchemeStore

    ''' <summary>Name of the folder that stores the schemes.</summary>
    Public Const SchemeFolderName As String = "ColorSchemeList"

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The default schemes folder. Starting at the executable's
    ''' folder, up to five levels are searched for a *.vbproj file; when a
    ''' <c>ColorSchemeList</c> folder exists next to it, that folder is used.
    ''' Otherwise the <c>ColorSchemeList</c> folder next to the executable is
    ''' used and created if it does not exist.</summary>
    Public Shared Function FindDefaultFolder() As String
        Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim result As String = Path.Combine(exeDir, SchemeFolderName)
        Try
            Dim dir = New DirectoryInfo(exeDir)
            ' Five levels: the executable folder and four parents.
            For i As Integer = 0 To 4
                If dir Is Nothing Then Exit For
                ' The first folder holding a .vbproj ends the search, even when it has no
                ' ColorSchemeList folder.
                If dir.GetFiles("*.vbproj").Length > 0 Then
                    Dim folder As String = Path.Combine(dir.FullName, SchemeFolderName)
                    If Directory.Exists(folder) Then result = folder
                    Exit For
                End If
                dir = dir.Parent
            Next
            If Not Directory.Exists(result) Then
                Directory.CreateDirectory(result)
            End If
        Catch
            ' The scheme folder is optional.
        End Try
        Return result
    End Function

    ''' <summary>Loads a single colour scheme from a JSON file.</summary>
    Public Shared Function Load(ByVal filePath As String) As ColorScheme
        Dim json As String = File.ReadAllText(filePath, Encoding.UTF8)
        Dim serializer = New JavaScriptSerializer()
        ' Raised from the serializer's small default limit so that large palettes do not throw.
        serializer.MaxJsonLength = Integer.MaxValue

        ' JavaScriptSerializer returns a Dictionary for a JSON object; an array or scalar at top
        ' level casts to Nothing.
        Dim root = TryCast(serializer.DeserializeObject(json),
                           Dictionary(Of String, Object))
        If root Is Nothing Then
            Throw New InvalidDataException("Not a color scheme file " &
                                            "(a JSON object was expected).")
        End If

        Dim name As String = GetString(root, "name",
                                       Path.GetFileNameWithoutExtension(filePath))
        Dim colors As List(Of Color) = Nothing
        If root.ContainsKey("colors") Then colors = ParseColorList(root("colors"))
        Dim stops As List(Of Color) = Nothing
        If root.ContainsKey("stops") Then stops = ParseColorList(root("stops"))
        ' A stops list is kept only with exactly nine entries; any other count is dropped
        ' silently, so such a file then needs a usable colors list or it fails to load.
        If stops IsNot Nothing AndAlso stops.Count <> ColorScheme.StopCount Then stops = Nothing

        Dim scheme As ColorScheme
        ' A colors list with fewer than two entries counts as absent, and the scheme is
        ' interpolated from the stops instead.
        If colors IsNot Nothing AndAlso colors.Count >= 2 Then
            ' The full palette is present: use it directly
            ' (any entry count of at least 2).
            scheme = New ColorScheme(name, colors)
        ElseIf stops IsNot Nothing Then
            ' No usable palette: interpolate one from the nine stops.
            scheme = ColorScheme.FromStops(name, stops)
        Else
            Throw New InvalidDataException("The file contains no usable " &
                                            "'colors' list.")
        End If
        ' Valid stops are attached even when the full palette was used, so saving again writes
        ' both lists back out.
        If stops IsNot Nothing Then scheme.AttachStops(stops)
        scheme.Origin = GetString(root, "origin", scheme.Origin)
        scheme.Category = GetString(root, "category", scheme.Category)
        scheme.SchemeType = NormalizeSchemeType(
            GetString(root, "scheme_type", scheme.SchemeType))
        scheme.FilePath = filePath
        Return scheme
    End Function

    ''' <summary>Loads all schemes from a folder.</summary>
    ''' <param name="folder">The folder to read; a <c>Nothing</c> or non-existing
    ''' folder simply yields an empty list.</param>
    ''' <param name="errors">Receives one message per scheme that could not be
    ''' read. May be <c>Nothing</c>.</param>
    Public Shared Function LoadFolder(ByVal folder As String,
                                      ByVal errors As List(Of String)) _
                                      As List(Of ColorScheme)
        Dim result As New List(Of ColorScheme)()
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then
            Return result
        End If
        Dim files As New List(Of String)(Directory.GetFiles(folder, "*.json"))
        ' Sorted so the order is the same whatever order the file system returns.
        files.Sort(StringComparer.OrdinalIgnoreCase)
        For Each file As String In files
            Try
                ' A broken file is reported and skipped; it does not stop the rest of the folder
                ' from loading.
                result.Add(Load(file))
            Catch ex As Exception
                If errors IsNot Nothing Then
                    errors.Add(Path.GetFileName(file) & ": " & ex.Message)
                End If
            End Try
        Next
        Return result
    End Function

    ''' <summary>Saves a colour scheme as JSON (writes the whole palette; the
    ''' folder is created if it does not exist).</summary>
    Public Shared Sub Save(ByVal scheme As ColorScheme, ByVal filePath As String)
        If scheme Is Nothing Then Throw New ArgumentNullException("scheme")

        Dim builder = New StringBuilder()
        builder.AppendLine("{")
        builder.AppendLine("  ""name"": " & Quote(scheme.Name) & ",")
        builder.AppendLine("  ""origin"": " & Quote(scheme.Origin) & ",")
        ' Empty values are omitted, and the loader then keeps the ColorScheme defaults.
        If Not String.IsNullOrEmpty(scheme.Category) Then
            builder.AppendLine("  ""category"": " & Quote(scheme.Category) & ",")
        End If
        If Not String.IsNullOrEmpty(scheme.SchemeType) Then
            builder.AppendLine("  ""scheme_type"": " & Quote(scheme.SchemeType) & ",")
        End If
        builder.AppendLine("  ""bits_per_channel"": 8,")
        ' The loader never reads bits_per_channel or entry_count; they are written for readers of
        ' the file only.
        builder.AppendLine("  ""entry_count"": " & ColorScheme.EntryCount.ToString(
                           CultureInfo.InvariantCulture) & ",")
        If scheme.HasStops Then
            Dim stopItems As New List(Of String)()
            For Each [stop] As Color In scheme.Stops
                stopItems.Add(FormatRgb([stop]))
            Next
            builder.AppendLine("  ""stops"": [" & String.Join(", ", stopItems) & "],")
        End If
        Dim colors As Color() = scheme.Entries
        builder.AppendLine("  ""colors"": [")
        ' Eight colours per row; a 255-entry palette gives 32 rows, the last holding indices 248
        ' to 254.
        For row As Integer = 0 To colors.Length - 1 Step 8
            Dim rowEnd As Integer = Math.Min(row + 7, colors.Length - 1)
            Dim items As New List(Of String)()
            For i As Integer = row To rowEnd
                items.Add(FormatRgb(colors(i)))
            Next
            builder.Append("    ")
            builder.Append(String.Join(", ", items))
            ' Every row but the last gets a comma, because JSON does not allow a trailing comma.
            If rowEnd < colors.Length - 1 Then builder.Append(",")
            builder.AppendLine()
        Next
        builder.AppendLine("  ]")
        builder.AppendLine("}")

        Dim targetFolder As String = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrEmpty(targetFolder) Then
            Directory.CreateDirectory(targetFolder)
        End If
        ' The whole text goes to a .tmp file first, so a failed write leaves any existing scheme
        ' file unchanged.
        Dim tempPath As String = filePath & ".tmp"
        ' Written without a BOM; the loader's UTF-8 read accepts files with or without one.
        File.WriteAllText(tempPath, builder.ToString(), New UTF8Encoding(False))
        ' File.Move throws when the target exists, so the old file is deleted first.
        If File.Exists(filePath) Then File.Delete(filePath)
        File.Move(tempPath, filePath)
        scheme.FilePath = filePath
    End Sub

    ''' <summary>Turns a scheme name into a save-able file name.</summary>
    Public Shared Function SafeFileName(ByVal schemeName As String) As String
        If String.IsNullOrEmpty(schemeName) Then Return "color_scheme"
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        Dim builder = New StringBuilder()
        For Each c As Char In schemeName.Trim()
            If Array.IndexOf(invalid, c) >= 0 Then
                builder.Append("_"c)
            Else
                builder.Append(c)
            End If
        Next
        ' Trailing dots are stripped because Windows drops them from file names, e.g. "a/b."
        ' becomes "a_b".
        Dim result As String = builder.ToString().Trim().TrimEnd("."c)
        ' A name made only of spaces and dots ends up empty here.
        If result.Length = 0 Then result = "color_scheme"
        Return result
    End Function

    ''' <summary>
    ''' The file path that a scheme name maps to inside the given folder.
    ''' </summary>
    Public Shared Function PathFor(ByVal folder As String,
                                   ByVal schemeName As String) As String
        Return Path.Combine(folder, SafeFileName(schemeName) & ".json")
    End Function

    ' ========================================================================
    ' Small helpers
    ' ========================================================================

    ''' <summary>Normalises the <c>scheme_type</c> value to <c>field</c>,
    ''' <c>intensity</c> or the empty string (= scheme type not specified).</summary>
    Private Shared Function NormalizeSchemeType(ByVal value As String) As String
        ' Any unrecognised value becomes "", which Save then omits.
        If value Is Nothing Then Return ""
        Dim normalized As String = value.Trim().ToLowerInvariant()
        If normalized = "field" OrElse normalized = "intensity" Then
            Return normalized
        Else
            Return ""
        End If
    End Function

    Private Shared Function GetString(ByVal root As Dictionary(Of String, Object),
                                      ByVal key As String,
                                      ByVal fallback As String) As String
        Dim value As Object = Nothing
        ' A JSON null counts as missing and gives the fallback; numbers are converted invariantly,
        ' e.g. 3.5 gives "3.5".
        If root.TryGetValue(key, value) AndAlso value IsNot Nothing Then
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        Return fallback
    End Function

    ''' <summary>Parses a list of <c>[r, g, b]</c> triplets; values after the
    ''' first three of a triplet are ignored.</summary>
    Private Shared Function ParseColorList(ByVal node As Object) As List(Of Color)
        Dim sequence = TryCast(node, System.Collections.IEnumerable)
        ' A String is itself IEnumerable (of Char), so it has to be rejected explicitly.
        If sequence Is Nothing OrElse TypeOf node Is String Then
            Throw New InvalidDataException("Expected a list of [r,g,b] triplets.")
        End If
        Dim result As New List(Of Color)()
        For Each item As Object In sequence
            Dim triple = TryCast(item, System.Collections.IEnumerable)
            If triple Is Nothing OrElse TypeOf item Is String Then
                Throw New InvalidDataException("Expected a list of [r,g,b] triplets.")
            End If
            Dim buffer As New List(Of Integer)()
            For Each part As Object In triple
                ' Non-numeric values throw here, and values outside the Int32 range throw rather
                ' than clamp.
                buffer.Add(Convert.ToInt32(part, CultureInfo.InvariantCulture))
            Next
            If buffer.Count < 3 Then
                Throw New InvalidDataException("A color needs three values [r,g,b].")
            End If
            ' Out-of-range channels are clamped, e.g. [300,-5,128] becomes [255,0,128]; alpha is
            ' always 255.
            result.Add(Color.FromArgb(Clamp255(buffer(0)),
                                      Clamp255(buffer(1)),
                                      Clamp255(buffer(2))))
        Next
        Return result
    End Function

    Private Shared Function Clamp255(ByVal v As Integer) As Integer
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return v
    End Function

    Private Shared Function FormatRgb(ByVal c As Color) As String
        Return String.Format(CultureInfo.InvariantCulture, "[{0},{1},{2}]",
                             c.R, c.G, c.B)
    End Function

    Private Shared Function Quote(ByVal text As String) As String
        ' Nothing is written as "" to keep the file valid JSON; on reload this gives an empty
        ' name, not the file name.
        If text Is Nothing Then Return """"""
        Dim builder = New StringBuilder()
        builder.Append(""""c)
        For Each c As Char In text
            Select Case c
                Case """"c
                    builder.Append("\""")
                Case "\"c
                    builder.Append("\\")
                Case ControlChars.Lf
                    builder.Append("\n")
                Case ControlChars.Cr
                    builder.Append("\r")
                Case ControlChars.Tab
                    builder.Append("\t")
                Case Else
                    If c < " "c Then
                        builder.Append("\u")
                        builder.Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture))
                    Else
                        builder.Append(c)
                    End If
            End Select
        Next
        builder.Append(""""c)
        Return builder.ToString()
    End Function

End Class
