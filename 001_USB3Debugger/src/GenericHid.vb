''' <summary>
''' Main creates the main form, keeps it in shared FrmMy, and runs the message loop on it until it
''' closes.
''' </summary>
Public Class GenericHid
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()

    End Sub

    Friend Shared FrmMy As FrmMain
    Public Shared Sub Main()

        FrmMy = New FrmMain
        System.Windows.Forms.Application.Run(FrmMy)
    End Sub

#End Region

End Class
