Partial Class DlgWaitCapture
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblRecording = New System.Windows.Forms.Label()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblRecording
        '
        Me.lblRecording.AutoSize = True
        Me.lblRecording.Location = New System.Drawing.Point(12, 15)
        Me.lblRecording.Name = "lblRecording"
        Me.lblRecording.Text = "Recording... Press Stop to end the recording."
        '
        'btnStop
        '
        Me.btnStop.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnStop.Location = New System.Drawing.Point(107, 45)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.Text = "Stop"
        '
        'DlgWaitCapture
        '
        Me.AcceptButton = Me.btnStop
        Me.ClientSize = New System.Drawing.Size(290, 80)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.lblRecording)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DlgWaitCapture"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Recording"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblRecording As System.Windows.Forms.Label
    Friend WithEvents btnStop As System.Windows.Forms.Button
End Class
