' Two plain data holders pass state across a simulation run. SimulationJob gathers the inputs: the
' source bitmap and its size, settings, colour lookup tables, video output paths, probes, expanded
' source elements, preview size and overlay gains. SimulationResult carries back the status,
' message, step count, timing, written files, engine details and the final field and intensity
' frames.
Imports System.Drawing

Friend NotInheritable Class SimulationJob
    Public Image As Bitmap
    Public Width As Integer
    Public Height As Integer
    Public BackgroundRefractiveIndex As Double = 1.0R
    Public UseSources As Boolean
    Public SourceAmplitude As Double = 1.0R
    Public DampingEdge As Integer
    Public Settings As SimulationSettings
    Public FieldLut As Integer()
    Public IntensityLut As Integer()
    Public FieldVideoPath As String = ""
    Public IntensityVideoPath As String = ""
    Public Probes As List(Of ProbeSettings)
    Public ObjectSources As List(Of SourceElement)
    Public PreviewWidth As Integer
    Public PreviewHeight As Integer
    Public GlowOverlay As Bitmap
    Public FieldOverlayGain As Double
    Public IntensityOverlayGain As Double
End Class

Friend NotInheritable Class SimulationResult
    Public Status As SimulationStatus
    Public Message As String = ""
    Public StepsDone As Integer
    Public Elapsed As TimeSpan
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so code filling a result can call Add without
    ''' creating the list first.
    ''' </summary>
    Public Files As List(Of String) = New List(Of String)()
    Public FieldFile As String = ""
    Public IntensityFile As String = ""
    Public Engine As String = ""
    Public EngineNote As String = ""
    Public LastFieldFrame As Bitmap
    Public LastIntensityFrame As Bitmap
End Class
