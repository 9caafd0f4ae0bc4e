' Holds the main window's state: the colour scheme, the open project, the scene and simulation
' settings, the status, output paths and last frames of a run, and the probe and source lists. The
' constructor raises all four loading flags, runs InitializeComponent, lowers the flags, and only
' then creates the settings objects, lists and strings. Two native functions are declared for the
' class's use: a shell32 call that makes a shell item from a path, and a gdi32 call that frees a
' GDI handle.
Imports System.IO
Imports System.Drawing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Color scheme"
    Private _current As ColorScheme
    Private _dirty As Boolean
    Private _previewScheme As ColorScheme
    Private _updatingRadios As Boolean
    Private _stopButtons() As Button
    Private _picker As ColorPickerControl
    Private _outputPreviewPic As PictureBox
    Private _outputPreviewIsVideo As Boolean
    Private Const ThumbWidth As Integer = 120
    Private Const ThumbHeight As Integer = 16
#End Region
    Private _project As Project
    Private _projectDirty As Boolean
    Private _rootBlinkOn As Boolean
    Private _clearingFileListSelection As Boolean
    Private _scene As SceneSettings
    Private _loadingScene As Boolean
    Private _sceneImage As Bitmap
    Private _emptyPreview As Bitmap
    Private ReadOnly _sceneTip As ToolTip
    Private _simulation As SimulationSettings
    Private _loadingSim As Boolean
    Private _runner As SimulationRunner
    Private _simStatus As String
    Private _fieldVideoFile As String      ' path of the last field video
    Private _intensityVideoFile As String      ' path of the last intensity video
    Private _runInfo As String
    Private _paused As Boolean
    Private _stopRequested As Boolean
    Private _progressText As String
    Private _lastStepsDone As Integer
    Private _lastFieldLut As Integer()
    Private _lastIntensityLut As Integer()
    Private _lastFullFieldFrame As Bitmap
    Private _lastFullIntensityFrame As Bitmap
    Private _picField As PictureBox
    Private _picIntensity As PictureBox
    Private _glowEdgesImage As Bitmap
    Private _glowOverlayCache As Bitmap     ' cached overlay layer
    Private _glowOverlayCacheSize As Size   ' resolution the cache was rendered at
    Private _picSource As PictureBox
    Private _picProbe As PictureBox
    Private _hasRun As Boolean
    Private Const FVM_ICON = 1
    Private Const FVM_DETAILS = 4

    ''' <summary>
    ''' Order matters here. The flags go up before InitializeComponent, which assigns the designer's
    ''' values to controls and can raise their change events. The settings fields are only created
    ''' after that call, so any handler that ran during it would still find them set to Nothing.
    ''' </summary>
    Public Sub New()
        ' The designer's values are no user edits: the handlers ignore them as they do while loading.
        _loadingScene = True : _loadingSim = True : _loadingProbe = True : _loadingSource = True
        InitializeComponent()
        ' The flags come down only after InitializeComponent returns. Every event raised while the
        ' designer sets control values therefore falls inside the guarded span, and later edits
        ' are treated as real changes.
        _loadingScene = False : _loadingSim = False : _loadingProbe = False : _loadingSource = False
        ' The fields that the code reads before any project is open.
        _sceneTip = New ToolTip()
        _probeTraces = New List(Of ProbeTrace)
        _sourceRandom = New Random()
        _simStatus = ""
        _fieldVideoFile = ""
        _intensityVideoFile = ""
        _scene = New SceneSettings()
        _simulation = New SimulationSettings()
        _probes = NewProbeList()
        _sources = New List(Of SourceSettings)
        _editing = New SourceSettings()
        ' The source list starts empty, so -1 cannot refer to any entry. _editing is a fresh
        ' SourceSettings that has not been added to _sources, which means the editor starts on an
        ' object that belongs to no list slot.
        _currentSourceIndex = -1
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlPreview As Panel
    Friend WithEvents Label57 As Label
    Friend WithEvents lstScenes As ListView
    Friend WithEvents colSceneName As ColumnHeader
    Friend WithEvents colSceneCreated As ColumnHeader
    Friend WithEvents btnOpenImageFolder2 As Button
    Friend WithEvents btnViewVIdeoInPlayer2 As Button
    Friend WithEvents btnOpenVIdeoFolder2 As Button
    Friend WithEvents lblPreview As Label
    Friend WithEvents btnDeleteVideos As Button
    Friend WithEvents btnDeleteImages As Button
    Friend WithEvents btnCopyToClipboard As Button
    Friend WithEvents btnShareWithEditors As Button
    Friend WithEvents chkUse4thOrderLaplacian As CheckBox
    Friend WithEvents lblInfo As Label
    Friend WithEvents btnRenameVideo As Button
    Friend WithEvents picPreviewSource As PictureBox
    Friend WithEvents chkAutoRescaleSourceOn As CheckBox
    Friend WithEvents numSimulationSteps As NumericUpDown
    Friend WithEvents Label59 As Label
    Friend WithEvents Label58 As Label
    Friend WithEvents Label60 As Label
    Friend WithEvents Label61 As Label
    Friend WithEvents numTimeDecayFactor As NumericUpDown
    Friend WithEvents Label62 As Label
    Friend WithEvents Label63 As Label
    Friend WithEvents numFieldScaling2 As NumericUpDown
    Friend WithEvents chkDiplayOverlayInField As CheckBox
    Friend WithEvents Label64 As Label
    Friend WithEvents numIntensityScaling2 As NumericUpDown
    Friend WithEvents chkDiplayOverlayInIntensity As CheckBox
    Friend WithEvents numBrightnessIntensityOverlay As NumericUpDown
    Friend WithEvents numBrightnessFieldOverlay As NumericUpDown
    Friend WithEvents Label66 As Label
    Friend WithEvents Label65 As Label
    Friend WithEvents pnlPreviewIntensityProps As Panel
    Friend WithEvents chkExportVideoIntensity2 As CheckBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents chkExportVideoField2 As CheckBox
    Friend WithEvents InfoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnSaveConfiguration2 As Button
    Friend WithEvents btnDescription As Button
    Friend WithEvents btnPickRoot As Button
    Friend WithEvents numClipStepsTo As NumericUpDown
    Friend WithEvents Label67 As Label
    Friend WithEvents chkClipSteps As CheckBox

    Private Const ProbeCount As Integer = 2
    Private _probes As List(Of ProbeSettings)
    Private _probeUi As ProbeControlSet()
    Private _loadingProbe As Boolean
    Private _pickStep As Integer
    Private _pickIndex As Integer
    Private _pickHover As Point?
    Private _runProbes As List(Of ProbeSettings)
    Private _runCanvas As Size
    Private _runSteps As Integer
    Private ReadOnly _probeTraces As List(Of ProbeTrace)
    Private _sources As List(Of SourceSettings)
    Private _currentSourceIndex As Integer
    Private _editing As SourceSettings
    Private _loadingSource As Boolean
    Private _syncingSourceList As Boolean
    Private _sourcePicking As Boolean
    Private _pickSourceButtonText As String
    Private ReadOnly _sourceRandom As Random
    Private _sourceSaveButtonDefaultBackColor As Color
    Private Const SourceCheckWidth As Integer = 22

    ''' <summary>
    ''' With PreserveSig set to False, the marshaler turns a failing HRESULT into a thrown exception
    ''' instead of returning it. A caller gets either a COM object in ppv, for the interface named
    ''' by riid, or an exception. It never gets a status code to check.
    ''' </summary>
    <Runtime.InteropServices.DllImport(
       "shell32.dll",
       CharSet:=Runtime.InteropServices.CharSet.Unicode,
       PreserveSig:=False)>
    Private Shared Sub SHCreateItemFromParsingName(
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> path As String,
        pbc As IntPtr,
        <Runtime.InteropServices.In> ByRef riid As Guid,
        <Runtime.InteropServices.Out, Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Interface)>
        ByRef ppv As Object)
    End Sub

    ''' <summary>
    ''' Frees a GDI object handle and returns False if the handle could not be freed. The .NET
    ''' garbage collector does not reclaim such handles, so each one obtained must be passed here
    ''' exactly once.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function
End Class
