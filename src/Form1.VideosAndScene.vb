Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

#Region "Output tab - video list"

    ' Delete the selected video file(s) from disk (after a confirmation prompt).
    ' Used by the delete button and by the Delete key in the list.
    Private Sub btnDeleteVideos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteVideos.Click
        DeleteSelectedVideos()
    End Sub

    Private Sub lstVideo_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstVideo.KeyDown
        If e.KeyCode = Keys.Delete Then
            e.Handled = True
            DeleteSelectedVideos()
        End If
    End Sub

    Private Sub DeleteSelectedVideos()
        If lstVideo.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "Select one or more videos in the list first.", "Delete videos", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim count As Integer = lstVideo.SelectedItems.Count
        Dim question As String
        If count = 1 Then
            question = "Permanently delete '" & lstVideo.SelectedItems(0).Text & "'?"
        Else
            question = "Permanently delete these " & count.ToString(CultureInfo.InvariantCulture) & " videos?"
        End If
        If MessageBox.Show(Me, question, "Delete videos", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        Dim errors As New List(Of String)
        ' Each file is tried on its own, so one failure does not stop the others. The failures are
        ' reported together at the end.
        For Each item As ListViewItem In lstVideo.SelectedItems
            Dim path As String = CStr(item.Tag)
            Try
                ' The Tag holds the file's full path. File.Delete does not throw when the file is
                ' already gone.
                IO.File.Delete(path)
            Catch ex As Exception
                errors.Add(item.Text & ": " & ex.Message)
            End Try
        Next

        ' The list is refreshed before the error message, so it already reflects what was deleted.
        RefreshOutputFileLists()
        ShowDeleteErrorsIfAny(errors, "Delete videos")
    End Sub

    ' Show the (single) selected video in the player.
    Private Sub btnViewVIdeoInPlayer2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewVIdeoInPlayer2.Click
        If lstVideo.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "Select a video in the list first.", "View in player", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' With several videos selected, only the first is opened.
            OpenVideo(CStr(lstVideo.SelectedItems(0).Tag))
        End If
    End Sub

    Private Sub lstVideo_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstVideo.DoubleClick
        If lstVideo.SelectedItems.Count = 0 Then Return
        OpenVideo(CStr(lstVideo.SelectedItems(0).Tag))
    End Sub

    ' Rename the selected video file.
    Private Sub btnRenameVideo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRenameVideo.Click
        If lstVideo.SelectedItems.Count <> 1 Then
            MessageBox.Show(Me, "Select a single video in the list first.", "Rename video", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim oldPath As String = CStr(lstVideo.SelectedItems(0).Tag)
        Dim currentName As String = IO.Path.GetFileName(oldPath)

        Dim newName As String = currentName
        If Not PromptForText("Rename video", "New name for '" & currentName & "':", currentName, newName) Then Return
        newName = newName.Trim()
        ' An empty or unchanged name ends the rename quietly.
        If newName.Length = 0 OrElse newName = currentName Then Return
        ' The invalid characters include the path separators, so the new name cannot move the file
        ' to another folder. The name also replaces the extension, and none is added.
        If newName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show(Me, "That name contains characters that are not allowed in a file name.", _
                            "Rename video", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim newPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(oldPath), newName)
        ' File.Move throws when the target exists, so this check gives a clearer message first. A
        ' change of letter case alone finds the file itself on a case-insensitive file system.
        If IO.File.Exists(newPath) AndAlso Not String.Equals(newPath, oldPath, StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Me, "A file named '" & newName & "' already exists.", _
                            "Rename video", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            IO.File.Move(oldPath, newPath)
            RefreshOutputFileLists()
        Catch ex As Exception
            MessageBox.Show(Me, "The video could not be renamed:" & vbCrLf & vbCrLf & ex.Message, _
                            "Rename video", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Open the output_video folder of the selected project.
    Private Sub btnOpenVIdeoFolder2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenVIdeoFolder2.Click
        Dim projectFolder As String = SelectedOutputProjectFolder()
        ' An empty string means no project is selected.
        If projectFolder.Length = 0 Then
            MessageBox.Show(Me, "Select a project in the list first.", "Open video folder", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            OpenFolderInExplorer(IO.Path.Combine(projectFolder, "output_video"), FVM_DETAILS)
        Catch ex As Exception
            MessageBox.Show(Me, "The video folder could not be opened:" & vbCrLf & vbCrLf & ex.Message, _
                            "Open video folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub


    Private Sub btnShareWithEditors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShareWithEditors.Click
        CopyPreviewToTabs(_outputPreviewPic)
    End Sub

    Private Sub UpdateShareWithEditorsButton()
        ' Only a still image can be shared, not a video.
        btnShareWithEditors.Enabled = (Not _outputPreviewIsVideo) AndAlso _outputPreviewPic IsNot Nothing AndAlso _outputPreviewPic.Image IsNot Nothing
    End Sub

    Private Sub ShowDeleteErrorsIfAny(ByVal errors As List(Of String), ByVal title As String)
        If errors.Count = 0 Then Return
        MessageBox.Show(Me, "Some files could not be deleted:" & vbCrLf & vbCrLf & String.Join(vbCrLf, errors), _
                        title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

#End Region

#Region "Output tab - video thumbnails"

    ' Shell thumbnail of one file through the system's image factory: a fresh bitmap owned by the
    ' caller, or Nothing when the shell has no handler for the file or it could not be rendered.
    Private Shared Function GetShellThumbnail(ByVal filePath As String, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim iid As Guid = GetType(IShellItemImageFactory).GUID
        Dim factoryObject As Object = Nothing
        ' Only the resulting object is checked below, not a result code. Without a factory the
        ' function returns Nothing.
        SHCreateItemFromParsingName(filePath, IntPtr.Zero, iid, factoryObject)

        Dim factory As IShellItemImageFactory = TryCast(factoryObject, IShellItemImageFactory)
        If factory Is Nothing Then Return Nothing

        Dim hBitmap As IntPtr = IntPtr.Zero
        Try
            Dim size As New NativeSize With {.cx = width, .cy = height}
            ' ThumbnailOnly gives no icon fallback, and BiggerSizeOk allows a result larger than
            ' the requested size.
            factory.GetImage(size, ThumbnailOptions.BiggerSizeOk Or ThumbnailOptions.ThumbnailOnly, hBitmap)
            If hBitmap = IntPtr.Zero Then Return Nothing

            ' The returned bitmap is a new one, so disposing temp and deleting the handle in
            ' Finally leave it usable.
            Using temp As Bitmap = Image.FromHbitmap(hBitmap)
                Return New Bitmap(temp)
            End Using
        Finally
            ' The GDI handle and the COM object are freed even when GetImage or the copy throws.
            If hBitmap <> IntPtr.Zero Then DeleteObject(hBitmap)
            Marshal.ReleaseComObject(factory)
        End Try
    End Function

#End Region

#Region "Configuration tab - scene"

    ' One-time setup of the scene controls.
    Private Sub InitializeSceneControls()
        picImagePreview.BorderStyle = BorderStyle.FixedSingle
        picImagePreview.BackColor = SystemColors.ControlLight
        picImagePreview.SizeMode = PictureBoxSizeMode.Zoom

        lblImageNameAndSize.AutoSize = False
        lblImageNameAndSize.AutoEllipsis = True
        lblImageNameAndSize.Size = New Size(470, 20)

        ' Five digits allow up to 99999. Four digits for the damping edge cover its limit of 8192
        ' in DampingProblem.
        txtXSize.MaxLength = 5
        txtYsize.MaxLength = 5
        txtDampingEdgeSize.MaxLength = 4

        numScaleImageSource.Minimum = 0
        numScaleImageSource.Maximum = SceneSettings.MaxImageSourceScale
    End Sub

    ' Fills the controls from whatever the project's scene settings currently say. The preview image is
    ' loaded as a copy, so that no file ever stays locked by this form.
    Private Sub LoadSceneFromProject()
        If _project Is Nothing Then Return

        _scene = SceneSettings.FromConfig(_project.Config)

        ' The old image is dropped first, so a missing or unreadable file never leaves the
        ' previous image on show.
        ReplaceSceneImage(Nothing)
        If _scene.ImageFile.Length > 0 Then
            Dim fullPath As String = SceneSettings.ToFullPath(_project.FolderPath, _scene.ImageFile)
            If IO.File.Exists(fullPath) Then
                Try
                    ReplaceSceneImage(LoadImageCopy(fullPath))
                Catch ex As Exception
                    ' An unreadable image silently stays without an image.
                End Try
            End If
        End If

        ShowSceneInControls()
    End Sub

    ' Pushes the scene settings data into the controls - without the event handlers reacting to it.
    Private Sub ShowSceneInControls()
        ' While this flag is set, the change handlers return at once. Finally clears it even when
        ' setting a value throws.
        _loadingScene = True
        Try
            radUseSceneImage.Checked = _scene.UseImage
            radUserDefinedScene.Checked = Not _scene.UseImage
            txtXSize.Text = _scene.UserWidth.ToString(CultureInfo.InvariantCulture)
            txtYsize.Text = _scene.UserHeight.ToString(CultureInfo.InvariantCulture)
            chkDampingEdge.Checked = _scene.DampingEdgeEnabled
            txtDampingEdgeSize.Text = _scene.DampingEdgeSize.ToString(CultureInfo.InvariantCulture)
            chkUseImageSources.Checked = _scene.UseSources
            ' NumericUpDown.Value throws for numbers outside Minimum..Maximum, so the stored value
            ' goes through ClampToRange.
            numScaleImageSource.Value = ClampToRange(numScaleImageSource, _scene.ImageSourceScale)
            chkUseObjectSources.Checked = _scene.UseObjectSources
            numRefractiveIndex.Value = ClampToRange(numRefractiveIndex, _scene.BackgroundRefractiveIndex)

            ' Loaded values are shown in the normal color, which clears any red left over from
            ' earlier input.
            txtXSize.ForeColor = SystemColors.WindowText
            txtYsize.ForeColor = SystemColors.WindowText
        Finally
            _loadingScene = False
        End Try

        UpdateSceneControlState()
        UpdateScenePreview()
        ShowDampingValidity()
    End Sub

    ' Disables the controls that do not apply to the current scene setup.
    Private Sub UpdateSceneControlState()
        Dim usingImage As Boolean = _scene.UseImage

        ' Scene modes: either a file name with image (normal case) OR x & y 'user defined defaults'.
        btnLoadSceneImage.Enabled = usingImage
        lblImageNameAndSize.Enabled = usingImage
        txtXSize.Enabled = Not usingImage
        txtYsize.Enabled = Not usingImage
        lblX.Enabled = Not usingImage
        lblPix.Enabled = Not usingImage

        ' The background refractive index applies only to the user defined scene.
        numRefractiveIndex.Enabled = Not usingImage
        Label20.Enabled = Not usingImage

        ' Wave damping.
        txtDampingEdgeSize.Enabled = _scene.DampingEdgeEnabled
        Label1.Enabled = _scene.DampingEdgeEnabled

        ' Source settings.
        numScaleImageSource.Enabled = _scene.UseSources
        lblScaleImgSourceIntensity.Enabled = _scene.UseSources
    End Sub

    ' Synchronizes the scene image preview & its size label with the scene image.
    Private Sub UpdateScenePreview()
        UpdateImageLabel()

        If _scene.UseImage Then
            picImagePreview.SizeMode = PictureBoxSizeMode.Zoom
            ' The scene image is shown before the old empty preview is disposed, because the box
            ' may still be showing that preview. If _sceneImage is Nothing, the box stays empty.
            picImagePreview.Image = _sceneImage
            DisposeEmptyPreview()
        Else
            ' The user defined scene: an empty canvas preview of the chosen width & height.
            picImagePreview.SizeMode = PictureBoxSizeMode.CenterImage
            Dim empty As Bitmap = MakeEmptyCanvasPreview(_scene.UserWidth, _scene.UserHeight)
            ' The order is the same here: the new canvas is shown first, then the old one is
            ' disposed, and the new one is kept for later disposal.
            picImagePreview.Image = empty
            DisposeEmptyPreview()
            _emptyPreview = empty
        End If
    End Sub

    Private Sub UpdateImageLabel()
        If _scene.ImageFile.Length = 0 Then
            lblImageNameAndSize.Text = "(no image loaded)"
        ElseIf _sceneImage Is Nothing Then
            lblImageNameAndSize.Text = "(image not found or not readable: " & IO.Path.GetFileName(_scene.ImageFile) & ")"
        Else
            lblImageNameAndSize.Text = IO.Path.GetFileName(_scene.ImageFile) &
                                       "  (" & _sceneImage.Width.ToString(CultureInfo.InvariantCulture) &
                                       " x " & _sceneImage.Height.ToString(CultureInfo.InvariantCulture) & " px)"
        End If
    End Sub

    ' The 'empty canvas' preview for a user defined scene: a white rectangle with a gray border, having
    ' the same aspect ratio as the canvas and fitted into the preview box, labelled with its size.
    Private Function MakeEmptyCanvasPreview(ByVal canvasWidth As Integer, ByVal canvasHeight As Integer) As Bitmap
        ' This fits the canvas into the box with a 4 pixel margin on each side. A 208 x 158 client
        ' area gives 200 x 150, and an 800 x 400 canvas then scales by Min(0.25, 0.375) = 0.25 to
        ' 200 x 100.
        Dim maxWidth As Integer = Math.Max(16, picImagePreview.ClientSize.Width - 8)
        Dim maxHeight As Integer = Math.Max(16, picImagePreview.ClientSize.Height - 8)
        Dim scale As Double = Math.Min(maxWidth / canvasWidth, maxHeight / canvasHeight)
        ' The preview is at least 2 pixels on a side, so the border rectangle still fits.
        Dim previewWidth As Integer = Math.Max(2, CInt(canvasWidth * scale))
        Dim previewHeight As Integer = Math.Max(2, CInt(canvasHeight * scale))

        Dim empty As New Bitmap(previewWidth, previewHeight, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(empty)
            g.Clear(Color.White)
            Using borderPen As New Pen(Color.Gray)
                ' Using width - 1 and height - 1 keeps the right and bottom border lines inside
                ' the bitmap.
                g.DrawRectangle(borderPen, 0, 0, previewWidth - 1, previewHeight - 1)
            End Using
            Using f As New Font("Microsoft Sans Serif", 9.0F)
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    g.DrawString(canvasWidth.ToString(CultureInfo.InvariantCulture) & " x " &
                                 canvasHeight.ToString(CultureInfo.InvariantCulture) & " px (empty scene)",
                                 f, Brushes.Gray, New RectangleF(0, 0, previewWidth, previewHeight), sf)
                End Using
            End Using
        End Using
        Return empty
    End Function

    ' Disposes the 'empty canvas' preview image, if there is one.
    Private Sub DisposeEmptyPreview()
        If _emptyPreview Is Nothing Then Return
        _emptyPreview.Dispose()
        _emptyPreview = Nothing
    End Sub

    ' Assigns a new scene image and disposes the old one (taking it out of the preview first when it is
    ' shown there), then recomputes the shared glowing edges.
    Private Sub ReplaceSceneImage(ByVal newImage As Bitmap)
        Dim oldImage As Bitmap = _sceneImage
        _sceneImage = newImage

        If oldImage IsNot Nothing Then
            ' The preview lets go of the image before it is disposed, so its next paint does not
            ' use a disposed bitmap.
            If ReferenceEquals(picImagePreview.Image, oldImage) Then
                picImagePreview.Image = Nothing
            End If
            oldImage.Dispose()
        End If
        ' Passing Nothing clears both the scene image and its glowing edges.
        UpdateGlowEdgesImage()
    End Sub

    Private Sub ClearGlowEdgesImage()
        If _glowEdgesImage IsNot Nothing Then
            _glowEdgesImage.Dispose()
            _glowEdgesImage = Nothing
        End If
        If _glowOverlayCache IsNot Nothing Then
            _glowOverlayCache.Dispose()
            _glowOverlayCache = Nothing
        End If
    End Sub

    ' Recomputes the shared glowing edges image from the current scene image (to be called on every
    ' fresh image); edges exist only while the scene image is in use. The preview overlays are
    ' redone as well.
    Private Sub UpdateGlowEdgesImage()
        ClearGlowEdgesImage()
        If _scene.UseImage AndAlso _sceneImage IsNot Nothing Then
            _glowEdgesImage = ComputeGlowingEdges(_sceneImage)
        End If
        RefreshPreviewOverlay(_picField, FieldOverlayGain())
        RefreshPreviewOverlay(_picIntensity, IntensityOverlayGain())
    End Sub

    ' The gain for the overlay on the field and on the intensity preview: the 'display overlay' check
    ' box and its brightness level (0 when unchecked).
    Private Function FieldOverlayGain() As Double
        ' A gain of 0 makes the preview show the raw frame with no overlay.
        Return If(chkDiplayOverlayInField.Checked, CDbl(numBrightnessFieldOverlay.Value), 0.0)
    End Function

    Private Function IntensityOverlayGain() As Double
        Return If(chkDiplayOverlayInIntensity.Checked, CDbl(numBrightnessIntensityOverlay.Value), 0.0)
    End Function

    ' The edges of the image on a black background, brightest where the image changes most (3 bytes
    ' per pixel, very sudden edges end up clipped at full white).
    Private Shared Function ComputeGlowingEdges(ByVal source As Bitmap) As Bitmap
        Dim w As Integer = source.Width
        Dim h As Integer = source.Height
        Dim glow As New Bitmap(w, h, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(glow)
            g.Clear(Color.Black)
        End Using
        ' An image under 3 pixels on a side has no interior pixel for the 3x3 kernel, so it
        ' returns the plain black image.
        If w < 3 OrElse h < 3 Then Return glow

        ' The source is drawn into a 24 bpp bitmap first, so the loop can rely on exactly 3 bytes
        ' per pixel whatever the source format.
        Using rgbCopy As New Bitmap(w, h, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(rgbCopy)
                g.DrawImageUnscaled(source, 0, 0)
            End Using

            Dim rect As New Rectangle(0, 0, w, h)
            Dim srcData As BitmapData = rgbCopy.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Dim glowData As BitmapData = glow.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Try
                Dim srcStride As Integer = srcData.Stride
                Dim glowStride As Integer = glowData.Stride
                ' The buffers are sized stride * height with the padding included, so a row starts
                ' at y * stride.
                Dim src(srcStride * h - 1) As Byte
                ' dst starts all zero and is copied back over the whole locked image. That is why
                ' the first and last rows and columns stay black.
                Dim dst(glowStride * h - 1) As Byte
                Marshal.Copy(srcData.Scan0, src, 0, src.Length)

                ' Sobel gradient magnitude (scaled by a quarter) on every color channel, without
                ' touching the outer pixels of the image.
                For y As Integer = 1 To h - 2
                    Dim srcAbove As Integer = (y - 1) * srcStride
                    Dim srcHere As Integer = y * srcStride
                    Dim srcBelow As Integer = (y + 1) * srcStride
                    Dim dstHere As Integer = y * glowStride

                    For x As Integer = 1 To w - 2
                        ' aboveLeft, hereLeft and belowLeft point at the left neighbour (column x - 1) in the rows
                        ' above, at and below. Adding 3 and 6 reaches the centre and right
                        ' columns, while the output byte sits at column x.
                        Dim aboveLeft As Integer = srcAbove + (x - 1) * 3
                        Dim hereLeft As Integer = srcHere + (x - 1) * 3
                        Dim belowLeft As Integer = srcBelow + (x - 1) * 3
                        Dim d As Integer = dstHere + x * 3

                        ' Each of the three bytes of a 24 bpp pixel is filtered on its own, so
                        ' colored edges keep their hue.
                        For c As Integer = 0 To 2
                            Dim tl As Integer = src(aboveLeft + c) : Dim tc As Integer = src(aboveLeft + 3 + c) : Dim tr As Integer = src(aboveLeft + 6 + c)
                            Dim ml As Integer = src(hereLeft + c) : Dim mr As Integer = src(hereLeft + 6 + c)
                            Dim bl As Integer = src(belowLeft + c) : Dim bc As Integer = src(belowLeft + 3 + c) : Dim br As Integer = src(belowLeft + 6 + c)

                            ' Sobel kernels on the 3x3 neighbourhood. A hard vertical step from 0
                            ' to 255 gives gx = 255 + 2*255 + 255 = 1020 and gy = 0, and 1020 *
                            ' 0.25 = 255, which is exactly full white.
                            Dim gx As Integer = (tr + 2 * mr + br) - (tl + 2 * ml + bl)
                            Dim gy As Integer = (bl + 2 * bc + br) - (tl + 2 * tc + tr)

                            ' The largest possible magnitude is sqrt(1020² + 1020²) * 0.25, about
                            ' 361. Steep diagonal edges are therefore clipped to 255 by the Min
                            ' below.
                            Dim value As Double = Math.Sqrt(CDbl(gx) * gx + CDbl(gy) * gy) * 0.25
                            dst(d + c) = CByte(Math.Min(255.0, value))
                        Next
                    Next
                Next

                Marshal.Copy(dst, 0, glowData.Scan0, dst.Length)
            Finally
                rgbCopy.UnlockBits(srcData)
                glow.UnlockBits(glowData)
            End Try
        End Using
        Return glow
    End Function

    ' The glowing edges image, resized to the target size; cached for repeated compositions at the
    ' same size.
    Private Function GetGlowOverlayResized(ByVal targetSize As Size) As Bitmap
        ' The cached bitmap stays owned by this form and is disposed by ClearGlowEdgesImage or by
        ' the next size change. Callers never dispose it.
        If _glowEdgesImage Is Nothing Then Return Nothing
        If _glowOverlayCache IsNot Nothing AndAlso _glowOverlayCacheSize.Equals(targetSize) Then
            Return _glowOverlayCache
        End If

        If _glowOverlayCache IsNot Nothing Then _glowOverlayCache.Dispose()
        ' A bitmap cannot have a zero width or height, hence the floor of 1.
        Dim resized As New Bitmap(Math.Max(1, targetSize.Width), Math.Max(1, targetSize.Height), PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(resized)
            g.Clear(Color.Black)
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear
            g.DrawImage(_glowEdgesImage, New Rectangle(Point.Empty, targetSize))
        End Using
        _glowOverlayCache = resized
        _glowOverlayCacheSize = targetSize
        Return _glowOverlayCache
    End Function

    ' Returns a new bitmap: a copy of the frame with the glowing edges, scaled by the gain, added on
    ' top. The caller owns the result.
    Private Function ComposeGlowOverlay(ByVal frame As Bitmap, ByVal gain As Double) As Bitmap
        ' The overlay is resized to the frame size, so the same rectangle can be locked in both
        ' bitmaps. The returned bitmap belongs to the cache and is not disposed here.
        Dim overlay As Bitmap = GetGlowOverlayResized(frame.Size)
        Dim output As New Bitmap(frame)
        If overlay Is Nothing Then Return output
        ' A negative gain counts as 0, which leaves the copy unchanged.
        Dim brightness As Double = Math.Max(0.0, gain)
        ' This is the byte count of the copy's own pixel format. For 32 bpp it is 4, and the
        ' fourth (alpha) byte is left untouched. Formats under 24 bpp come back as a plain copy.
        Dim channels As Integer = Image.GetPixelFormatSize(output.PixelFormat) \ 8
        If channels < 3 Then Return output

        Dim rect As New Rectangle(0, 0, frame.Width, frame.Height)
        Dim outData As BitmapData = output.LockBits(rect, ImageLockMode.ReadWrite, output.PixelFormat)
        Dim glowData As BitmapData = overlay.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        Try
            Dim outStride As Integer = outData.Stride
            Dim glowStride As Integer = glowData.Stride
            Dim h As Integer = frame.Height
            Dim w As Integer = frame.Width
            Dim outBytes(outStride * h - 1) As Byte
            Dim glowBytes(glowStride * h - 1) As Byte
            Marshal.Copy(outData.Scan0, outBytes, 0, outBytes.Length)
            Marshal.Copy(glowData.Scan0, glowBytes, 0, glowBytes.Length)

            For y As Integer = 0 To h - 1
                Dim outRow As Integer = y * outStride
                Dim glowRow As Integer = y * glowStride
                For x As Integer = 0 To w - 1
                    Dim outPos As Integer = outRow + x * channels
                    Dim glowPos As Integer = glowRow + x * 3
                    ' This is an additive blend with clipping. A frame byte of 200 plus a glow
                    ' byte of 100 at gain 0.8 gives 280, which is stored as 255.
                    outBytes(outPos) = CByte(Math.Min(255.0, outBytes(outPos) + glowBytes(glowPos) * brightness))
                    outBytes(outPos + 1) = CByte(Math.Min(255.0, outBytes(outPos + 1) + glowBytes(glowPos + 1) * brightness))
                    outBytes(outPos + 2) = CByte(Math.Min(255.0, outBytes(outPos + 2) + glowBytes(glowPos + 2) * brightness))
                Next
            Next
            Marshal.Copy(outBytes, 0, outData.Scan0, outBytes.Length)
        Finally
            output.UnlockBits(outData)
            overlay.UnlockBits(glowData)
        End Try

        Return output
    End Function

    ' Assigns a new frame to the preview box, composed with the glowing edges when the gain is above
    ' zero: the box takes ownership of the given frame (it is stored in the Tag for later
    ' compositions), the previously shown view and frame are disposed.
    Private Sub SetPreviewFrame(ByVal box As PictureBox, ByVal frame As Bitmap, ByVal gain As Double)
        Dim oldView As Image = box.Image
        Dim oldFrame As Bitmap = TryCast(box.Tag, Bitmap)
        ' The raw frame is kept in the Tag, so the overlay can later be recomposed or removed
        ' without losing the frame.
        box.Tag = frame
        ' The new image is assigned before anything is disposed, so the box never paints a
        ' disposed bitmap.
        box.Image = If(gain > 0.0 AndAlso _glowEdgesImage IsNot Nothing, ComposeGlowOverlay(frame, gain), frame)
        ' When no overlay was shown, the old view is the old frame itself. It is then disposed
        ' only once, by the next line.
        If oldView IsNot Nothing AndAlso Not ReferenceEquals(oldView, oldFrame) Then oldView.Dispose()
        If oldFrame IsNot Nothing Then oldFrame.Dispose()
    End Sub

    ' Recomposes the last frame shown in the box with the glowing edges, or removes them again.
    Private Sub RefreshPreviewOverlay(ByVal box As PictureBox, ByVal gain As Double)
        If box Is Nothing Then Return
        Dim frame As Bitmap = TryCast(box.Tag, Bitmap)
        If frame Is Nothing Then Return

        Dim oldView As Image = box.Image
        box.Image = If(gain > 0.0 AndAlso _glowEdgesImage IsNot Nothing, ComposeGlowOverlay(frame, gain), frame)
        ' The frame stays in the Tag. The old view is disposed only when it was a composed copy
        ' rather than the frame.
        If oldView IsNot Nothing AndAlso Not ReferenceEquals(oldView, frame) Then oldView.Dispose()
    End Sub

    ' The 'display overlay' check boxes and the overlay brightness changes.
    Private Sub chkDiplayOverlayInField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDiplayOverlayInField.CheckedChanged
        RefreshPreviewOverlay(_picField, FieldOverlayGain())
    End Sub

    Private Sub chkDiplayOverlayInIntensity_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDiplayOverlayInIntensity.CheckedChanged
        RefreshPreviewOverlay(_picIntensity, IntensityOverlayGain())
    End Sub

    Private Sub numBrightnessFieldOverlay_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numBrightnessFieldOverlay.ValueChanged
        RefreshPreviewOverlay(_picField, FieldOverlayGain())
    End Sub

    Private Sub numBrightnessIntensityOverlay_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numBrightnessIntensityOverlay.ValueChanged
        RefreshPreviewOverlay(_picIntensity, IntensityOverlayGain())
    End Sub

    ' Loads an image as a copy, so that no file ever stays locked by this form.
    Private Shared Function LoadImageCopy(ByVal fullPath As String) As Bitmap
        Using fs As New IO.FileStream(fullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Using source As Image = Image.FromStream(fs)
                ' Image.FromStream needs its stream for the life of the image, but this copy does
                ' not, so the file is closed at once. FileShare.ReadWrite lets other programs keep
                ' writing to the file meanwhile.
                Return New Bitmap(source)
            End Using
        End Using
    End Function

    ' The canvas size: the scene image dimensions, or the user defined width & height. It is
    ' Size.Empty when the scene image could not be loaded.
    Private Function EffectiveCanvas() As Size
        If _scene.UseImage Then
            ' Size.Empty signals an unknown canvas to callers, which test for a width or height of
            ' 0 or less.
            Return If(_sceneImage Is Nothing, Size.Empty, _sceneImage.Size)
        End If
        Return New Size(_scene.UserWidth, _scene.UserHeight)
    End Function

    ' Puts a copy of the scene image (or a black image of the canvas size) in place of whatever is in
    ' the given picture box. Shows a message instead when the canvas size is not known.
    Private Sub ImportSceneImageInto(ByVal pic As PictureBox)
        Dim oldImage As Image = pic.Image
        Dim newImage As Bitmap

        If _scene.UseImage AndAlso _sceneImage IsNot Nothing Then
            ' This is a copy, so the box owns its bitmap and disposing it later never touches
            ' _sceneImage.
            newImage = New Bitmap(_sceneImage)
        Else
            Dim sz As Size = EffectiveCanvas()
            If sz.Width <= 0 OrElse sz.Height <= 0 Then
                MessageBox.Show(Me, "The canvas size is not known yet" & vbCrLf & _
                                "(choose a scene image, or a user defined width and height, on the Configuration tab first).", _
                                "Import scene image", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            newImage = New Bitmap(sz.Width, sz.Height)
            Using g As Graphics = Graphics.FromImage(newImage)
                g.Clear(Color.Black)
            End Using
        End If

        pic.Image = newImage
        pic.Invalidate()
        ' The old image is disposed only after the new one is in place. On the early return above,
        ' it stays shown.
        If oldImage IsNot Nothing Then oldImage.Dispose()
    End Sub

    ' Loads a copy of the scene image (or a black image of the canvas size) into the given box, when
    ' it has no image yet. It stays without an image when the canvas size is not known.
    Private Sub AutoLoadSceneImageIfEmpty(ByVal pic As PictureBox)
        ' An image already in the box is never replaced.
        If pic Is Nothing OrElse pic.Image IsNot Nothing Then Return

        If _scene.UseImage AndAlso _sceneImage IsNot Nothing Then
            pic.Image = New Bitmap(_sceneImage)
            pic.Invalidate()
            Return
        End If

        Dim sz As Size = EffectiveCanvas()
        If sz.Width <= 0 OrElse sz.Height <= 0 Then Return
        Dim newImage As New Bitmap(sz.Width, sz.Height)
        Using g As Graphics = Graphics.FromImage(newImage)
            g.Clear(Color.Black)
        End Using
        pic.Image = newImage
        pic.Invalidate()
    End Sub

    Private Shared Function TryParseInt(ByVal text As String, ByVal minValue As Integer, ByVal maxValue As Integer, ByRef value As Integer) As Boolean
        ' NumberStyles.None rejects signs, decimals and group separators, so "-5" and "1,000"
        ' fail. Numbers beyond the Integer range fail too.
        If Integer.TryParse(text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, value) Then
            Return value >= minValue AndAlso value <= maxValue
        End If
        Return False
    End Function

    ' Empty string when the damping edge size is a workable value, otherwise a complaint.
    Private Function DampingProblem(ByVal text As String, ByRef value As Integer) As String
        If Not TryParseInt(text, 1, SceneSettings.MaxDampingEdgeSize, value) Then
            Return "Enter a whole number of pixels, 1 or more."
        End If

        ' Canvas-dependent check: a damping edge can only work when there is room for it. It is
        ' skipped when the canvas size is not known.
        Dim sz As Size = EffectiveCanvas()
        ' On a 300 x 200 canvas the edge must be under 100, because 2 * 100 >= 200 is rejected.
        ' Size.Empty has width 0, which skips the check.
        If sz.Width > 0 AndAlso 2 * value >= Math.Min(sz.Width, sz.Height) Then
            Return "The damping edge must be less than half of the smaller canvas side (" & Math.Min(sz.Width, sz.Height).ToString(CultureInfo.InvariantCulture) & " px)."
        End If
        Return ""
    End Function

    ' Colors the damping edge size red when a workable value was not entered.
    Private Sub ShowDampingValidity()
        Dim value As Integer
        If DampingProblem(txtDampingEdgeSize.Text, value).Length = 0 Then
            txtDampingEdgeSize.ForeColor = SystemColors.WindowText
        Else
            txtDampingEdgeSize.ForeColor = Color.Red
        End If
    End Sub

    ' The 'scene image' versus 'user defined' scene buttons: the 'use scene image' button decides
    ' whether the x & y fields & the refractive index in background are disabled.
    Private Sub SceneMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radUseSceneImage.CheckedChanged, radUserDefinedScene.CheckedChanged
        If _loadingScene Then Return
        Dim rad As RadioButton = DirectCast(sender, RadioButton)
        ' Both buttons raise this event on every switch. Only the newly checked one does the work,
        ' so the work runs once.
        If Not rad.Checked Then Return

        _scene.UseImage = ReferenceEquals(rad, radUseSceneImage)
        ' The scene image stays loaded in user defined mode, so its edges can be recomputed from
        ' it here; without a scene image in use there are no glowing edges to show.
        UpdateGlowEdgesImage()

        UpdateSceneControlState()
        UpdateScenePreview()
        ShowDampingValidity()
        MarkProjectChanged()
    End Sub

#End Region

End Class
