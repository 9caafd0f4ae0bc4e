''' <summary>
''' Picks one RGB color with a red, a green and a blue slider, each with its number, and shows the
''' original color beside the new one. Its child controls are built in code.
''' </summary>
Public Class ColorPickerControl
    Inherits UserControl

    ''' <summary>Raised only when the user picks a color with a slider or a number.</summary>
    Public Event ColorChanged As EventHandler

    Private ReadOnly _lblOriginal As New Label() With {.Text = "Original"}
    Private ReadOnly _lblNew As New Label() With {.Text = "New"}
    Private ReadOnly _pnlOriginal As New Panel() With {.BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly _pnlNew As New Panel() With {.BorderStyle = BorderStyle.FixedSingle}
    ' Index 0, 1, 2 = red, green, blue.
    Private ReadOnly _labels(2) As Label
    Private ReadOnly _bars(2) As TrackBar
    Private ReadOnly _numbers(2) As NumericUpDown
    Private _selected As Color = Color.Black
    ' True while the inputs are set from code, so their ValueChanged does not count as a pick.
    Private _updating As Boolean

    Public Sub New()
        ' No layout until every row exists: OnLayout places them all.
        SuspendLayout()
        Controls.AddRange({_lblOriginal, _lblNew, _pnlOriginal, _pnlNew})
        Dim names = {"R", "G", "B"}
        For i = 0 To 2
            _labels(i) = New Label() With {.Text = names(i)}
            _bars(i) = New TrackBar() With {.Minimum = 0, .Maximum = 255, .TickFrequency = 32,
                                            .SmallChange = 1, .LargeChange = 16}
            _numbers(i) = New NumericUpDown() With {.Minimum = 0, .Maximum = 255}
            AddHandler _bars(i).ValueChanged, AddressOf Input_ValueChanged
            AddHandler _numbers(i).ValueChanged, AddressOf Input_ValueChanged
            Controls.AddRange({_labels(i), _bars(i), _numbers(i)})
        Next
        Size = New Size(250, 300)
        ShowColor(_selected)
        ResumeLayout()
    End Sub

    ''' <summary>The new color. Setting it from code shows it and raises no ColorChanged.</summary>
    Public Property SelectedColor As Color
        Get
            Return _selected
        End Get
        Set(value As Color)
            ShowColor(value)
        End Set
    End Property

    ''' <summary>The color before editing, shown beside the new one to compare.</summary>
    Public WriteOnly Property OriginalColor As Color
        Set(value As Color)
            _pnlOriginal.BackColor = value
        End Set
    End Property

    ''' <summary>Shows a color on the sliders, numbers and new-color panel without raising.</summary>
    Private Sub ShowColor(c As Color)
        _selected = c
        _updating = True
        Dim channels = {CInt(c.R), CInt(c.G), CInt(c.B)}
        For i = 0 To 2
            _bars(i).Value = channels(i)
            _numbers(i).Value = channels(i)
        Next
        _updating = False
        _pnlNew.BackColor = c
    End Sub

    Private Sub Input_ValueChanged(sender As Object, e As EventArgs)
        If _updating Then Return
        Dim channels = {CInt(_selected.R), CInt(_selected.G), CInt(_selected.B)}
        Dim i = Array.IndexOf(_bars, sender)
        If i >= 0 Then
            channels(i) = _bars(i).Value
        Else
            i = Array.IndexOf(_numbers, sender)
            channels(i) = CInt(_numbers(i).Value)
        End If
        ShowColor(Color.FromArgb(channels(0), channels(1), channels(2)))
        RaiseEvent ColorChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>The two color panels side by side on top, then one row per channel.</summary>
    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        Const pad As Integer = 6
        Const numberWidth As Integer = 50
        Dim w = ClientSize.Width
        Dim half = Math.Max(1, (w - 3 * pad) \ 2)
        _lblOriginal.SetBounds(pad, pad, half, 16)
        _lblNew.SetBounds(2 * pad + half, pad, half, 16)
        _pnlOriginal.SetBounds(pad, pad + 18, half, 50)
        _pnlNew.SetBounds(2 * pad + half, pad + 18, half, 50)
        Dim y = pad + 76
        For i = 0 To 2
            _labels(i).SetBounds(pad, y + 4, 16, 20)
            _numbers(i).SetBounds(w - pad - numberWidth, y, numberWidth, 20)
            _bars(i).SetBounds(pad + 18, y, Math.Max(1, w - 2 * pad - 22 - numberWidth), 45)
            y += 50
        Next
    End Sub
End Class
