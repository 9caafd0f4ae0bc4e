Namespace My.Resources

    ''' <summary>
    ''' The project's own resources: each one is a file under My Project/Resources, embedded in the
    ''' assembly under its file name.
    ''' </summary>
    Friend Module Resources

        Private Function LoadImage(fileName As String) As Global.System.Drawing.Bitmap
            Dim owner = GetType(Resources).Assembly
            Using stream = owner.GetManifestResourceStream(fileName)
                ' The Bitmap is copied so that it does not depend on the stream after it is closed.
                Using image As New Global.System.Drawing.Bitmap(stream)
                    Return New Global.System.Drawing.Bitmap(image)
                End Using
            End Using
        End Function

        ''' <summary>The QR code shown on the About form.</summary>
        Friend ReadOnly Property QR_code() As Global.System.Drawing.Bitmap
            Get
                Return LoadImage("QR_code.png")
            End Get
        End Property
    End Module
End Namespace
