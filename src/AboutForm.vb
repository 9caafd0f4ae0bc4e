Public Class AboutForm

    Private Const DisplayVersion As String = "0.30"

    Public Sub New()
        Me.InitializeComponent()
        ' Overwrites the version text set in the designer, so this constant is the one shown.
        Me.lblVersion.Text = "Version " & DisplayVersion
        Me.lblCopyright.Text = My.Application.Info.Copyright

        ' Show the app's icon next to the title.
        Try
            Using appIcon As Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                ' The bitmap outlives the icon, which the Using block disposes.
                If appIcon IsNot Nothing Then Me.picIcon.Image = appIcon.ToBitmap()
            End Using
        Catch
            ' Cosmetic - if the icon can't be extracted, we just leave it blank.
        End Try
    End Sub

    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
