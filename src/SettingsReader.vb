''' <summary>
''' Number readers shared by the settings classes (SceneSettings, SimulationSettings,
''' SourceSettings and ProbeSettings) for values read from a project section.
''' </summary>
Friend Module SettingsReader

    ''' <summary>
    ''' The whole number stored under key, rounded, or fallback when the key is missing or holds no
    ''' number; the result is clamped to [min, max].
    ''' </summary>
    Friend Function ReadInt(d As Dictionary(Of String, Object), key As String, fallback As Integer, min As Integer, max As Integer) As Integer
        Return CInt(Math.Round(ReadDouble(d, key, fallback, min, max)))
    End Function

    ''' <summary>
    ''' The number stored under key, or fallback when the key is missing or holds no number (JSON
    ''' numbers come back as Integer, Long, Decimal or Double); the result is clamped to [min, max].
    ''' </summary>
    Friend Function ReadDouble(d As Dictionary(Of String, Object), key As String, fallback As Double, min As Double, max As Double) As Double
        Dim raw As Object = Nothing
        Dim value As Double = fallback
        If d.TryGetValue(key, raw) AndAlso
           (TypeOf raw Is Integer OrElse TypeOf raw Is Long OrElse TypeOf raw Is Decimal OrElse TypeOf raw Is Double OrElse TypeOf raw Is Single) Then
            value = Convert.ToDouble(raw, CultureInfo.InvariantCulture)
        End If
        Return Math.Max(min, Math.Min(max, value))
    End Function
End Module
