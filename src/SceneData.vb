''' <summary>
''' The grid that a run simulates: Width x Height cells, every per-cell array stored row by row
''' without padding (cell (x, y) at index y * Width + x). The engines copy these arrays into
''' their padded fields.
''' </summary>
Friend NotInheritable Class SceneData
    ''' <summary>
    ''' The damping that blue 255 stands for, as the share of the velocity a step removes. The
    ''' outermost cells of a damping edge get the same. Removing all of it (1) makes the outer
    ''' cells hold the wave back instead of absorbing it; with a 64 px edge 0.3 left the least
    ''' energy of the values tried.
    ''' </summary>
    Private Const HeavyDamping As Single = 0.3F

    ''' <summary>The refractive index of a pixel with red exactly 0, which acts as a mirror.</summary>
    Private Const MirrorRefractiveIndex As Double = 1000.0

    Public ReadOnly Width As Integer
    Public ReadOnly Height As Integer
    ''' <summary>Per cell c² = 1 / n², n the refractive index.</summary>
    Public ReadOnly C2 As Single()
    ''' <summary>Per cell the share of the velocity that a step keeps; 1 is no damping.</summary>
    Public ReadOnly D As Single()
    ''' <summary>The image sources, in row order: position and level (1..255, the green value).</summary>
    Public ReadOnly SourceX As Integer()
    Public ReadOnly SourceY As Integer()
    Public ReadOnly SourceLevel As Integer()

    Private Sub New(width As Integer, height As Integer, c2 As Single(), d As Single(),
                    sourceX As Integer(), sourceY As Integer(), sourceLevel As Integer())
        Me.Width = width
        Me.Height = height
        Me.C2 = c2
        Me.D = d
        Me.SourceX = sourceX
        Me.SourceY = sourceY
        Me.SourceLevel = sourceLevel
    End Sub

    Public ReadOnly Property SourceCount As Integer
        Get
            Return SourceLevel.Length
        End Get
    End Property

    ''' <summary>
    ''' The scene of an image: red gives the refractive index, blue the damping and, with
    ''' useSources, every pixel with green above 0 is a source of level G.
    ''' </summary>
    Public Shared Function FromImage(bitmap As Bitmap, useSources As Boolean, dampingEdge As Integer) As SceneData
        Dim w As Integer = bitmap.Width
        Dim h As Integer = bitmap.Height
        Dim argb As Integer() = ReadPixels(bitmap)
        Dim c2(w * h - 1) As Single
        Dim d(w * h - 1) As Single
        Dim xs As New List(Of Integer)()
        Dim ys As New List(Of Integer)()
        Dim levels As New List(Of Integer)()
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                Dim i As Integer = y * w + x
                Dim red As Integer = (argb(i) >> 16) And &HFF
                Dim green As Integer = (argb(i) >> 8) And &HFF
                Dim blue As Integer = argb(i) And &HFF
                ' Example: red 150 gives n = 1.5 and c² = 0.444; red 40 counts as 100, n = 1.
                Dim n As Double = If(red = 0, MirrorRefractiveIndex, Math.Max(red, 100) / 100.0)
                c2(i) = CSng(1.0 / (n * n))
                ' Example: blue 255 keeps 0.7 of the velocity per step, blue 0 all of it.
                d(i) = 1.0F - HeavyDamping * blue / 255.0F
                If useSources AndAlso green > 0 Then
                    xs.Add(x)
                    ys.Add(y)
                    levels.Add(green)
                End If
            Next
        Next
        ApplyDampingEdge(d, w, h, dampingEdge)
        Return New SceneData(w, h, c2, d, xs.ToArray(), ys.ToArray(), levels.ToArray())
    End Function

    ''' <summary>
    ''' A user-defined canvas: the background refractive index everywhere, no damping except
    ''' the damping edge, no image sources.
    ''' </summary>
    Public Shared Function Empty(width As Integer, height As Integer, dampingEdge As Integer,
                                 backgroundRefractiveIndex As Double) As SceneData
        Dim c2(width * height - 1) As Single
        Dim d(width * height - 1) As Single
        Dim value As Single = CSng(1.0 / (backgroundRefractiveIndex * backgroundRefractiveIndex))
        For i As Integer = 0 To c2.Length - 1
            c2(i) = value
            d(i) = 1.0F
        Next
        ApplyDampingEdge(d, width, height, dampingEdge)
        Return New SceneData(width, height, c2, d, New Integer(-1) {}, New Integer(-1) {}, New Integer(-1) {})
    End Function

    ''' <summary>The number of pixels with a green value above 0; 0 for Nothing.</summary>
    Public Shared Function CountSources(bitmap As Bitmap) As Integer
        If bitmap Is Nothing Then Return 0
        Dim count As Integer = 0
        For Each pixel As Integer In ReadPixels(bitmap)
            If ((pixel >> 8) And &HFF) > 0 Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' The absorbing border: within edge cells of the canvas side the damping rises as the
    ''' square of the depth, from nothing on the inner side to HeavyDamping in the outermost
    ''' cells. Where the image already damps more, its damping stays.
    ''' </summary>
    Private Shared Sub ApplyDampingEdge(d As Single(), width As Integer, height As Integer, edge As Integer)
        If edge <= 0 Then Return
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                Dim distance As Integer = Math.Min(Math.Min(x, width - 1 - x), Math.Min(y, height - 1 - y))
                If distance >= edge Then Continue For
                ' Example: edge 4 gives depths 1, 0.75, 0.5, 0.25 from the canvas side inwards,
                ' and kept shares 0.7, 0.83125, 0.925, 0.98125.
                Dim depth As Single = CSng(edge - distance) / edge
                Dim kept As Single = 1.0F - HeavyDamping * depth * depth
                Dim i As Integer = y * width + x
                If kept < d(i) Then d(i) = kept
            Next
        Next
    End Sub

    ''' <summary>The pixels of a bitmap as 32-bit ARGB values, row by row.</summary>
    Private Shared Function ReadPixels(bitmap As Bitmap) As Integer()
        Dim w As Integer = bitmap.Width
        Dim h As Integer = bitmap.Height
        Dim pixels(w * h - 1) As Integer
        Dim data = bitmap.LockBits(New Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.ReadOnly,
                                   System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            ' The rows may be padded (Stride), so they are copied one at a time.
            For y As Integer = 0 To h - 1
                System.Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), pixels, y * w, w)
            Next
        Finally
            bitmap.UnlockBits(data)
        End Try
        Return pixels
    End Function
End Class
