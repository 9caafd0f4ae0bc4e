Imports System.Runtime.InteropServices

' --- Media Foundation COM interface definitions. Only the methods that are
'     called spell out their real signatures; the others are kept as
'     placeholder slots so the vtable stays in the right order. ---

<ComImport>
<Guid("2CD2D921-C447-44A7-A13C-4ADABFC247E3")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFAttributesNative
    ''' <summary>
    ''' The order of these members must match the native vtable. Removing or reordering any
    ''' slot, even one that is never called, shifts every later method onto the wrong entry.
    ''' InterfaceIsIUnknown supplies the three IUnknown slots before these.
    ''' </summary>
    <PreserveSig> Function GetItem() As Integer
    <PreserveSig> Function GetItemType() As Integer
    <PreserveSig> Function CompareItem() As Integer
    <PreserveSig> Function Compare() As Integer
    <PreserveSig> Function GetUINT32() As Integer
    <PreserveSig> Function GetUINT64() As Integer
    <PreserveSig> Function GetDouble() As Integer
    <PreserveSig> Function GetGUID() As Integer
    <PreserveSig> Function GetStringLength() As Integer
    <PreserveSig> Function GetString() As Integer
    <PreserveSig> Function GetAllocatedString() As Integer
    <PreserveSig> Function GetBlobSize() As Integer
    <PreserveSig> Function GetBlob() As Integer
    <PreserveSig> Function GetAllocatedBlob() As Integer
    <PreserveSig> Function GetUnknown() As Integer
    <PreserveSig> Function SetItem() As Integer
    <PreserveSig> Function DeleteItem() As Integer
    <PreserveSig> Function DeleteAllItems() As Integer
    ''' <summary>
    ''' LPStruct passes the Guid by pointer, as the native REFGUID parameter expects.
    ''' </summary>
    <PreserveSig> Function SetUINT32(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, value As Integer) As Integer
    <PreserveSig> Function SetUINT64(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, value As ULong) As Integer
    <PreserveSig> Function SetDouble() As Integer
    <PreserveSig> Function SetGUID(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid,
                                   <MarshalAs(UnmanagedType.LPStruct)> value As Guid) As Integer
    <PreserveSig> Function SetString() As Integer
    <PreserveSig> Function SetBlob() As Integer
    <PreserveSig> Function SetUnknown() As Integer
    <PreserveSig> Function LockStore() As Integer
    <PreserveSig> Function UnlockStore() As Integer
    <PreserveSig> Function GetCount() As Integer
    <PreserveSig> Function GetItemByIndex() As Integer
    <PreserveSig> Function CopyAllItems() As Integer
End Interface

<ComImport>
<Guid("045FA593-8799-42B8-BC8D-8968C6453507")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IMFMediaBufferNative
    ''' <summary>
    ''' PreserveSig returns the HRESULT as an Integer instead of throwing, so every caller must
    ''' check it. A successful Lock must be paired with Unlock.
    ''' </summary>
    <PreserveSig> Function Lock(ByRef data As IntPtr, ByRef maxLength As Integer, ByRef currentLength As Integer) As Integer
    <PreserveSig> Function Unlock() As Integer
    <PreserveSig> Function GetCurrentLength() As Integer
    ''' <summary>
    ''' Tells the buffer how many bytes are valid after data is written through the locked
    ''' pointer.
    ''' </summary>
    <PreserveSig> Function SetCurrentLength(length As Integer) As Integer
    <PreserveSig> Function GetMaxLength() As Integer
End Interface

