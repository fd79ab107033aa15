''' <summary>
''' Shown modal while a recording runs; closing it ends the recording.
''' </summary>
Public Class DlgWaitCapture

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Me.Close()
    End Sub

End Class
