''' <summary>
''' Wraps a project folder and its loaded configuration, deriving the project's name, parent root
''' folder and fixed subfolder paths from the folder path alone. The config's project name is
''' overwritten with the folder name at construction and again before each save, so a renamed folder
''' takes precedence over the stored name.
''' </summary>
Public NotInheritable Class Project
    Private ReadOnly _folderPath As String
    Private ReadOnly _config As ProjectConfig

    Friend Sub New(folderPath As String, config As ProjectConfig)
        _folderPath = folderPath
        _config = config
        ' Ensure config knows about the current name (in case folder was renamed).
        _config.ProjectName = Me.Name
    End Sub

    Public ReadOnly Property Name As String
        Get
            ' The name is the last path segment, e.g. "C:\Root\Demo" gives "Demo"; a trailing
            ' separator would make it empty.
            Return System.IO.Path.GetFileName(_folderPath)
        End Get
    End Property

    Public ReadOnly Property FolderPath As String
        Get
            Return _folderPath
        End Get
    End Property

    Public ReadOnly Property RootFolder As String
        Get
            Dim parent = System.IO.Path.GetDirectoryName(_folderPath)
            ' GetDirectoryName returns Nothing for a drive root, which becomes an empty string
            ' here; for "C:\Root\Demo" the result is "C:\Root".
            Return If(parent, String.Empty)
        End Get
    End Property

    Public ReadOnly Property Config As ProjectConfig
        Get
            Return _config
        End Get
    End Property

    Public ReadOnly Property ConfigFilePath As String
        Get
            Return System.IO.Path.Combine(_folderPath, ProjectStore.ConfigFileName)
        End Get
    End Property

    Public ReadOnly Property AssetsFolder As String
        Get
            Return System.IO.Path.Combine(_folderPath, "assets")
        End Get
    End Property

    Public ReadOnly Property OutputFramesFolder As String
        Get
            Return System.IO.Path.Combine(_folderPath, "output_frames")
        End Get
    End Property

    Public ReadOnly Property OutputVideoFolder As String
        Get
            Return System.IO.Path.Combine(_folderPath, "output_video")
        End Get
    End Property

    Public ReadOnly Property SceneImageFolder As String
        Get
            Return System.IO.Path.Combine(_folderPath, "scene_images")
        End Get
    End Property

    Public Sub Save()
        ' Keep config's project_name in sync with the folder name.
        _config.ProjectName = Me.Name
        ' Written into the project folder under the store's config file name, after the name sync
        ' above.
        _config.Save(ConfigFilePath)
    End Sub
End Class
