''' <summary>
''' Writes three small frames through the AVI sink and reads the file back byte by byte. It checks
''' the RIFF headers, the movi list and the idx1 index, and that the first frame decodes as a JPEG
''' of the right size and colour. The file has a unique name per instance in the temp folder, and
''' Dispose removes it.
''' </summary>
Public Class VideoSinkTests
    Implements IDisposable

    Private ReadOnly _file As String = Path.Combine(Path.GetTempPath(), "wavesim-video-" & Guid.NewGuid().ToString("N") & ".avi")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(_file) Then File.Delete(_file)
    End Sub

    Private Shared Function Fourcc(bytes As Byte(), at As Integer) As String
        Return Text.Encoding.ASCII.GetString(bytes, at, 4)
    End Function

    <Fact>
    Public Sub AviSinkWritesOneIndexedJpegPerFrameAndFinishesTheHeaders()
        Const w = 33, h = 17, frames = 3
        ' The 25 passed here reappears as the stream rate at offset 132.
        Dim sink As IFrameSink = New AviFrameSink(_file, w, h, 25, 80)
        ' Red with a little blue that changes per frame, so the JPEG sizes differ and some are
        ' odd, which needs a pad byte after the chunk.
        For i = 0 To frames - 1
            Dim f = i
            ' Red 255 with blue (k * 3 + f * 11) mod 40, which stays below 40, so every pixel is
            ' strongly red.
            sink.AddPixels(Enumerable.Range(0, w * h).Select(Function(k) Color.FromArgb(255, 0, (k * 3 + f * 11) Mod 40).ToArgb()).ToArray())
        Next
        ' The frame counts and sizes checked below are complete only after the last frame, so they
        ' are read after Close.
        sink.Close()
        Assert.Equal(_file, sink.FilePath)

        Dim bytes = File.ReadAllBytes(_file)
        Assert.Equal("RIFF", Fourcc(bytes, 0))
        Assert.Equal(bytes.Length - 8, BitConverter.ToInt32(bytes, 4))
        Assert.Equal("AVI ", Fourcc(bytes, 8))
        Assert.Equal("avih", Fourcc(bytes, 24))
        Assert.Equal(frames, BitConverter.ToInt32(bytes, 48))    ' avih total frames
        Assert.Equal(25, BitConverter.ToInt32(bytes, 132))       ' strh rate
        Assert.Equal(frames, BitConverter.ToInt32(bytes, 140))   ' strh length
        Assert.Equal("movi", Fourcc(bytes, 220))

        ' The movi LIST size at 216 counts from the movi fourcc at 220, so idx1 follows at 220
        ' plus that size.
        Dim idx1At = 220 + BitConverter.ToInt32(bytes, 216)
        Assert.Equal("idx1", Fourcc(bytes, idx1At))
        Assert.Equal(frames * 16, BitConverter.ToInt32(bytes, idx1At + 4))
        ' idx1 must be the last chunk: its 8-byte header plus 16 bytes per frame reach exactly to
        ' the file's end.
        Assert.Equal(bytes.Length, idx1At + 8 + frames * 16)
        For i = 0 To frames - 1
            Dim entry = idx1At + 8 + i * 16
            ' idx1 offsets count from the movi fourcc at 220; entry + 8 holds the offset and entry
            ' + 12 the size.
            Dim chunk = 220 + BitConverter.ToInt32(bytes, entry + 8)
            ' An even start shows that a pad byte follows each odd-sized JPEG chunk.
            Assert.Equal(0, chunk Mod 2)
            Assert.Equal("00dc", Fourcc(bytes, chunk))
            Assert.Equal(BitConverter.ToInt32(bytes, entry + 12), BitConverter.ToInt32(bytes, chunk + 4))
        Next

        Dim first = 220 + BitConverter.ToInt32(bytes, idx1At + 16)
        Using jpeg As New MemoryStream(bytes, first + 8, BitConverter.ToInt32(bytes, first + 4)),
              frame = DirectCast(Image.FromStream(jpeg), Bitmap)
            Assert.Equal(New Size(w, h), frame.Size)
            Dim pixel = frame.GetPixel(w \ 2, h \ 2)
            ' JPEG is lossy, so the centre pixel is only checked to be clearly red.
            Assert.True(pixel.R > 200 AndAlso pixel.G < 60 AndAlso pixel.B < 60, pixel.ToString())
        End Using
    End Sub
End Class
