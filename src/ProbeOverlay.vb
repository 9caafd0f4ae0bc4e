''' <summary>
''' Burns the probe markers and graphs into a rendered frame, so exported videos and pictures show
''' what the previews show.
''' </summary>
Friend NotInheritable Class ProbeOverlay

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Draws the markers and graph boxes of the active probes placed on placeOn into pixels, a frame
    ''' of w x h ARGB values, at scale 1 (canvas pixels are frame pixels). traces(i) belongs to
    ''' probes(i); totalSteps is the length of the run for the Full scale X axis. A frame with no
    ''' such probe is left untouched.
    ''' </summary>
    Public Shared Sub Burn(pixels As Integer(), w As Integer, h As Integer, probes As IList(Of ProbeSettings),
                           traces As IList(Of ProbeTrace), placeOn As ProbePlaceOn, totalSteps As Integer)
        If probes Is Nothing Then Return
        Dim shown As New List(Of Integer)
        For i = 0 To probes.Count - 1
            If probes(i).Active AndAlso probes(i).PlaceOn = placeOn Then shown.Add(i)
        Next
        If shown.Count = 0 Then Return

        Using bmp As Bitmap = FrameRenderer.ToBitmap(pixels, w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                For Each i In shown
                    Dim p = probes(i)
                    ProbeGraphPainter.DrawMarkers(g, p, i, 0, 0, 1, 1)
                    Dim trace As ProbeTrace = If(traces IsNot Nothing AndAlso i < traces.Count, traces(i), Nothing)
                    ProbeGraphPainter.DrawGraph(g, ProbeGraphPainter.BoxInCanvas(p, w, h), p.Title(i), p, trace, totalSteps)
                Next
            End Using

            ' A 32 bit row holds exactly w values, so the frame copies back in one piece.
            Dim data = bmp.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, w * h)
            bmp.UnlockBits(data)
        End Using
    End Sub

End Class
