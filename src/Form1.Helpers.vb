' Helpers that keep the probe settings list at exactly ProbeCount entries, look up a probe's
' control set once the UI array exists, and count files under a folder tree.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Protected Friend WithEvents colCreatedOn2 As ColumnHeader

    Private Function ProbeUi(index As Integer) As ProbeControlSet
        ' Gives Nothing until _probeUi is assigned.
        If _probeUi Is Nothing Then Return Nothing
        Return _probeUi(index)
    End Function

    Private Shared Function NewProbeList() As List(Of ProbeSettings)
        Dim list As New List(Of ProbeSettings)

        For n = 0 To ProbeCount - 1
            list.Add(New ProbeSettings())
        Next

        Return list
    End Function

    ''' <summary>
    ''' Pads with default settings or trims from the end, so earlier entries keep their indexes;
    ''' with 6 entries and ProbeCount 4, indexes 4 and 5 go.
    ''' </summary>
    Private Sub NormalizeProbeCount()
        While _probes.Count < ProbeCount
            _probes.Add(New ProbeSettings())
        End While

        While _probes.Count > ProbeCount
            _probes.RemoveAt(_probes.Count - 1)
        End While
    End Sub

    ''' <summary>
    ''' The files in folder and its sub-folders; 0 when the folder is missing.
    ''' </summary>
    Private Shared Function CountFilesIn(folder As String) As Integer
        If Not Directory.Exists(folder) Then Return 0
        Return Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Length
    End Function

End Class
