''' <summary>
''' What a project's configuration.json holds: the project name, its description and named
''' sections, each a Dictionary(Of String, Object) of plain JSON values (numbers, booleans, strings,
''' lists and dictionaries).
''' </summary>
Public NotInheritable Class ProjectConfig
    Private Const KeyProjectName As String = "project_name"
    Private Const KeyDescription As String = "description"

    Private ReadOnly _sections As New Dictionary(Of String, Dictionary(Of String, Object))

    Public Property ProjectName As String = ""
    Public Property Description As String = ""

    Public Function ContainsKey(section As String) As Boolean
        Return _sections.ContainsKey(section)
    End Function

    ''' <summary>
    ''' The named section; a missing one is created empty and kept, so values written to it are
    ''' saved.
    ''' </summary>
    Public Function GetSection(section As String) As Dictionary(Of String, Object)
        Dim result As Dictionary(Of String, Object) = Nothing
        If Not _sections.TryGetValue(section, result) Then
            result = New Dictionary(Of String, Object)
            _sections(section) = result
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes the configuration as JSON (UTF-8 without a byte order mark); the folder must exist.
    ''' </summary>
    Public Sub Save(filePath As String)
        Dim root As New Dictionary(Of String, Object)
        root(KeyProjectName) = ProjectName
        root(KeyDescription) = Description
        For Each pair In _sections
            root(pair.Key) = pair.Value
        Next
        Dim serializer As New JavaScriptSerializer()
        serializer.MaxJsonLength = Integer.MaxValue
        File.WriteAllText(filePath, serializer.Serialize(root), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Reads a configuration written by Save. Every top-level JSON object becomes a section; JSON
    ''' lists come back as Object() and numbers as Integer, Decimal or Double.
    ''' </summary>
    Public Shared Function Load(filePath As String) As ProjectConfig
        Dim serializer As New JavaScriptSerializer()
        serializer.MaxJsonLength = Integer.MaxValue
        Dim root = TryCast(serializer.DeserializeObject(File.ReadAllText(filePath, Encoding.UTF8)), Dictionary(Of String, Object))
        If root Is Nothing Then Throw New InvalidDataException("Not a project configuration (a JSON object was expected): " & filePath)
        Dim config As New ProjectConfig()
        For Each pair In root
            Dim section = TryCast(pair.Value, Dictionary(Of String, Object))
            If section IsNot Nothing Then
                config._sections(pair.Key) = section
            ElseIf pair.Key = KeyProjectName AndAlso pair.Value IsNot Nothing Then
                config.ProjectName = Convert.ToString(pair.Value, CultureInfo.InvariantCulture)
            ElseIf pair.Key = KeyDescription AndAlso pair.Value IsNot Nothing Then
                config.Description = Convert.ToString(pair.Value, CultureInfo.InvariantCulture)
            End If
        Next
        Return config
    End Function
End Class
