''' <summary>
''' Projects on disk: a project is a folder under a root folder, named after the project, that
''' holds configuration.json.
''' </summary>
Public NotInheritable Class ProjectStore
    Public Const ConfigFileName As String = "configuration.json"

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' "" when name can be a project's folder name, otherwise the reason why not.
    ''' </summary>
    Public Shared Function ValidateName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "Enter a project name."
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse name.IndexOfAny({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}) >= 0 Then
            Return "A project name can't hold any of the characters \ / : * ? "" < > |."
        End If
        If name.EndsWith(".", StringComparison.Ordinal) Then Return "A project name can't end with a dot."
        Return ""
    End Function

    ''' <summary>The root folder as a full path without a trailing separator.</summary>
    Public Shared Function NormalizeFolder(root As String) As String
        Dim full = Path.GetFullPath(root.Trim())
        Dim trimmed = full.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' A drive or file-system root keeps its separator.
        Return If(trimmed.Length = 0 OrElse trimmed.EndsWith(":", StringComparison.Ordinal), full, trimmed)
    End Function

    Public Shared Function FolderPathFor(root As String, name As String) As String
        Return Path.Combine(NormalizeFolder(root), name)
    End Function

    Public Shared Function IsProjectFolder(folder As String) As Boolean
        Return Not String.IsNullOrEmpty(folder) AndAlso File.Exists(Path.Combine(folder, ConfigFileName))
    End Function

    ''' <summary>
    ''' The names of the project folders directly under root, sorted; none when root is empty or
    ''' missing.
    ''' </summary>
    Public Shared Function ListProjects(root As String) As List(Of String)
        Dim names As New List(Of String)
        If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then Return names
        For Each folder In Directory.GetDirectories(root)
            If IsProjectFolder(folder) Then names.Add(Path.GetFileName(folder))
        Next
        names.Sort(StringComparer.OrdinalIgnoreCase)
        Return names
    End Function

    ''' <summary>
    ''' Makes the project folder under root (and root itself when missing) with a new
    ''' configuration, and gives the project.
    ''' </summary>
    Public Shared Function Create(root As String, name As String) As Project
        Dim folder = FolderPathFor(root, name)
        Directory.CreateDirectory(folder)
        Dim project As New Project(folder, New ProjectConfig())
        project.Save()
        Return project
    End Function

    ''' <summary>Reads a project folder's configuration.json into a Project.</summary>
    Public Shared Function Open(folder As String) As Project
        If Not IsProjectFolder(folder) Then
            Throw New InvalidOperationException("The folder is no project (it holds no " & ConfigFileName & "):" & vbCrLf & folder)
        End If
        Dim full = NormalizeFolder(folder)
        Return New Project(full, ProjectConfig.Load(Path.Combine(full, ConfigFileName)))
    End Function

    ''' <summary>
    ''' Moves the project folder to newName beside it and gives the new path; a name that is
    ''' taken, or that can't be a folder name, is refused.
    ''' </summary>
    Public Shared Function Rename(folder As String, newName As String) As String
        Dim issue = ValidateName(newName)
        If issue.Length > 0 Then Throw New ArgumentException(issue)
        Dim source = NormalizeFolder(folder)
        Dim target = Path.Combine(Path.GetDirectoryName(source), newName)
        If Directory.Exists(target) OrElse File.Exists(target) Then
            Throw New IOException("The name '" & newName & "' is already taken in " & Path.GetDirectoryName(source) & ".")
        End If
        Directory.Move(source, target)
        Return target
    End Function

    ''' <summary>Removes the project folder and all that it holds.</summary>
    Public Shared Sub Delete(folder As String)
        Directory.Delete(folder, True)
    End Sub
End Class
