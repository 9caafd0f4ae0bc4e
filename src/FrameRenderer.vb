''' <summary>
''' Turns the engine's field or intensity into ARGB pixels through a colour table (ColorLut.Argb),
''' and adds the glowing-edges overlay. The same code renders the videos, the previews and the
''' exported frames.
''' </summary>
Friend NotInheritable Class FrameRenderer

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fills pixels (w x h) from the field. A field value times brightness maps symmetrically
    ''' around the middle entry: 0 gives the middle entry, -1 and +1 or beyond give the two ends.
    ''' </summary>
    Public Shared Sub RenderField(engine As IWaveEngine, lut As Integer(), brightness As Single,
                                  pixels As Integer(), w As Integer, h As Integer)
        Dim half As Single = (lut.Length - 1) / 2.0F
        ' Example: 255 entries, brightness 30 and a field of 0.01 give 127 + 0.3 * 127 = entry 165.
        Render(engine, engine.FieldData, lut, brightness * half, half, pixels, w, h)
    End Sub

    ''' <summary>
    ''' Fills pixels (w x h) from the intensity. An intensity times brightness maps from the first
    ''' entry (0) up to the last entry (1 or more).
    ''' </summary>
    Public Shared Sub RenderIntensity(engine As IWaveEngine, lut As Integer(), brightness As Single,
                                      pixels As Integer(), w As Integer, h As Integer)
        Render(engine, engine.IntensityData, lut, brightness * (lut.Length - 1), 0.0F, pixels, w, h)
    End Sub

    ''' <summary>
    ''' Entry = origin + value * gain, rounded and clamped to the table. The data is the engine's
    ''' padded grid (Stride = Width + 2, one border cell on each side); a smaller w x h samples the
    ''' nearest grid cell.
    ''' </summary>
    Private Shared Sub Render(engine As IWaveEngine, data As Single(), lut As Integer(), gain As Single,
                              origin As Single, pixels As Integer(), w As Integer, h As Integer)
        Dim gridW As Integer = engine.Width
        Dim gridH As Integer = engine.Height
        Dim stride As Integer = engine.Stride
        Dim last As Integer = lut.Length - 1
        For y As Integer = 0 To h - 1
            ' Row y of the picture reads grid row y * gridH / h, one below the top border row.
            Dim rowStart As Integer = (CInt(CLng(y) * gridH \ h) + 1) * stride + 1
            Dim outRow As Integer = y * w
            For x As Integer = 0 To w - 1
                Dim v As Single = origin + data(rowStart + CInt(CLng(x) * gridW \ w)) * gain + 0.5F
                Dim index As Integer
                If v >= last Then
                    index = last
                ElseIf v >= 1.0F Then
                    index = CInt(Math.Floor(v))
                Else
                    ' Below entry 1, and also a value that is not a number.
                    index = 0
                End If
                pixels(outRow + x) = lut(index)
            Next
        Next
    End Sub

    ''' <summary>A new 32-bit ARGB bitmap holding the w x h pixels; the caller owns it.</summary>
    Public Shared Function ToBitmap(pixels As Integer(), w As Integer, h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Dim data = bmp.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
        Try
            ' A 32-bit row has no padding, so the stride is w * 4 and one copy fills it all.
            Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, w * h)
        Finally
            bmp.UnlockBits(data)
        End Try
        Return bmp
    End Function

    ''' <summary>
    ''' The bitmap stretched to w x h (as the previews draw the overlay), as R, G, B bytes, three
    ''' per pixel, row after row. The caller keeps the bitmap.
    ''' </summary>
    Public Shared Function ToRgbBytes(bitmap As Bitmap, w As Integer, h As Integer) As Byte()
        Dim rgb(w * h * 3 - 1) As Byte
        Using resized As New Bitmap(w, h, Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(resized)
                g.Clear(Color.Black)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                g.DrawImage(bitmap, New Rectangle(0, 0, w, h))
            End Using
            Dim data = resized.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadOnly, resized.PixelFormat)
            Try
                Dim row(data.Stride - 1) As Byte
                For y As Integer = 0 To h - 1
                    Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length)
                    For x As Integer = 0 To w - 1
                        ' A 24-bit bitmap stores each pixel as B, G, R.
                        Dim o As Integer = (y * w + x) * 3
                        rgb(o) = row(x * 3 + 2)
                        rgb(o + 1) = row(x * 3 + 1)
                        rgb(o + 2) = row(x * 3)
                    Next
                Next
            Finally
                resized.UnlockBits(data)
            End Try
        End Using
        Return rgb
    End Function

    ''' <summary>
    ''' A copy of the overlay bytes times gain, clipped at 255. A gain of 0 or less gives Nothing,
    ''' which AddOverlay treats as no overlay.
    ''' </summary>
    Public Shared Function ScaleOverlayRgb(rgb As Byte(), gain As Double) As Byte()
        If gain <= 0.0 Then Return Nothing
        Dim scaled(rgb.Length - 1) As Byte
        For i As Integer = 0 To rgb.Length - 1
            scaled(i) = CByte(Math.Min(255.0, rgb(i) * gain))
        Next
        Return scaled
    End Function

    ''' <summary>
    ''' Adds the overlay (R, G, B bytes from ScaleOverlayRgb) to each pixel of frame, channel by
    ''' channel, clipping at 255; alpha is kept. An overlay of Nothing adds nothing.
    ''' </summary>
    Public Shared Sub AddOverlay(frame As Integer(), overlay As Byte(), w As Integer, h As Integer)
        If overlay Is Nothing Then Return
        For i As Integer = 0 To w * h - 1
            Dim p As Integer = frame(i)
            Dim o As Integer = i * 3
            ' Example: a red channel of 200 plus an overlay byte of 80 gives 280, stored as 255.
            Dim r As Integer = Math.Min(255, ((p >> 16) And &HFF) + overlay(o))
            Dim g As Integer = Math.Min(255, ((p >> 8) And &HFF) + overlay(o + 1))
            Dim b As Integer = Math.Min(255, (p And &HFF) + overlay(o + 2))
            frame(i) = (p And &HFF000000) Or (r << 16) Or (g << 8) Or b
        Next
    End Sub

End Class
