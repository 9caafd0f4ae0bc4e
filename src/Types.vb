' Declares the COM interop layouts used to write media through the Media Foundation sample and
' sink writer interfaces, plus the public option enums and the internal engine contract used
' elsewhere in the program. Samples and sink writers are passed around as raw IntPtr values rather
' than managed wrappers. Both interfaces return HRESULT codes as Integer, so each call site must
' check the result itself. The enums carry explicit zero members so that default-initialized
' fields land on a defined choice.
Imports System.Runtime.InteropServices


''' <summary>
''' The sample interface derives from IUnknown. Slots declared without parameters only hold their
''' vtable position; the members given real parameters are the time, duration and buffer-attach
''' calls.
''' </summary>
<ComImport(),
Guid("C40A00F2-B93A-4D80-AE8C-5A1C634F58E4"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFSampleNative

    ''' <summary>
    ''' The thirty slots before GetSampleFlags are the attribute methods that the sample interface
    ''' inherits; they exist only to move it to its correct vtable offset, and removing, adding or
    ''' reordering any of them shifts every later call onto the wrong native method.
    ''' </summary>
    <PreserveSig()> Function GetItem() As Integer
    <PreserveSig()> Function GetItemType() As Integer
    <PreserveSig()> Function CompareItem() As Integer
    <PreserveSig()> Function Compare() As Integer
    <PreserveSig()> Function GetUINT32() As Integer
    <PreserveSig()> Function GetUINT64() As Integer
    <PreserveSig()> Function GetDouble() As Integer
    <PreserveSig()> Function GetGUID() As Integer
    <PreserveSig()> Function GetStringLength() As Integer
    <PreserveSig()> Function GetString() As Integer
    <PreserveSig()> Function GetAllocatedString() As Integer
    <PreserveSig()> Function GetBlobSize() As Integer
    <PreserveSig()> Function GetBlob() As Integer
    <PreserveSig()> Function GetAllocatedBlob() As Integer
    <PreserveSig()> Function GetUnknown() As Integer
    <PreserveSig()> Function SetItem() As Integer
    <PreserveSig()> Function DeleteItem() As Integer
    <PreserveSig()> Function DeleteAllItems() As Integer
    <PreserveSig()> Function SetUINT32() As Integer
    <PreserveSig()> Function SetUINT64() As Integer
    <PreserveSig()> Function SetDouble() As Integer
    <PreserveSig()> Function SetGUID() As Integer
    <PreserveSig()> Function SetString() As Integer
    <PreserveSig()> Function SetBlob() As Integer
    <PreserveSig()> Function SetUnknown() As Integer
    <PreserveSig()> Function LockStore() As Integer
    <PreserveSig()> Function UnlockStore() As Integer
    <PreserveSig()> Function GetCount() As Integer
    <PreserveSig()> Function GetItemByIndex() As Integer
    <PreserveSig()> Function CopyAllItems() As Integer

    <PreserveSig()> Function GetSampleFlags() As Integer

    <PreserveSig()> Function SetSampleFlags() As Integer

    <PreserveSig()> Function GetSampleTime() As Integer

    ''' <summary>
    ''' Media Foundation times are in 100-nanosecond units, so at 30 frames per second frame 2
    ''' starts at 2 × 333,333 = 666,666.
    ''' </summary>
    <PreserveSig()> Function SetSampleTime(
        ByVal sampleTime As Long) As Integer

    <PreserveSig()> Function GetSampleDuration() As Integer

    ''' <summary>
    ''' The duration uses the same 100-nanosecond units, so one 30 fps frame lasts about 333,333.
    ''' </summary>
    <PreserveSig()> Function SetSampleDuration(
        ByVal duration As Long) As Integer

    <PreserveSig()> Function GetBufferCount() As Integer

    <PreserveSig()> Function GetBufferByIndex() As Integer

    <PreserveSig()> Function ConvertToContiguousBuffer() As Integer

    ''' <summary>
    ''' The buffer is a raw native interface pointer, not a managed object.
    ''' </summary>
    <PreserveSig()> Function AddBuffer(
        ByVal buffer As IntPtr) As Integer

    <PreserveSig()> Function RemoveBufferByIndex() As Integer

    <PreserveSig()> Function RemoveAllBuffers() As Integer

    <PreserveSig()> Function GetTotalLength() As Integer

    <PreserveSig()> Function CopyToBuffer() As Integer