''' <summary>
''' Writes frames as H.264 video in an MP4 file through the Media Foundation sink writer, which
''' picks the H.264 encoder and the MP4 container from the .mp4 extension. Media Foundation is
''' part of Windows; where it is missing the constructor throws, and the caller writes .avi
''' instead.
''' </summary>
Friend NotInheritable Class MfVideoWriter
    Implements IFrameSink

    ''' <summary>MF_SDK_VERSION (2) in the high word, MF_API_VERSION (0x70) in the low word.</summary>
    Private Const MF_VERSION As Integer = &H20070
    Private Const MFSTARTUP_FULL As Integer = 0
    Private Const MFVideoInterlace_Progressive As Integer = 2
    ''' <summary>Media Foundation times are in 100-nanosecond units.</summary>
    Private Const TicksPerSecond As Long = 10000000

    Private Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
    Private Shared ReadOnly MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
    Private Shared ReadOnly MF_MT_AVG_BITRATE As New Guid("20332624-fb0d-4d9e-bd0d-cbf6786c102e")
    Private Shared ReadOnly MF_MT_INTERLACE_MODE As New Guid("e2724bb8-e676-4806-b4b2-a8d6efb44ccd")
    Private Shared ReadOnly MF_MT_FRAME_SIZE As New Guid("1652c33d-d6b2-4012-b834-72030849a37d")
    Private Shared ReadOnly MF_MT_FRAME_RATE As New Guid("c459a2e8-3d2c-4e44-b132-fee5156c7bb0")
    Private Shared ReadOnly MF_MT_PIXEL_ASPECT_RATIO As New Guid("c6376a1e-8d0a-4027-be45-6d9a0ad39bb6")
    Private Shared ReadOnly MF_MT_DEFAULT_STRIDE As New Guid("644b4e48-1e02-4516-b0eb-c01ca9d49ac6")
    Private Shared ReadOnly MFMediaType_Video As New Guid("73646976-0000-0010-8000-00aa00389b71")
    Private Shared ReadOnly MFVideoFormat_H264 As New Guid("34363248-0000-0010-8000-00aa00389b71")
    Private Shared ReadOnly MFVideoFormat_RGB32 As New Guid("00000016-0000-0010-8000-00aa00389b71")

    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Private Shared Function MFStartup(version As Integer, flags As Integer) As Integer
    End Function

    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Private Shared Function MFShutdown() As Integer
    End Function

    <DllImport("mfreadwrite.dll", ExactSpelling:=True)>
    Private Shared Function MFCreateSinkWriterFromURL(<MarshalAs(UnmanagedType.LPWStr)> outputUrl As String,
                                                      byteStream As IntPtr, attributes As IntPtr,
                                                      ByRef sinkWriter As IntPtr) As Integer
    End Function

    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Private Shared Function MFCreateMediaType(ByRef mediaType As IntPtr) As Integer
    End Function

    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Private Shared Function MFCreateSample(ByRef sample As IntPtr) As Integer
    End Function

    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Private Shared Function MFCreateMemoryBuffer(maxLength As Integer, ByRef buffer As IntPtr) As Integer
    End Function

    Private ReadOnly _filePath As String
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    Private ReadOnly _fps As Integer
    ''' <summary>True between a successful MFStartup and its MFShutdown.</summary>
    Private _started As Boolean
    Private _writerPtr As IntPtr
    Private _writer As IMFSinkWriterNative
    Private _streamIndex As Integer
    Private _frameIndex As Long

    ''' <summary>
    ''' Starts Media Foundation and sets up the sink writer: an H.264 output stream with a bit
    ''' rate from quality (1 to 100), fed with top-down RGB32 frames. Throws when any step fails,
    ''' after releasing what was made, so the caller can delete the file.
    ''' </summary>
    Public Sub New(filePath As String, width As Integer, height As Integer, fps As Integer, quality As Integer)
        _filePath = filePath
        _width = width
        _height = height
        _fps = fps
        Try
            Check(MFStartup(MF_VERSION, MFSTARTUP_FULL), "MFStartup")
            _started = True
            Check(MFCreateSinkWriterFromURL(filePath, IntPtr.Zero, IntPtr.Zero, _writerPtr), "MFCreateSinkWriterFromURL")
            _writer = CType(Marshal.GetObjectForIUnknown(_writerPtr), IMFSinkWriterNative)

            Dim outputType = CreateVideoType(MFVideoFormat_H264, BitRate(width, height, fps, quality), 0)
            Try
                Check(_writer.AddStream(outputType, _streamIndex), "IMFSinkWriter.AddStream")
            Finally
                Marshal.Release(outputType)
            End Try
            ' A positive stride marks the input as top-down, the order AddPixels gets its rows in.
            Dim inputType = CreateVideoType(MFVideoFormat_RGB32, 0, width * 4)
            Try
                Check(_writer.SetInputMediaType(_streamIndex, inputType, IntPtr.Zero), "IMFSinkWriter.SetInputMediaType")
            Finally
                Marshal.Release(inputType)
            End Try
            Check(_writer.BeginWriting(), "IMFSinkWriter.BeginWriting")
        Catch
            ReleaseAll()
            Throw
        End Try
    End Sub

    Public ReadOnly Property FilePath As String Implements IFrameSink.FilePath
        Get
            Return _filePath
        End Get
    End Property

    ''' <summary>
    ''' Encoded bits per second: 0.02 bits per pixel at quality 0 up to 0.3 at quality 100.
    ''' Example: 1000x800 at 60 fps and quality 70 gives 48,000,000 * 0.216 = 10,368,000.
    ''' </summary>
    Private Shared Function BitRate(width As Integer, height As Integer, fps As Integer, quality As Integer) As Integer
        Dim bitsPerPixel = 0.02 + 0.28 * quality / 100.0
        Return CInt(Math.Min(CDbl(width) * height * fps * bitsPerPixel, Integer.MaxValue))
    End Function

    ''' <summary>
    ''' A new video media type with the frame size, frame rate, square pixels and progressive
    ''' frames; bitRate and stride are set when not 0. The caller releases the returned pointer.
    ''' </summary>
    Private Function CreateVideoType(subtype As Guid, bitRate As Integer, stride As Integer) As IntPtr
        Dim typePtr As IntPtr
        Check(MFCreateMediaType(typePtr), "MFCreateMediaType")
        ' IMFMediaType starts with the IMFAttributes methods, so its attributes are set through that.
        Dim attributes = CType(Marshal.GetObjectForIUnknown(typePtr), IMFAttributesNative)
        Try
            Check(attributes.SetGUID(MF_MT_MAJOR_TYPE, MFMediaType_Video), "MF_MT_MAJOR_TYPE")
            Check(attributes.SetGUID(MF_MT_SUBTYPE, subtype), "MF_MT_SUBTYPE")
            Check(attributes.SetUINT32(MF_MT_INTERLACE_MODE, MFVideoInterlace_Progressive), "MF_MT_INTERLACE_MODE")
            Check(attributes.SetUINT64(MF_MT_FRAME_SIZE, Pack(_width, _height)), "MF_MT_FRAME_SIZE")
            Check(attributes.SetUINT64(MF_MT_FRAME_RATE, Pack(_fps, 1)), "MF_MT_FRAME_RATE")
            Check(attributes.SetUINT64(MF_MT_PIXEL_ASPECT_RATIO, Pack(1, 1)), "MF_MT_PIXEL_ASPECT_RATIO")
            If bitRate <> 0 Then Check(attributes.SetUINT32(MF_MT_AVG_BITRATE, bitRate), "MF_MT_AVG_BITRATE")
            If stride <> 0 Then Check(attributes.SetUINT32(MF_MT_DEFAULT_STRIDE, stride), "MF_MT_DEFAULT_STRIDE")
        Catch
            Marshal.Release(typePtr)
            Throw
        Finally
            Marshal.ReleaseComObject(attributes)
        End Try
        Return typePtr
    End Function

    ''' <summary>
    ''' Two 32-bit values in one UINT64 attribute, high first: width and height, or a ratio's
    ''' numerator and denominator.
    ''' </summary>
    Private Shared Function Pack(high As Integer, low As Integer) As ULong
        Return (CULng(high) << 32) Or CULng(low)
    End Function

    ''' <summary>
    ''' Adds one frame: width * height pixels, row by row from the top, each 0xAARRGGBB, which in
    ''' memory is the B, G, R, X byte order of RGB32. It lasts 1/fps second.
    ''' </summary>
    Public Sub AddPixels(pixels As Integer()) Implements IFrameSink.AddPixels
        Dim byteCount = _width * _height * 4
        Dim bufferPtr As IntPtr
        Dim samplePtr As IntPtr
        Dim buffer As IMFMediaBufferNative = Nothing
        Dim sample As IMFSampleNative = Nothing
        Try
            Check(MFCreateMemoryBuffer(byteCount, bufferPtr), "MFCreateMemoryBuffer")
            buffer = CType(Marshal.GetObjectForIUnknown(bufferPtr), IMFMediaBufferNative)
            Dim data As IntPtr
            Dim maxLength As Integer
            Dim currentLength As Integer
            Check(buffer.Lock(data, maxLength, currentLength), "IMFMediaBuffer.Lock")
            Try
                Marshal.Copy(pixels, 0, data, _width * _height)
            Finally
                buffer.Unlock()
            End Try
            Check(buffer.SetCurrentLength(byteCount), "IMFMediaBuffer.SetCurrentLength")

            Check(MFCreateSample(samplePtr), "MFCreateSample")
            sample = CType(Marshal.GetObjectForIUnknown(samplePtr), IMFSampleNative)
            Check(sample.AddBuffer(bufferPtr), "IMFSample.AddBuffer")
            ' Times come from the frame number, so rounding does not add up over a long video.
            Dim startTime = _frameIndex * TicksPerSecond \ _fps
            Dim endTime = (_frameIndex + 1) * TicksPerSecond \ _fps
            Check(sample.SetSampleTime(startTime), "IMFSample.SetSampleTime")
            Check(sample.SetSampleDuration(endTime - startTime), "IMFSample.SetSampleDuration")
            Check(_writer.WriteSample(_streamIndex, samplePtr), "IMFSinkWriter.WriteSample")
            _frameIndex += 1
        Finally
            If sample IsNot Nothing Then Marshal.ReleaseComObject(sample)
            If buffer IsNot Nothing Then Marshal.ReleaseComObject(buffer)
            If samplePtr <> IntPtr.Zero Then Marshal.Release(samplePtr)
            If bufferPtr <> IntPtr.Zero Then Marshal.Release(bufferPtr)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes the MP4 file (IMFSinkWriter::Finalize), then releases the writer and shuts Media
    ''' Foundation down, even when finishing fails. Later calls do nothing.
    ''' </summary>
    Public Sub Close() Implements IFrameSink.Close
        Try
            If _writer IsNot Nothing Then Check(_writer.FinalizeWriting(), "IMFSinkWriter.Finalize")
        Finally
            ReleaseAll()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Private Sub ReleaseAll()
        If _writer IsNot Nothing Then
            Marshal.ReleaseComObject(_writer)
            _writer = Nothing
        End If
        If _writerPtr <> IntPtr.Zero Then
            Marshal.Release(_writerPtr)
            _writerPtr = IntPtr.Zero
        End If
        If _started Then
            MFShutdown()
            _started = False
        End If
    End Sub

    ''' <summary>Throws for a failed HRESULT, naming the step.</summary>
    Private Shared Sub Check(hr As Integer, what As String)
        If hr < 0 Then Throw New COMException(what & " failed (HRESULT 0x" & hr.ToString("X8") & ")", hr)
    End Sub
End Class
