''' <summary>
''' The colour table that a view is painted with: one ARGB value per entry of a colour scheme,
''' with the view's offset (black level) already applied. FrameRenderer picks the entries.
''' </summary>
Public NotInheritable Class ColorLut

    ''' <summary>One ARGB value per scheme entry, lowest entry first.</summary>
    Public ReadOnly Property Argb As Integer()

    Private Sub New(values As Integer())
        Argb = values
    End Sub

    ''' <summary>
    ''' Builds the table for a scheme. blackLevel is the view's offset (-1 to 1), in the units of
    ''' the scheme's scale: a field scheme spans -1 to +1, so 1 shifts by half the table; any other
    ''' scheme spans 0 to max, so 1 shifts by the whole table. Entry i then shows the scheme's
    ''' colour at i + shift, clamped to the scheme's ends; a positive offset brightens the values.
    ''' </summary>
    ''' <param name="reversed">True flips the table, so the lowest value gets the last colour.</param>
    ''' <param name="inverted">True replaces each colour by its complement (255 minus each channel).</param>
    ''' <param name="grayscale">True replaces each colour by a gray of the same luminance.</param>
    Public Shared Function Build(scheme As ColorScheme, reversed As Boolean, blackLevel As Double,
                                 inverted As Boolean, grayscale As Boolean) As ColorLut
        Dim last As Integer = ColorScheme.EntryCount - 1
        ' Example: a field scheme with offset -0.05 shows entry 127 (zero) with the colour of
        ' position 127 - 6.35.
        Dim span As Double = If(scheme.SchemeType = ColorScheme.SchemeTypeField, last / 2.0, last)
        Dim shift As Double = blackLevel * span
        Dim values(last) As Integer
        For i As Integer = 0 To last
            Dim position As Double = i + shift
            Dim c As Color = scheme.SampleAt(If(reversed, last - position, position))
            If inverted Then c = Color.FromArgb(255 - c.R, 255 - c.G, 255 - c.B)
            If grayscale Then
                Dim y As Integer = CInt(0.299 * c.R + 0.587 * c.G + 0.114 * c.B)
                c = Color.FromArgb(y, y, y)
            End If
            values(i) = c.ToArgb()
        Next
        Return New ColorLut(values)
    End Function

End Class
