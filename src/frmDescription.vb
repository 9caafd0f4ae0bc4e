' Dialog for editing a description: the caller sets and reads DescriptionText, which maps directly
' to the text box, and each button sets the dialog result to OK or Cancel before closing, so the
' caller uses that result to decide whether to keep the edited text.
Partial Public Class frmDescription
    Inherits Form

    Public Property DescriptionText As String
        Get
            Return TextBox1.Text
        End Get
        Set(value As String)
            TextBox1.Text = value
        End Set
    End Property

    Private Sub btnSaveDescription_Click(sender As Object, e As EventArgs) Handles btnSaveDescription.Click
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancelDescription_Click(sender As Object, e As EventArgs) Handles btnCancelDescription.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged

    End Sub

    Private Sub frmDescription_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
