' Persists three text settings as a flat JSON object in a per-user application-data file. Load
' starts from empty-string defaults and overwrites each property through ReadText, while Save
' writes the same keys back, so both depend on the shared key constants. Both swallow every
' exception, so Load always returns an instance and Save never reports failure.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web.Script.Serialization

Public NotInheritable Class AppSettings
    Private Const KeyRootFolder As String = "last_root_folder"
    Private Const KeyProjectName As String = "last_project_name"
    Private Const KeyProjectRoot As String = "project_root"

    Public Property LastRootFolder As String = ""
    Public Property LastProjectName As String = ""
    Public Property ProjectRoot As String = ""

    Private Shared Function SettingsFilePath() As String
        Return Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "2D_wave_sim_V01",
        "settings.json")
    End Function

    ''' <summary>
    ''' Loads settings if file exists; otherwise returns defaults.
    ''' </summary>
    Public Shared Function Load() As AppSettings
        Dim s As New AppSettings()
        Try
            Dim p As String = SettingsFilePath()
            ' A missing file is the normal first-run case and yields the empty-string defaults.
            If Not File.Exists(p) Then Return s

            Dim serializer As New JavaScriptSerializer()
            Dim txt As String = File.ReadAllText(p, Encoding.UTF8)
            ' Anything other than a top-level JSON object, such as an array or a bare value, fails
            ' the cast and leaves the defaults.
            Dim root = TryCast(serializer.DeserializeObject(txt), Dictionary(Of String, Object))
            If root Is Nothing Then Return s

            ' If an exception occurs partway through, properties already read keep their file
            ' values and the rest stay empty.
            s.LastRootFolder = ReadText(root, KeyRootFolder)
            s.LastProjectName = ReadText(root, KeyProjectName)
            s.ProjectRoot = ReadText(root, KeyProjectRoot)
        Catch
            ' Ignore; return whatever we have (defaults).
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Saves settings to JSON. Never throws; errors are swallowed silently.
    ''' </summary>
    Public Sub Save()
        Try
            Dim p As String = SettingsFilePath()
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            Dim dict As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
                {KeyRootFolder, LastRootFolder},
                {KeyProjectName, LastProjectName},
                {KeyProjectRoot, ProjectRoot}
        }
            Dim serializer As New JavaScriptSerializer()
            Dim json As String = serializer.Serialize(dict)
            ' Written without a byte-order mark; the UTF-8 read in Load accepts the file either
            ' way.
            System.IO.File.WriteAllText(p, json, New UTF8Encoding(False))
        Catch
            ' Ignore; settings are optional.
        End Try
    End Sub

    ''' <summary>
    ''' A missing key or a JSON null gives an empty string; other values are converted to text, so a
    ''' stored number 5 comes back as "5".
    ''' </summary>
    Private Shared Function ReadText(root As Dictionary(Of String, Object), key As String) As String
        Dim v As Object = Nothing
        If root.TryGetValue(key, v) AndAlso v IsNot Nothing Then
            Return Convert.ToString(v)
        End If
        Return ""
    End Function
End Class
