' Paints two preview views for the form: a shared routine draws one source's marker and name, plus
' a dashed extent rectangle for composite sources, and the Paint handler plots every element of
' the list being edited. The handler either fits the elements to the control or draws them at one
' pixel per unit. Resizing the picture box and toggling the auto-rescale checkbox both invalidate
' it, so Paint reruns with the new scale. The rest of the file declares small holder types: a
' project list entry, a bundle of one probe's controls, and COM interop declarations for the
' shell's thumbnail factory.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' -------- Preview drawing --------
    ''' <summary>
    ''' Draw a single source marker: a small dot/cross at the source position with the
    ''' source name rendered next to it. For composite sources the spacing is also
    ''' shown as a dashed rectangle centred on the source position so the extent of the
    ''' array is obvious.
    ''' </summary>
    Private Shared Sub DrawSourceMarker(g As Graphics, s As SourceSettings,
                                        area As RectangleF, sx As Single, sy As Single,
                                        isCurrent As Boolean)
        ' Current source: gold marker. Other sources: subdued blue marker.
        Dim markerColor As Color = If(isCurrent,
                                      Color.FromArgb(230, 255, 208, 64),
                                      Color.FromArgb(200, 64, 180, 255))
        ' The current source gets a slightly larger ring, so it stands out among the other
        ' markers.
        Dim dotRadius As Single = If(isCurrent, 5.0F, 4.0F)


        ' Source coordinates are scaled separately per axis and offset by the area origin. For
        ' example, area.X=10, PosX=20 and sx=2 give px=50.
        Dim px As Single = area.X + CSng(s.PosX) * sx
        Dim py As Single = area.Y + CSng(s.PosY) * sy

        ' Composite bounding rectangle (spacing extent) - dashed so the eye doesn't
        ' confuse it with real geometry on the source.
        If s.MainType = SourceMainType.Composite Then
            Dim halfX As Double = 0, halfY As Double = 0
            Dim extra As Double = 0
            ' The randomize amount widens the box only when the source inherits and randomizes and
            ' position randomizing is on. Otherwise extra stays 0.
            If s.CompositeMode = SourceCompositeMode.InheritAndRandomize AndAlso s.RandomizePosition Then
                extra = CDbl(s.RandomizePositionAmount)
            End If

            ' Half extent is (count-1)*|spacing|/2 + extra + 0.5. For example, ArraySizeX=3 and
            ' SpacingX=4 give 4.5, a box 9 units wide before scaling. Abs makes negative spacing
            ' give the same box, and the 0.5 pad keeps a one-element array one unit wide.
            halfX = (s.ArraySizeX - 1) * Math.Abs(s.SpacingX) / 2.0 + extra + 0.5
            halfY = (s.ArraySizeY - 1) * Math.Abs(s.SpacingY) / 2.0 + extra + 0.5
            Dim w As Single = CSng(halfX * 2 * sx)
            Dim h As Single = CSng(halfY * 2 * sy)

            Using dash As Pen = New Pen(markerColor, If(isCurrent, 1.5F, 1.0F))
                dash.DashStyle = DashStyle.Dash
                ' The rectangle is offset by half its size so it is centred on the marker
                ' position.
                g.DrawRectangle(dash, px - w / 2, py - h / 2, w, h)
            End Using
        End If

        ' Source marker cross + dot.
        Using pen As New Drawing.Pen(markerColor, If(isCurrent, 2.0F, 1.5F))
            g.DrawEllipse(pen, px - dotRadius, py - dotRadius, dotRadius * 2, dotRadius * 2)
            ' The cross arms reach 3 pixels past the ring on each side.
            g.DrawLine(pen, px - dotRadius - 3, py, px + dotRadius + 3, py)
            g.DrawLine(pen, px, py - dotRadius - 3, px, py + dotRadius + 3)
        End Using

        ' Name label.
        Using font As New Drawing.Font("Segoe UI", 11, FontStyle.Bold, GraphicsUnit.Pixel),
              brush As New SolidBrush(markerColor)
            ' The label sits to the right of the ring and a little above its centre.
            g.DrawString(s.Name, font, brush, px + dotRadius + 4, py - dotRadius - 2)
        End Using

    End Sub


    Private Sub picPreviewSource_Paint(sender As Object, e As PaintEventArgs) Handles picPreviewSource.Paint
        e.Graphics.Clear(Color.Black)
        ' The surface is cleared first, so with no edited object or no elements the result is a
        ' plain black box.
        Dim listElements = If(_editing IsNot Nothing, _editing.Elements, Nothing)
        If listElements Is Nothing OrElse listElements.Count = 0 Then Exit Sub

        ' Getting the scaling
        Dim minPosX = listElements(0).PosX
        Dim maxPosX = listElements(0).PosX
        Dim minPosY = listElements(0).PosY
        Dim maxPosY = listElements(0).PosY
        ' Finds the bounding box of all element positions, with the min and max seeded from the
        ' first element.
        For Each s In listElements
            If s.PosX < minPosX Then minPosX = s.PosX
            If s.PosX > maxPosX Then maxPosX = s.PosX
            If s.PosY < minPosY Then minPosY = s.PosY
            If s.PosY > maxPosY Then maxPosY = s.PosY
        Next

        Dim width As Single = picPreviewSource.ClientSize.Width
        Dim height As Single = picPreviewSource.ClientSize.Height
        ' A control with zero width or height (for example while minimized) gives nothing to plot
        ' and would make the scale meaningless.
        If width <= 0 OrElse height <= 0 Then Exit Sub
        ' The midpoint of the bounding box is mapped to the centre of the control.
        Dim midPosX As Single = (minPosX + maxPosX) / 2.0F
        Dim midPosY As Single = (minPosY + maxPosY) / 2.0F
        Dim pixelsPerUnit As Single

        ' If the checkbox does not exist, auto-rescale is treated as on.
        Dim autoRescale As Boolean = chkAutoRescaleSourceOn Is Nothing OrElse chkAutoRescaleSourceOn.Checked

        If autoRescale Then
            ' A single scale is used for both axes, so the larger of the two spans decides it and
            ' the aspect ratio is kept.
            Dim maxDist As Single = Math.Max(maxPosX - minPosX, maxPosY - minPosY) / 2.0F

            ' A single element, or all elements at one point, gives zero span. Forcing 1 avoids
            ' dividing by zero.
            If maxDist <= 0 Then maxDist = 1
            Dim displaySpan As Single = Math.Min(width, height) * 0.7F ' plot span in pixels
            ' Example: a 200x100 control with spans 10 and 4 gives maxDist=5, displaySpan=70 and
            ' pixelsPerUnit=7. The larger span then covers 70% of the shorter side.
            pixelsPerUnit = displaySpan / (maxDist * 2)
        Else
            ' Manual mode draws positions at one pixel per unit, still centred on the midpoint, so
            ' distant elements may fall outside the control.
            pixelsPerUnit = 1.0F
        End If

        Using markerBrush = New SolidBrush(Color.White)
            For Each s In listElements
                Dim pictureX = width / 2 + (s.PosX - midPosX) * pixelsPerUnit
                Dim pictureY = height / 2 + (s.PosY - midPosY) * pixelsPerUnit

                ' A fitted plot uses 6-pixel dots centred on the point. Unscaled mode draws a
                ' single pixel, so dense layouts stay distinguishable.
                If autoRescale Then
                    e.Graphics.FillEllipse(markerBrush, pictureX - 3, pictureY - 3, 6, 6)
                Else
                    e.Graphics.FillRectangle(markerBrush, pictureX, pictureY, 1, 1)
                End If
            Next
        End Using
    End Sub

    Private Sub picPreviewSource_SizeChanged(sender As Object, e As EventArgs) Handles picPreviewSource.SizeChanged
        ' Repaints so the fit is recomputed for the new client size.
        picPreviewSource.Invalidate()
    End Sub

    Private Sub chkAutoRescaleSourceOn_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoRescaleSourceOn.CheckedChanged
        ' Repaints to switch between fitted dots and one-pixel-per-unit points.
        picPreviewSource.Invalidate()

    End Sub

    ''' <summary>
    ''' Immutable name and modification time pair, set once in the constructor.
    ''' </summary>
    Private NotInheritable Class ProjectListEntry
        Public ReadOnly Name As String
        Public ReadOnly LastModified As DateTime

        Public Sub New(entryName As String, entryLastModified As DateTime)
            Name = entryName
            LastModified = entryLastModified
        End Sub
    End Class

    ''' <summary>
    ''' Immutable bundle of the controls that make up one probe's settings, together with its index
    ''' and title. All fields are read-only after construction.
    ''' </summary>
    Private NotInheritable Class ProbeControlSet
        Public ReadOnly Index As Integer
        Public ReadOnly Title As String
        Public ReadOnly ChkOn As CheckBox
        Public ReadOnly CmbPlaceOn As ComboBox
        Public ReadOnly CmbMeasurement As ComboBox
        Public ReadOnly CmbProbeType As ComboBox
        Public ReadOnly CmbBoxSize As ComboBox
        Public ReadOnly NumAPosX As NumericUpDown
        Public ReadOnly NumAPosY As NumericUpDown
        Public ReadOnly NumBPosX As NumericUpDown
        Public ReadOnly NumBPosY As NumericUpDown
        Public ReadOnly ButPick As Button
        Public ReadOnly RadRunning As RadioButton
        Public ReadOnly RadFull As RadioButton
        Public ReadOnly ChkAutoX As CheckBox
        Public ReadOnly ChkAutoY As CheckBox
        Public ReadOnly TxtMinY As TextBox
        Public ReadOnly TxtMaxY As TextBox
        Public ReadOnly ChkStartAfter As CheckBox
        Public ReadOnly TxtStartAfter As TextBox
        Public ReadOnly NumRunningWindow As NumericUpDown
        Public ReadOnly BOnlyControls As Control()
        Public ReadOnly PickButtonText As String

        Public Sub New(indexValue As Integer, titleValue As String, chkOnValue As CheckBox,
                       cmbPlaceOnValue As ComboBox, cmbMeasurementValue As ComboBox,
                       cmbProbeTypeValue As ComboBox, cmbBoxSizeValue As ComboBox,
                       numAPosXValue As NumericUpDown, numAPosYValue As NumericUpDown,
                       numBPosXValue As NumericUpDown, numBPosYValue As NumericUpDown,
                       butPickValue As Button, radRunningValue As RadioButton, radFullValue As RadioButton,
                       chkAutoXValue As CheckBox, chkAutoYValue As CheckBox,
                       txtMinYValue As TextBox, txtMaxYValue As TextBox,
                       chkStartAfterValue As CheckBox, txtStartAfterValue As TextBox,
                       numRunningWindowValue As NumericUpDown, bOnlyControlsValue As Control())
            Index = indexValue
            Title = titleValue
            ChkOn = chkOnValue
            CmbPlaceOn = cmbPlaceOnValue
            CmbMeasurement = cmbMeasurementValue
            CmbProbeType = cmbProbeTypeValue
            CmbBoxSize = cmbBoxSizeValue
            NumAPosX = numAPosXValue
            NumAPosY = numAPosYValue
            NumBPosX = numBPosXValue
            NumBPosY = numBPosYValue
            ButPick = butPickValue
            RadRunning = radRunningValue
            RadFull = radFullValue
            ChkAutoX = chkAutoXValue
            ChkAutoY = chkAutoYValue
            TxtMinY = txtMinYValue
            TxtMaxY = txtMaxYValue
            ChkStartAfter = chkStartAfterValue
            TxtStartAfter = txtStartAfterValue
            NumRunningWindow = numRunningWindowValue
            BOnlyControls = bOnlyControlsValue
            ' The pick button's caption is captured at construction. Later changes to the button's
            ' text do not alter this stored value.
            PickButtonText = butPickValue.Text
        End Sub
    End Class

    ''' <summary>
    ''' COM declaration of the shell image factory interface, derived from IUnknown. GetImage
    ''' returns a bitmap handle through phbm.
    ''' </summary>
    <ComImport, Guid("bcc18b79-ba16-442f-80c4-8a59c30c463b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItemImageFactory
        Sub GetImage(<[In]> size As NativeSize, <[In]> flags As ThumbnailOptions, <Out> ByRef phbm As IntPtr)
    End Interface

    ''' <summary>
    ''' Plain pair of 32-bit integers, width cx and height cy, passed by value to GetImage.
    ''' </summary>
    Private Structure NativeSize
        Public cx As Integer
        Public cy As Integer
    End Structure

    ''' <summary>
    ''' Flag values for GetImage, marked Flags so they can be combined with Or. For example,
    ''' BiggerSizeOk Or ThumbnailOnly gives 9.
    ''' </summary>
    <Flags>
    Private Enum ThumbnailOptions As Integer
        None = 0
        BiggerSizeOk = 1
        ThumbnailOnly = 8
    End Enum
End Class
