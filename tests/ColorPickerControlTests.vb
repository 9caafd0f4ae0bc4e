''' <summary>
''' Checks both ways a colour reaches ColorPickerControl. A colour assigned through SelectedColor
''' moves the sliders and raises no ColorChanged. Changing a slider or a number box raises
''' ColorChanged once, carrying the new colour, and updates the paired control.
''' </summary>
Public Class ColorPickerControlTests

    <Fact>
    Public Sub ColorSetFromCodeIsShownWithoutRaisingColorChanged()
        Using picker As New ColorPickerControl()
            Dim raised = 0
            AddHandler picker.ColorChanged, Sub(s, e) raised += 1

            picker.SelectedColor = Color.FromArgb(10, 20, 30)

            Assert.Equal(0, raised)
            ' The TrackBars are read in the order they sit in Controls, so this expects that order
            ' to be red, green, blue.
            Assert.Equal({10, 20, 30}, picker.Controls.OfType(Of System.Windows.Forms.TrackBar)().Select(Function(b) b.Value).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SliderAndNumberPicksRaiseColorChangedWithThePickedColor()
        Using picker As New ColorPickerControl()
            picker.SelectedColor = Color.FromArgb(10, 20, 30)
            Dim seen As New List(Of Integer)
            AddHandler picker.ColorChanged, Sub(s, e) seen.Add(picker.SelectedColor.ToArgb())
            Dim bars = picker.Controls.OfType(Of System.Windows.Forms.TrackBar)().ToArray()
            Dim numbers = picker.Controls.OfType(Of System.Windows.Forms.NumericUpDown)().ToArray()

            bars(1).Value = 200
            numbers(2).Value = 99

            ' Each pick adds exactly one entry. Green slider 200 gives (10,200,30), then blue
            ' number 99 gives (10,200,99), so an extra event from the paired control's update
            ' would break the match.
            Assert.Equal({Color.FromArgb(10, 200, 30).ToArgb(), Color.FromArgb(10, 200, 99).ToArgb()}, seen.ToArray())
            Assert.Equal(200D, numbers(1).Value) ' the green number follows its slider
            Assert.Equal(99, bars(2).Value)
        End Using
    End Sub
End Class
