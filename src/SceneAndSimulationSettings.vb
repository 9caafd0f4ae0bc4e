' Converts the "scene" and "simulation" sections of a project configuration to and from typed
' settings objects. Each FromConfig starts from the property defaults and, only when its section
' exists, replaces every property with the value under its key, giving each key a fallback and,
' for numbers, a lower and upper bound. Each ToConfig writes every property back under the same
' keys. Private helpers read text and booleans and fall back on missing, null or wrongly typed
' entries. SceneSettings also converts the image path between an absolute form and a form relative
' to the project folder.
Option Strict On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class SceneSettings
    ''' <summary>
    ''' Key of the configuration section that FromConfig reads and ToConfig writes.
    ''' </summary>
    Public Const SectionName As String = "scene"
    ''' <summary>
    ''' The two texts stored under "mode" to record UseImage; only ModeImage turns UseImage on.
    ''' </summary>
    Public Const ModeImage As String = "image"
    Public Const ModeUserDefined As String = "user_defined"
    Public Const DefaultWidth As Integer = 1920
    Public Const DefaultHeight As Integer = 1080
    Public Const DefaultDampingEdgeSize As Integer = 64
    Public Const MinCanvasSize As Integer = 8
    Public Const MaxCanvasSize As Integer = 16384
    Public Const MaxDampingEdgeSize As Integer = 8192
    Public Const DefaultImageSourceScale As Double = 1.0R
    Public Const MaxImageSourceScale As Double = 1000.0R
    Public Const DefaultBackgroundRefractiveIndex As Double = 1.0R
    Public Const MinBackgroundRefractiveIndex As Double = 1.0R
    Public Const MaxBackgroundRefractiveIndex As Double = 2.55R

    ''' <summary>
    ''' Not stored as a Boolean: ToConfig writes it as ModeImage or ModeUserDefined under "mode".
    ''' </summary>
    Public Property UseImage As Boolean = False
    ''' <summary>
    ''' Holds the "image_file" text exactly as read; ToFullPath and ToStoredPath convert between it
    ''' and a path on disk.
    ''' </summary>
    Public Property ImageFile As String = ""
    Public Property UserWidth As Integer = DefaultWidth
    Public Property UserHeight As Integer = DefaultHeight
    Public Property DampingEdgeEnabled As Boolean
    Public Property DampingEdgeSize As Integer = DefaultDampingEdgeSize
    Public Property UseSources As Boolean = False
    Public Property ImageSourceScale As Double = DefaultImageSourceScale
    Public Property UseObjectSources As Boolean
    Public Property BackgroundRefractiveIndex As Double = DefaultBackgroundRefractiveIndex

    Public Shared Function FromConfig(config As ProjectConfig) As SceneSettings
        Dim settings As New SceneSettings()
        ' With no scene section every property keeps its default, and the config is left
        ' untouched.
        If Not config.ContainsKey(SectionName) Then Return settings
        Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
        ' The comparison is exact and case-sensitive, so "Image", any other text or a missing key
        ' all give UseImage False.
        settings.UseImage = ReadText(section, "mode", ModeUserDefined) = ModeImage
        settings.ImageFile = ReadText(section, "image_file", "")
        settings.UserWidth = ReadInt(section, "user_width", DefaultWidth, MinCanvasSize, MaxCanvasSize)
        settings.UserHeight = ReadInt(section, "user_height", DefaultHeight, MinCanvasSize, MaxCanvasSize)
        settings.DampingEdgeEnabled = ReadBool(section, "damping_edge_enabled", False)
        ' The lower bound passed here is 1, not 0, unlike ImageSourceScale below.
        settings.DampingEdgeSize = ReadInt(section, "damping_edge_size_px", DefaultDampingEdgeSize, 1, MaxDampingEdgeSize)
        settings.UseSources = ReadBool(section, "use_sources", False)
        ' Bounds are 0 to MaxImageSourceScale, so 0 is an accepted scale.
        settings.ImageSourceScale = ReadDouble(section, "image_source_scale", DefaultImageSourceScale, 0.0R, MaxImageSourceScale)
        settings.UseObjectSources = ReadBool(section, "use_object_sources", False)
        ' Bounds are MinBackgroundRefractiveIndex to MaxBackgroundRefractiveIndex, 1.0 to 2.55.
        settings.BackgroundRefractiveIndex = ReadDouble(section, "background_refractive_index", DefaultBackgroundRefractiveIndex, MinBackgroundRefractiveIndex, MaxBackgroundRefractiveIndex)
        Return settings
    End Function

    Public Sub ToConfig(config As ProjectConfig)
        ' Every key is assigned, so existing values in the section are overwritten.
        Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
        section("mode") = If(Me.UseImage, ModeImage, ModeUserDefined)
        section("image_file") = Me.ImageFile
        section("user_width") = Me.UserWidth : section("user_height") = Me.UserHeight
        section("damping_edge_enabled") = Me.DampingEdgeEnabled
        section("damping_edge_size_px") = Me.DampingEdgeSize
        section("use_sources") = Me.UseSources
        section("image_source_scale") = Me.ImageSourceScale
        section("use_object_sources") = Me.UseObjectSources
        section("background_refractive_index") = Me.BackgroundRefractiveIndex
    End Sub

    ''' <summary>
    ''' Makes fullPath relative when it lies inside projectFolder, for example folder "C:\Proj" and
    ''' path "C:\proj\img\a.png" give "img/a.png" on Windows; paths elsewhere, or an empty folder,
    ''' return fullPath unchanged.
    ''' </summary>
    Public Shared Function ToStoredPath(projectFolder As String, fullPath As String) As String
        If String.IsNullOrEmpty(projectFolder) Then Return fullPath
        ' Trimming and then adding one separator makes "C:\Proj" and "C:\Proj\" give the same
        ' root, and stops "C:\Project2\x" from matching "C:\Proj".
        Dim root As String = projectFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            ' Backslashes become forward slashes in the stored text; ToFullPath reverses this.
            Return fullPath.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c)
        End If
        Return fullPath
    End Function
    ''' <summary>
    ''' Inverse of ToStoredPath: empty text gives "", a rooted path is returned unchanged, and a
    ''' relative one, such as "img/a.png", is joined to projectFolder after its slashes are turned
    ''' into the platform separator.
    ''' </summary>
    Public Shared Function ToFullPath(projectFolder As String, storedPath As String) As String
        If String.IsNullOrEmpty(storedPath) Then Return ""
        If Path.IsPathRooted(storedPath) Then Return storedPath
        Return Path.Combine(projectFolder, storedPath.Replace("/"c, Path.DirectorySeparatorChar))
    End Function
    Private Shared Function ReadText(section As Dictionary(Of String, Object), key As String, fallback As String) As String
        Dim value As Object = Nothing
        ' Any non-null value is turned into text with invariant culture, so a number stored under
        ' a text key still reads, for example 5 gives "5"; a null entry gives the fallback.
        If section.TryGetValue(key, value) AndAlso value IsNot Nothing Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
        Return fallback
    End Function
    Private Shared Function ReadBool(section As Dictionary(Of String, Object), key As String, fallback As Boolean) As Boolean
        Dim value As Object = Nothing
        ' Only a value that is already Boolean counts; the string "true" or the number 1 give the
        ' fallback.
        If section.TryGetValue(key, value) AndAlso TypeOf value Is Boolean Then Return Convert.ToBoolean(value)
        Return fallback
    End Function
End Class

Partial Public NotInheritable Class SimulationSettings
    Public Const SectionName As String = "simulation"
    Public Const DefaultSteps As Integer = 2500
    Public Const MaxSteps As Integer = 10000000
    Public Const MaxVisualizeEvery As Integer = 1000
    Public Const MaxVideoFps As Integer = 240
    Public Const DefaultVideoQuality As Integer = 70
    Public Const DefaultMaxStepsPerSecond As Integer = 200
    Public Const MaxMaxStepsPerSecond As Integer = 2000

    Public Property Steps As Integer = DefaultSteps
    Public Property VisualizeEvery As Integer = 2
    Public Property ExportField As Boolean = False
    Public Property ExportIntensity As Boolean = False
    Public Property PreviewField As Boolean = True
    Public Property PreviewIntensity As Boolean = True
    Public Property FieldColorScheme As String = "Default_Field"
    Public Property IntensityColorScheme As String = "Default_intensity"
    Public Property FieldBrightness As Double = 30.0R
    Public Property IntensityBrightness As Double = 30.0R
    Public Property FieldBlackLevel As Double = -0.05R
    Public Property IntensityBlackLevel As Double = 0.0R
    Public Property SourceFrequencyScale As Double = 2.0R
    Public Property VideoFps As Integer = 60
    Public Property VideoQuality As Integer = DefaultVideoQuality
    Public Property ClipSteps As Boolean = False
    Public Property MaxStepsPerSecond As Integer = DefaultMaxStepsPerSecond
    Public Property UseGpu As Boolean = False
    Public Property Use4thOrderLaplacian As Boolean = True
    Public Property WaveSpeedC As Double = 1.0R
    Public Property TimeDecayFactor As Double = 10.0R
    Public Property IntensityScale As Double = 1.0R

    ''' <summary>
    ''' A shallow copy is enough because every property is a value type or an immutable String, so
    ''' changing the copy leaves the original as it was.
    ''' </summary>
    Public Function Clone() As SimulationSettings
        Return DirectCast(MemberwiseClone(), SimulationSettings)
    End Function
    Public Shared Function FromConfig(config As ProjectConfig) As SimulationSettings
        Dim settings As New SimulationSettings()
        ' With no simulation section every property keeps its default.
        If Not config.ContainsKey(SectionName) Then Return settings
        Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
        ' Steps are read within 1 to MaxSteps, and VisualizeEvery below within 1 to
        ' MaxVisualizeEvery.
        settings.Steps = ReadInt(section, "steps", DefaultSteps, 1, MaxSteps)
        settings.VisualizeEvery = ReadInt(section, "visualize_every", 2, 1, MaxVisualizeEvery)
        settings.ExportField = ReadBool(section, "export_field", False)
        settings.ExportIntensity = ReadBool(section, "export_intensity", False)
        settings.PreviewField = ReadBool(section, "preview_field", True)
        settings.PreviewIntensity = ReadBool(section, "preview_intensity", True)
        settings.FieldColorScheme = ReadText(section, "field_color_scheme", "Default_Field")
        settings.IntensityColorScheme = ReadText(section, "intensity_color_scheme", "Default_intensity")
        ' Brightness bounds start at 0.0001, so 0 is never accepted as a brightness.
        settings.FieldBrightness = ReadDouble(section, "field_brightness", 30.0R, 0.0001R, 100000.0R)
        settings.IntensityBrightness = ReadDouble(section, "intensity_brightness", 30.0R, 0.0001R, 100000.0R)
        ' Black levels are read within -10 to 1, which allows the negative field default of -0.05.
        settings.FieldBlackLevel = ReadDouble(section, "field_black_level", -0.05R, -10.0R, 1.0R)
        settings.IntensityBlackLevel = ReadDouble(section, "intensity_black_level", 0.0R, -10.0R, 1.0R)
        settings.SourceFrequencyScale = ReadDouble(section, "source_frequency_scale", 2.0R, 0.0R, 1000.0R)
        settings.VideoFps = ReadInt(section, "video_fps", 60, 1, MaxVideoFps)
        ' Quality is read within 1 to 100, frames per second above within 1 to MaxVideoFps.
        settings.VideoQuality = ReadInt(section, "video_quality", DefaultVideoQuality, 1, 100)
        settings.ClipSteps = ReadBool(section, "clip_steps", False)
        ' Bounds are 1 to MaxMaxStepsPerSecond, which is 2000.
        settings.MaxStepsPerSecond = ReadInt(section, "max_steps_per_second", DefaultMaxStepsPerSecond, 1, MaxMaxStepsPerSecond)
        settings.UseGpu = ReadBool(section, "use_gpu", False)
        settings.Use4thOrderLaplacian = ReadBool(section, "use_4th_order_laplacian", False)
        settings.WaveSpeedC = ReadDouble(section, "wave_speed_c", 0.563R, 0.000001R, 1000000.0R)
        settings.TimeDecayFactor = ReadDouble(section, "time_decay_factor", 10.0R, 1.0R, 100.0R)
        settings.IntensityScale = ReadDouble(section, "intensity_scale", 1.0R, 0.0000001R, 1000000.0R)
        Return settings
    End Function

    Public Sub ToConfig(config As ProjectConfig)
        Dim section As Dictionary(Of String, Object) = config.GetSection(SectionName)
        ' Several keys are written per line with colons; every property has exactly one key,
        ' matching the names FromConfig reads.
        section("steps") = Me.Steps : section("visualize_every") = Me.VisualizeEvery
        section("export_field") = Me.ExportField : section("export_intensity") = Me.ExportIntensity
        section("preview_field") = Me.PreviewField : section("preview_intensity") = Me.PreviewIntensity
        section("field_color_scheme") = Me.FieldColorScheme : section("intensity_color_scheme") = Me.IntensityColorScheme
        section("field_brightness") = Me.FieldBrightness : section("intensity_brightness") = Me.IntensityBrightness
        section("field_black_level") = Me.FieldBlackLevel : section("intensity_black_level") = Me.IntensityBlackLevel
        section("source_frequency_scale") = Me.SourceFrequencyScale
        section("video_fps") = Me.VideoFps : section("video_quality") = Me.VideoQuality
        section("clip_steps") = Me.ClipSteps : section("max_steps_per_second") = Me.MaxStepsPerSecond
        section("use_gpu") = Me.UseGpu : section("use_4th_order_laplacian") = Me.Use4thOrderLaplacian
        section("wave_speed_c") = Me.WaveSpeedC : section("time_decay_factor") = Me.TimeDecayFactor
        section("intensity_scale") = Me.IntensityScale
    End Sub

    Private Shared Function ReadText(section As Dictionary(Of String, Object), key As String, fallback As String) As String
        Dim value As Object = Nothing
        ' Same rule as SceneSettings.ReadText: any non-null value becomes invariant-culture text,
        ' otherwise the fallback.
        If section.TryGetValue(key, value) AndAlso value IsNot Nothing Then Return Convert.ToString(value, CultureInfo.InvariantCulture)
        Return fallback
    End Function
    Private Shared Function ReadBool(section As Dictionary(Of String, Object), key As String, fallback As Boolean) As Boolean
        Dim value As Object = Nothing
        ' Same rule as SceneSettings.ReadBool: only a stored Boolean is used, anything else gives
        ' the fallback.
        If section.TryGetValue(key, value) AndAlso TypeOf value Is Boolean Then Return Convert.ToBoolean(value)
        Return fallback
    End Function
End Class
