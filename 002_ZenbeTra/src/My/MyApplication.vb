Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Makes the default FrmMain instance the form the application starts with.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.FrmMain
        End Sub

    End Class

End Namespace
