Imports USB3Debugger

''' <summary>
''' USB3Debugger's main form against the stand-in board, one test a job.
''' </summary>
Public Class DebuggerJobs

#Region "Helpers"
    ''' <summary>
    ''' Opens the main form as GenericHid.Main does and lets Timer1 look for the board once.
    ''' </summary>
    Friend Shared Function Open() As FrmMain
        ' Drives the debugger's main form through each user job against a board set up by
        ' SetBoard. The jobs are detection and device state, Connect and Disconnect, raw send and
        ' receive, FX3 register reads and writes, reset, the status panel and plug events. Open
        ' shows the form and fires Timer1_Tick once by hand so the board has been looked for
        ' before a test acts. Connected adds a click on Connect, after which the command buttons
        ' are enabled. Outcomes are read from the log box, the labels and Messages, with LineColor
        ' checking the colour a log line was written in.
        Dim Form As New FrmMain
        Form.Show()
        ' Messages are pumped before Timer1_Tick is fired by hand, so the test does not wait on
        ' the timer's own interval.
        Pump(100)
        Fire(Form, "Timer1_Tick")
        Return Form
    End Function

    ''' <summary>
    ''' Opens the main form and clicks Connect.
    ''' </summary>
    Friend Shared Function Connected() As FrmMain
        Dim Form As FrmMain = Open()
        Form.btnConnect.PerformClick()
        Return Form
    End Function

    ''' <summary>
    ''' The colour of the first log line holding the text.
    ''' </summary>
    Private Shared Function LineColor(ByVal form As FrmMain, ByVal text As String) As Color
        ' Selecting the first occurrence makes SelectionColor report that run's colour; callers
        ' assert the text is present first, since IndexOf would give -1 otherwise.
        form.RichTextBox1.Select(form.RichTextBox1.Text.IndexOf(text), text.Length)
        Return form.RichTextBox1.SelectionColor
    End Function