End Interface

''' <summary>
''' Media Foundation requires the sink writer calls in this order: AddStream, SetInputMediaType,
''' BeginWriting, repeated WriteSample, then FinalizeWriting. The declaration order here must match
''' the native vtable exactly.
''' </summary>
<ComImport(),
Guid("3137F1CD-FE5E-4805-A5D8-FB477448CB3D"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFSinkWriterNative

    ''' <summary>
    ''' The stream index comes back through the ByRef argument and identifies the stream in every
    ''' later call.
    ''' </summary>
    <PreserveSig()> Function AddStream(
    ByVal mediaType As IntPtr,
    ByRef streamIndex As Integer) As Integer

    ''' <summary>
    ''' Media Foundation accepts a null pointer for encodingParameters when no extra encoder
    ''' settings are needed.
    ''' </summary>
    <PreserveSig()> Function SetInputMediaType(
    ByVal streamIndex As Integer,
    ByVal mediaType As IntPtr,
    ByVal encodingParameters As IntPtr) As Integer

    <PreserveSig()> Function BeginWriting() As Integer

    ''' <summary>
    ''' The sample argument is a native pointer to a sample such as one described by
    ''' IMFSampleNative.
    ''' </summary>
    <PreserveSig()> Function WriteSample(
     ByVal streamIndex As Integer,
     ByVal sample As IntPtr) As Integer

    <PreserveSig()> Function SendStreamTick() As Integer

    <PreserveSig()> Function PlaceMarker() As Integer

    <PreserveSig()> Function NotifyEndOfSegment() As Integer

    <PreserveSig()> Function Flush() As Integer

    ''' <summary>
    ''' Output is only complete once FinalizeWriting succeeds after the last sample has been
    ''' written.
    ''' </summary>
    <PreserveSig()> Function FinalizeWriting() As Integer

    <PreserveSig()> Function GetServiceForStream() As Integer

    <PreserveSig()> Function GetStatistics() As Integer

End Interface

Public Enum SourceMainType
    Simple = 0
    Composite
End Enum


Public Enum SourceMode
    Continuous = 0
    Pulsed
End Enum

Public Enum ProbeKind
    Point = 0
    Line
End Enum

''' <summary>
''' Members have no explicit values, so they count up from zero: Tiny is 0 and ExtraLarge is 4.
''' </summary>
Public Enum ProbeBoxSize
    Tiny
    Small
    Medium
    Large
    ExtraLarge
End Enum

Public Enum ProbeScaleMode
    Running = 0
    Full
End Enum

Public Enum ProbeMeasurement
    Amplitude = 0
    Intensity
    IntegratedIntensity
End Enum

Public Enum ProbePlaceOn
    Field = 0
    Intensity
End Enum


Public Enum SourcePulseShape
    Gaussian = 0
    SmoothedSquare
End Enum

Public Enum SourceCompositeMode
    InheritFromSingle = 0
    InheritAndRandomize
End Enum


''' <summary>
''' Completed is zero, so an unset status reads as Completed.
''' </summary>
Friend Enum SimulationStatus
    Completed = 0
    Cancelled
    Failed
End Enum

''' <summary>
''' Engines inherit IDisposable, so whoever creates an engine is responsible for disposing it.
''' </summary>
Friend Interface IWaveEngine
    Inherits IDisposable

    ReadOnly Property Description() As String
    ReadOnly Property Width() As Integer
    ReadOnly Property Height() As Integer
    ReadOnly Property Stride() As Integer

    ReadOnly Property FieldData() As Single()
    ReadOnly Property IntensityData() As Single()

    Sub AdvanceOneStep()
    ''' <summary>
    ''' The two flags let a caller request only the field data, only the intensity data, or both for
    ''' the next frame.
    ''' </summary>
    Sub PrepareFrame(ByVal needField As Boolean, ByVal needIntensity As Boolean)
    Sub SetProbes(ByVal sampler As ProbeSampler)
    Sub SampleProbes()

    Function TakeProbeSamples() As Single()()
    Function ReadProbeProfiles() As Single()()
End Interface
