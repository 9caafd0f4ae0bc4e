Public Class ColorScheme

    ''' <summary>
    ''' 255 is also the upper clamp applied to each color channel in LerpChannel.
    ''' </summary>
    Public Const EntryCount As Integer = 255
    Public Const StopCount As Integer = 9

    Private _entries() As Color
    Private _stops() As Color

    ' Plain text constants for SchemeType values
    Public Const SchemeTypeField As String = "field"
    Public Const SchemeTypeIntensity As String = "intensity"

    ' Properties

    Public Property Name As String
    Public Property Origin As String
    Public Property Category As String
    Public Property SchemeType As String
    Public Property FilePath As String

    Public Sub New(schemeName As String, colors As IList(Of Color))
        If colors Is Nothing Then Throw New ArgumentNullException("colors")
        Me.Name = schemeName
        Me.Origin = ""
        Me.Category = ""
        Me.SchemeType = ""
        Me.FilePath = ""
        ' Fewer than 2 colors throws in Resample. Every scheme ends up with exactly 255 entries.
        Me._entries = Resample(colors, EntryCount)
    End Sub

    ''' <summary>A copy of the 255 stored colors.</summary>
    ReadOnly Property Entries() As Color()
        Get
            Return DirectCast(Me._entries.Clone(), Color())
        End Get
    End Property

    Public Function GetEntry(index As Integer) As Color
        ' Index must be 0 to 254. Anything else throws.
        Return Me._entries(index)
    End Function

    ''' <summary>
    ''' True if this scheme carries its source stops, so it can be edited in the color
    ''' scheme editor. Always True for schemes created in the editor; False for a raw
    ''' 255-entry scheme created in code with the colors-only constructor.
    ''' </summary>
    ReadOnly Property HasStops() As Boolean
        Get
            Return Me._stops IsNot Nothing
        End Get
    End Property

    ''' <summary>A copy of the stop colors, or Nothing if HasStops is False.</summary>
    ReadOnly Property Stops() As Color()
        Get
            If Me._stops Is Nothing Then Return Nothing
            Return DirectCast(Me._stops.Clone(), Color())
        End Get
    End Property

    ''' <summary>
    ''' Sample the scheme at a fractional position between 0 and 254, linearly
    ''' interpolating between adjacent entries. Positions outside the range are clamped.
    ''' </summary>
    Public Function SampleAt(position As Double) As Color
        If position <= 0.0 Then Return Me._entries(0)
        If position >= (EntryCount - 1) Then Return Me._entries(EntryCount - 1)
        Dim lower As Integer = CInt(Math.Floor(position))
        ' Example: position 10.25 blends entries 10 and 11 with weight 0.25.
        Return Lerp(Me._entries(lower), Me._entries(lower + 1), (position - lower))
    End Function

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    ''' <summary>
    ''' Factory method: create a ColorScheme directly from an array of stop colors.
    ''' 255 colors are interpolated from the n stops instead of just resampled.
    ''' </summary>
    Public Shared Function FromStops(schemeName As String, stops As IList(Of Color)) As ColorScheme
        ' InterpolateStops rejects anything but 9 stops before the scheme is built. Its 255
        ' entries pass through Resample unchanged.
        Dim scheme As New ColorScheme(schemeName, InterpolateStops(stops))
        scheme.AttachStops(stops)
        scheme.Origin = "9-stop gradient made in the color scheme editor"
        scheme.Category = "custom"
        Return scheme
    End Function

    ''' <summary>Attach the source stops so the scheme can be edited in the editor.</summary>
    Friend Sub AttachStops(stops As IList(Of Color))
        If stops Is Nothing OrElse stops.Count <> StopCount Then Throw New ArgumentException("Exactly 9 stops are required.")
        Dim copy(StopCount - 1) As Color
        ' Copied so later edits to the caller's list do not change the scheme.
        stops.CopyTo(copy, 0)
        Me._stops = copy
    End Sub

    ''' <summary>
    ''' Change one stop and re-interpolate the 255 entries. Requires HasStops.
    ''' stopIndex is the 0-based list index: 0 = the low end, 8 = the high end.
    ''' </summary>
    Public Sub SetStop(stopIndex As Integer, value As Color)
        If Me._stops Is Nothing Then Throw New InvalidOperationException("This scheme has no editable stops. Use ToStopScheme first.")
        If stopIndex < 0 OrElse stopIndex >= StopCount Then Throw New ArgumentOutOfRangeException("stopIndex")
        ' Alpha is fixed at 255
        Me._stops(stopIndex) = Color.FromArgb(value.R, value.G, value.B)
        ' All 255 entries are rebuilt from the stops, replacing any entries that came from
        ' elsewhere.
        Me._entries = InterpolateStops(Me._stops)
    End Sub

    Public Function ToStopScheme(newName As String) As ColorScheme
        ' Sample 9 evenly-spaced colors from the current 255-entry scheme,
        ' then interpolate those 9 stops back into 255 entries.
        Dim stops(StopCount - 1) As Color
        ' Stop 0 takes entry 0 and stop 8 takes entry 254, so both ends survive the conversion.
        For i As Integer = 0 To ColorScheme.StopCount - 1
            ' index spacing is 254/8 = 31.75
            stops(i) = SampleAt(i * (EntryCount - 1) / (ColorScheme.StopCount - 1))
        Next
        Dim copy As ColorScheme = ColorScheme.FromStops(newName, stops)
        copy.Origin = "9-stop copy of scheme '" & Me.Name & "'"
        ' Category stays "custom" from FromStops. Only the type carries over.
        copy.SchemeType = Me.SchemeType
        Return copy
    End Function

    Public Function Clone(newName As String) As ColorScheme
        ' The entries already number 255, so Resample copies them as they are, alpha included.
        Dim copy As New ColorScheme(newName, Me._entries)
        copy.Origin = Me.Origin
        copy.Category = Me.Category
        copy.SchemeType = Me.SchemeType
        If Me._stops IsNot Nothing Then copy.AttachStops(Me._stops)
        Return copy
    End Function

    ''' <summary>
    ''' Interpolate 255 colors from 9 stops. Entry i lies at position i * 8 / 254
    ''' along the stops.
    ''' </summary>
    Public Shared Function InterpolateStops(stops As IList(Of Color)) As Color()
        If stops Is Nothing OrElse stops.Count <> StopCount Then Throw New ArgumentException("Exactly 9 stops are required.")
        Dim entries(EntryCount - 1) As Color
        For i As Integer = 0 To EntryCount - 1
            ' Example: entry 127 lands at 4.0, exactly stop 4.
            Dim indexf As Double = i * (ColorScheme.StopCount - 1) / (EntryCount - 1)
            Dim lower As Integer = CInt(Math.Floor(indexf))
            ' Entry 254 lands at 8.0. Capping lower at 7 with weight 1 yields stop 8 instead of
            ' reading past the last stop.
            If lower > ColorScheme.StopCount - 2 Then lower = ColorScheme.StopCount - 2
            entries(i) = Lerp(stops(lower), stops(lower + 1), indexf - lower)
        Next
        Return entries
    End Function

    ''' <summary>
    ''' Resample an arbitrary list of colors to exactly count entries by linear
    ''' interpolation over index.
    ''' </summary>
    Public Shared Function Resample(source As IList(Of Color), count As Integer) As Color()
        If source Is Nothing OrElse source.Count < 2 Then Throw New ArgumentException("A color scheme needs at least 2 colors.")
        Dim result(count - 1) As Color
        ' Already the requested count - copy the colors as they are
        If source.Count = count Then
            ' Copied colors keep their alpha. Interpolated entries below are always opaque, since
            ' Lerp uses only RGB.
            source.CopyTo(result, 0)
            Return result
        End If
        For i As Integer = 0 To count - 1
            Dim indexf As Double = (i * (source.Count - 1)) / (count - 1)
            Dim lower As Integer = CInt(Math.Floor(indexf))
            ' Reached only at the last entry, where indexf equals the last source index.
            If lower >= source.Count - 1 Then
                result(i) = source(source.Count - 1)
            Else
                result(i) = Lerp(source(lower), source(lower + 1), indexf - lower)
            End If
        Next
        Return result
    End Function

    Private Shared Function Lerp(a As Color, b As Color, t As Double) As Color
        ' The three-argument FromArgb makes the result opaque, whatever the inputs' alpha.
        Return Color.FromArgb(LerpChannel(a.R, b.R, t),
                              LerpChannel(a.G, b.G, t),
                              LerpChannel(a.B, b.B, t))
    End Function

    Private Shared Function LerpChannel(a As Integer, b As Integer, t As Double) As Integer
        ' Halves round away from zero: blending 10 and 11 at t 0.5 gives 11.
        Dim v As Integer = CInt(Math.Round(a + (b - a) * t, MidpointRounding.AwayFromZero))
        If v < 0 Then v = 0
        If v > EntryCount Then v = EntryCount
        Return v
    End Function

End Class
