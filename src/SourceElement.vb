Public NotInheritable Class SourceElement
    Public Property PosX As Integer
    Public Property PosY As Integer
    Public Property Level As Double = 100.0R
    Public Property Amplitude As Double = 0.5R
    Public Property PhaseRad As Double = 0.0R

    Public Property Mode As SourceMode = SourceMode.Continuous
    Public Property PulseShape As SourcePulseShape = SourcePulseShape.Gaussian
    Public Property OnWidthCycles As Integer = 10
    Public Property OffWidthCycles As Integer = 10
    Public Property OffWidthBase As Integer = 10
    Public Property RandomizeOffWidthAmount As Integer = 0

    Public Property DetachAfterStep As Integer = -1

    ''' <summary>
    ''' As a Const it belongs to the type rather than to an instance, so every element shares this
    ''' value and Clone has nothing to copy for it.
    ''' </summary>
    Public Const DetachRampSteps As Integer = 30

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy of every backing field, so the copy's Integer and
    ''' Double settings can change without affecting this instance.
    ''' </summary>
    Public Function Clone() As SourceElement
        Return DirectCast(MemberwiseClone(), SourceElement)
    End Function

End Class