#End Region

    <Fact> Public Sub StartShowsTitleBannerAndDeviceState()
        OnUi(Sub()
                 Dim Form As FrmMain = Open()
                 ' My.Application.Info describes the entry assembly: USB3Debugger when run, the runner here.
                 Dim Name As Reflection.AssemblyName = Reflection.Assembly.GetEntryAssembly().GetName()
                 ' The title uses the assembly name and the major, minor and build parts of its
                 ' version; the revision is left out.
                 Assert.Equal(String.Format("{0} (Version {1}.{2}.{3})", Name.Name, Name.Version.Major, Name.Version.Minor, Name.Version.Build), Form.Text)
                 Assert.Contains("For a more detailed event log", Form.RichTextBox1.Text)
                 ' With the default board the state is the two ID values joined by a dash, and
                 ' changing only the product changes only the suffix.
                 Assert.Equal("2997-01", Form.lblDeviceState.Text)
                 Assert.True(Form.btnConnect.Enabled AndAlso Form.btnDisconnect.Enabled)

                 SetBoard("product=0004")
                 Fire(Form, "Timer1_Tick")
                 Assert.Equal("2997-04", Form.lblDeviceState.Text)

                 SetBoard("present=0")
                 Fire(Form, "Timer1_Tick")
                 Assert.Equal("Device Not Detected", Form.lblDeviceState.Text)
                 ' With no board found, both Connect and Disconnect are disabled.
                 Assert.False(Form.btnConnect.Enabled OrElse Form.btnDisconnect.Enabled)

                 SetBoard("mode=bootloader")
                 ' The longer pump comes before the tick in the bootloader case, and Connect stays
                 ' disabled there too.
                 Pump(1000)
                 Fire(Form, "Timer1_Tick")
                 Assert.Equal("Bootloader Mode", Form.lblDeviceState.Text)
                 Assert.False(Form.btnConnect.Enabled)
             End Sub)
    End Sub

    <Fact> Public Sub ConnectFindsTheBoardOrSaysNotFound()
        OnUi(Sub()
                 SetBoard("present=0")
                 Dim Form As FrmMain = Open()
                 Fire(Form, "cmdFindDevice_Click")
                 Assert.Contains("Device not found.", Form.RichTextBox1.Text)
                 ' A failed search leaves the command buttons disabled.
                 Assert.False(Form.btnSend.Enabled)

                 ' SetBoard with no arguments brings back the default board before Timer1 looks
                 ' for it again.
                 SetBoard()
                 Fire(Form, "Timer1_Tick")
                 Form.btnConnect.PerformClick()
                 Dim Log As String = Form.RichTextBox1.Text
                 Assert.Contains("Device detected:", Log)
                 Assert.Contains("Vendor ID = 2997", Log)
                 Assert.Contains("Product ID = 1", Log)
                 Assert.Contains("OutputReportByteLength = 65", Log)
                 Assert.True(Form.btnSend.Enabled AndAlso Form.btnReceive.Enabled AndAlso Form.btnGetFX3Register.Enabled AndAlso Form.btnSetFX3Register.Enabled)
                 ' Timer2, whose tick fills the status panel, starts on Connect and stops again on
                 ' Disconnect.
                 Assert.True(Form.Timer2.Enabled)

                 ' The result of an API call that FindTheHid logs ends with the system's message.
                 GetType(FrmMain).Assembly.GetType("USB3Debugger.FileIO").GetMethod("CreateFile", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).
                     Invoke(Nothing, New Object() {"missing", 0, 0, IntPtr.Zero, 3, 0, IntPtr.Zero})
                 ' CreateFile on a missing path is made to fail first so ResultOfAPICall has a
                 ' system error to word: a leading CRLF, the call's name, CRLF, "Result = " with
                 ' the system message, and a closing CRLF.
                 Assert.Equal(vbCrLf & "CreateFile" & vbCrLf & "Result = The system cannot find the file specified." & vbCrLf,
                              Invoke(FieldOf(Form, "MyDebugging"), "ResultOfAPICall", "CreateFile"))
             End Sub)
    End Sub

    <Fact> Public Sub DisconnectDisablesTheCommands()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.btnDisconnect.PerformClick()
                 Assert.False(Form.btnSend.Enabled OrElse Form.btnReceive.Enabled OrElse Form.btnGetFX3Register.Enabled OrElse Form.btnSetFX3Register.Enabled)
                 Assert.False(Form.Timer2.Enabled)
             End Sub)
    End Sub

    <Fact> Public Sub TxWritesTheHexBytesAndRefusesOtherText()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.txtSendBytes.Text = "01 09 01 00 ab"
                 Form.btnSend.PerformClick()
                 ' Typed hex is upper-cased and the report is padded out with 00 bytes.
                 Dim Line As String = "[TX]: 01 09 01 00 AB 00 00"
                 Assert.Contains(Line, Form.RichTextBox1.Text)
                 ' Sent lines are logged in red, received lines in blue.
                 Assert.Equal(Color.Red.ToArgb(), LineColor(Form, Line).ToArgb())
                 ' Everything after the colon is 64 bytes at three characters each, a space and
                 ' two hex digits, so 192 characters however few bytes were typed.
                 Assert.Equal(64 * 3, Form.RichTextBox1.Lines.First(Function(l) l.Contains("[TX]:")).Split(":"c).Last().Length)

                 Form.txtSendBytes.Text = "01 0G"
                 Form.btnSend.PerformClick()
                 ' A non-hex digit stops the send and raises exactly one message.
                 Assert.Equal({"Invalid hexadecimal string"}, Messages)
             End Sub)
    End Sub

    <Fact> Public Sub RxReadsTheBoardsAnswer()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.txtSendBytes.Text = "07 09 01 00"
                 Form.btnSend.PerformClick()
                 Form.btnReceive.PerformClick()
                 ' Received bytes are separated by two spaces; this answer carries message id 7,
                 ' command 9, count 2, code 0 and one data byte.
                 Dim Line As String = "[RX]: 07  09  02  00  01  00 "
                 Assert.Contains(Line, Form.RichTextBox1.Text)
                 Assert.Equal(Color.Blue.ToArgb(), LineColor(Form, Line).ToArgb())
             End Sub)
    End Sub

    <Fact> Public Sub GetReadsARegisterAsTwoHexDigits()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.txtFX3Register.Text = "1"
                 Form.btnGetFX3Register.PerformClick()
                 ' A one-digit register number is accepted, and the value comes back as two
                 ' upper-case digits with no message.
                 Assert.Equal("0C", Form.txtFX3RegisterValue.Text)
                 Assert.Empty(Messages)

                 Form.txtFX3Register.Text = "1FF"
                 Form.btnGetFX3Register.PerformClick()
                 Form.txtFX3Register.Text = "0d"
                 Form.btnGetFX3Register.PerformClick()
                 ' 1FF is refused before anything is sent, while 0D is a valid byte that the board
                 ' answers with Bad Address; each refusal adds one message.
                 Assert.Equal({"Error The register must be a valid hexadecimal string from 0x00 to 0xFF",
                               "USB3 device return: Bad Address"}, Messages)
             End Sub)
    End Sub

    <Fact> Public Sub SetWritesARegisterOrNamesTheRefusal()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.txtFX3Register.Text = "02"
                 Form.txtFX3RegisterValue.Text = "5a"
                 Form.btnSetFX3Register.PerformClick()
                 Form.btnGetFX3Register.PerformClick()
                 ' Reading the register back after the write shows the stored value, upper-cased.
                 Assert.Equal("5A", Form.txtFX3RegisterValue.Text)

                 Form.txtFX3Register.Text = "00"
                 Form.txtFX3RegisterValue.Text = "01"
                 Form.btnSetFX3Register.PerformClick()
                 Form.txtFX3Register.Text = "0D"
                 Form.btnSetFX3Register.PerformClick()
                 ' Register 00 is refused by the board as not writable, and 0D again as a bad
                 ' address.
                 Assert.Equal({"USB3 device return: This register cannot be written.",
                               "USB3 device return: Bad Address"}, Messages)
             End Sub)
    End Sub

    <Fact> Public Sub ResetRebootsAndFindsTheBoardAgain()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Form.btnReset.PerformClick()
                 Dim Log As String = Form.RichTextBox1.Text
                 ' Occurrences are counted by how much the log shrinks when the phrase is removed:
                 ' two detections remove 2 x 16 characters, and 32 \ 16 = 2, one from Connect and
                 ' one after the reboot.
                 Assert.Equal(2, (Log.Length - Log.Replace("Device detected:", "").Length) \ "Device detected:".Length)
                 Assert.True(Form.btnGetFX3Register.Enabled)
                 Assert.Empty(Messages)
             End Sub)
    End Sub

    <Fact> Public Sub ResetOfABoardThatStaysAwayFails()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 SetBoard("present=0")
                 Form.btnReset.PerformClick()
                 ' The failure is reported after the click returns, so the test polls with a limit
                 ' of 2000 before checking the one message.
                 Assert.True(WaitFor(Function() Messages.Count > 0, 2000))
                 Assert.Equal({"Device Failed to reboot!"}, Messages)
             End Sub)
    End Sub

    <Fact> Public Sub StatusPanelShowsTheBoard()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 Fire(Form, "Timer2_Tick")
                 Assert.Equal("1.12", Form.lblFX3Version.Text)
                 Assert.Equal("2.3", Form.lblFPGAVersion.Text)
                 Assert.Equal("1920x1080@60", Form.lblVideoInputDetection.Text)
                 Assert.Equal("4", Form.lblEDIDVersion.Text)
             End Sub)
    End Sub

    <Fact> Public Sub UnplugAndPlugAreLogged()
        OnUi(Sub()
                 Dim Form As FrmMain = Connected()
                 SetBoard("present=0")
                 ' Removal and arrival are logged without any tick being fired here, so the test
                 ' polls the log until each line appears.
                 Assert.True(WaitFor(Function() Form.RichTextBox1.Text.Contains("My device removed.")))
                 SetBoard()
                 Assert.True(WaitFor(Function() Form.RichTextBox1.Text.Contains("My device attached.")))
             End Sub)
    End Sub

End Class
