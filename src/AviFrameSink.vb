''' <summary>
''' Writes frames as Motion JPEG in an AVI file: one JPEG per AddPixels call, in a RIFF AVI with
''' one video stream and an idx1 index. Plays in VLC, ffmpeg and most players without extra
''' codecs. The headers are written with zero counts at the start and rewritten by Close.
''' </summary>
Friend NotInheritable Class AviFrameSink
    Implements IFrameSink

    ''' <summary>
    ''' Where the 'movi' FOURCC sits, after the 212 header bytes and the movi list's ID and size;
    ''' idx1 offsets count from here.
    ''' </summary>
    Private Const MoviFourccAt As Integer = 220
    Private Const AVIF_HASINDEX As Integer = &H10
    Private Const AVIIF_KEYFRAME As Integer = &H10

    Private ReadOnly _filePath As String
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    Private ReadOnly _fps As Integer
    Private _out As BinaryWriter
    ''' <summary>Reused for every frame: the pixels are copied in, then saved as JPEG.</summary>
    Private ReadOnly _bitmap As Bitmap
    Private ReadOnly _jpegCodec As System.Drawing.Imaging.ImageCodecInfo
    Private ReadOnly _jpegParams As System.Drawing.Imaging.EncoderParameters
    Private ReadOnly _jpeg As New MemoryStream()
    ''' <summary>The idx1 entries (16 bytes each), written out by Close.</summary>
    Private ReadOnly _index As New MemoryStream()
    Private _frameCount As Integer
    Private _largestFrame As Integer

    ''' <summary>
    ''' Creates (or overwrites) the file. quality is the JPEG quality, 1 to 100.
    ''' </summary>
    Public Sub New(filePath As String, width As Integer, height As Integer, fps As Integer, quality As Integer)
        _filePath = filePath
        _width = width
        _height = height
        _fps = fps
        _jpegCodec = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(
            Function(c) c.FormatID = System.Drawing.Imaging.ImageFormat.Jpeg.Guid)
        _jpegParams = New System.Drawing.Imaging.EncoderParameters(1)
        _jpegParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(quality))
        _bitmap = New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
        _out = New BinaryWriter(New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read))
        WriteHeaders(0UI)
    End Sub

    Public ReadOnly Property FilePath As String Implements IFrameSink.FilePath
        Get
            Return _filePath
        End Get
    End Property

    ''' <summary>
    ''' Adds one frame: width * height pixels, row by row from the top, each 0xAARRGGBB (alpha
    ''' is ignored).
    ''' </summary>
    Public Sub AddPixels(pixels As Integer()) Implements IFrameSink.AddPixels
        Dim rect As New Rectangle(0, 0, _width, _height)
        Dim data = _bitmap.LockBits(rect, System.Drawing.Imaging.ImageLockMode.WriteOnly, _bitmap.PixelFormat)
        Try
            For y = 0 To _height - 1
                System.Runtime.InteropServices.Marshal.Copy(pixels, y * _width, data.Scan0 + y * data.Stride, _width)
            Next
        Finally
            _bitmap.UnlockBits(data)
        End Try
        _jpeg.SetLength(0)
        _bitmap.Save(_jpeg, _jpegCodec, _jpegParams)
        Dim size = CInt(_jpeg.Length)

        Dim chunkAt = _out.BaseStream.Position
        WriteFourcc(_out, "00dc")
        _out.Write(size)
        _out.Write(_jpeg.GetBuffer(), 0, size)
        ' RIFF chunks start on even offsets, so an odd-sized JPEG gets one pad byte.
        If (size And 1) = 1 Then _out.Write(CByte(0))

        Using entry As New BinaryWriter(_index, Encoding.ASCII, True)
            WriteFourcc(entry, "00dc")
            entry.Write(AVIIF_KEYFRAME)
            entry.Write(CUInt(chunkAt - MoviFourccAt))
            entry.Write(size)
        End Using
        _frameCount += 1
        _largestFrame = Math.Max(_largestFrame, size)
    End Sub

    ''' <summary>
    ''' Appends the index, fills in the frame counts and sizes, and closes the file. Later calls
    ''' do nothing.
    ''' </summary>
    Public Sub Close() Implements IFrameSink.Close
        If _out Is Nothing Then Return
        Try
            Dim moviEnd = _out.BaseStream.Position
            WriteFourcc(_out, "idx1")
            _out.Write(CInt(_index.Length))
            _index.WriteTo(_out.BaseStream)
            Dim fileLength = _out.BaseStream.Position
            _out.Seek(0, SeekOrigin.Begin)
            WriteHeaders(CUInt(fileLength - 8), CUInt(moviEnd - MoviFourccAt))
            _out.Flush()
        Finally
            _out.Dispose()
            _out = Nothing
            _bitmap.Dispose()
            _jpegParams.Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' Writes the 224 header bytes from the current position (the start of the file): RIFF,
    ''' hdrl (avih, strl with strh and strf) and the movi list header, with the current frame
    ''' count and largest frame size.
    ''' </summary>
    Private Sub WriteHeaders(riffSize As UInteger, Optional moviSize As UInteger = 4)
        Dim w = _out
        WriteFourcc(w, "RIFF") : w.Write(riffSize) : WriteFourcc(w, "AVI ")
        WriteFourcc(w, "LIST") : w.Write(192) : WriteFourcc(w, "hdrl")

        ' MainAVIHeader
        WriteFourcc(w, "avih") : w.Write(56)
        w.Write(CInt(Math.Round(1000000.0 / _fps)))     ' microseconds per frame
        w.Write(CInt(Math.Min(CLng(_largestFrame) * _fps, Integer.MaxValue))) ' max bytes per second
        w.Write(0)                                      ' padding granularity
        w.Write(AVIF_HASINDEX)
        w.Write(_frameCount)                            ' total frames
        w.Write(0)                                      ' initial frames
        w.Write(1)                                      ' streams
        w.Write(_largestFrame)                          ' suggested buffer size
        w.Write(_width) : w.Write(_height)
        w.Write(New Byte(15) {})                        ' reserved

        WriteFourcc(w, "LIST") : w.Write(116) : WriteFourcc(w, "strl")
        ' AVISTREAMHEADER
        WriteFourcc(w, "strh") : w.Write(56)
        WriteFourcc(w, "vids") : WriteFourcc(w, "MJPG")
        w.Write(0)                                      ' flags
        w.Write(0)                                      ' priority and language
        w.Write(0)                                      ' initial frames
        w.Write(1) : w.Write(_fps)                      ' scale and rate: fps frames per second
        w.Write(0)                                      ' start
        w.Write(_frameCount)                            ' length in frames
        w.Write(_largestFrame)                          ' suggested buffer size
        w.Write(-1)                                     ' quality: default
        w.Write(0)                                      ' sample size: varies
        w.Write(CShort(0)) : w.Write(CShort(0)) : w.Write(CShort(_width)) : w.Write(CShort(_height))
        ' BITMAPINFOHEADER
        WriteFourcc(w, "strf") : w.Write(40)
        w.Write(40) : w.Write(_width) : w.Write(_height)
        w.Write(CShort(1)) : w.Write(CShort(24))        ' planes, bits per pixel
        WriteFourcc(w, "MJPG")
        w.Write(_width * _height * 3)                   ' image size
        w.Write(0) : w.Write(0) : w.Write(0) : w.Write(0)

        WriteFourcc(w, "LIST") : w.Write(moviSize) : WriteFourcc(w, "movi")
    End Sub

    Private Shared Sub WriteFourcc(w As BinaryWriter, fourcc As String)
        w.Write(Encoding.ASCII.GetBytes(fourcc))
    End Sub
End Class
