Imports USB3Debugger
Imports Code = USB3Debugger.HIDCommand.ErrorCode

''' <summary>
''' The rules that the register reads and writes and the status panel rest on: HIDCommand's
''' protocol, the register text check and the status panel's register-to-label rules.
''' </summary>
Public Class DebuggerRules

#Region "HIDCommand"
    ''' <summary>
    ''' Checks HIDCommand's request layout and answer parsing, the register text check, and how the
    ''' status panel turns board values into label text. Each HIDCommand fact uses a fresh builder,
    ''' because the message id and the last request carry over between calls. ParseDeviceAnswer
    ''' accepts only an answer that matches that last request. The form facts go through a connected
    ''' main form, and Panel sets the board and fires one Timer2 tick before reading the four
    ''' labels.
    ''' </summary>
    <Fact> Public Sub Requests_CarryMessageIdCommandCountAndRegister()
        Dim Builder As New HIDCommand
        ' A get is id, command 9, count 1, register; a set is id, command 8, count 2, register,
        ' value.
        Assert.Equal(New Byte() {1, 9, 1, &HC}, Builder.BuildGetFX3Register(&HC))
        Assert.Equal(New Byte() {2, 8, 2, 3, &HAB}, Builder.BuildSetFX3Register(3, &HAB))
        ' The id rises by one per request across both kinds: 1 and 2 above, then 3 through 255
        ' here.
        For Id As Integer = 3 To 255
            Assert.Equal(CByte(Id), Builder.BuildGetFX3Register(0)(0))
        Next
        ' After 255 the id wraps back to 1, not to 0.
        Assert.Equal(CByte(1), Builder.BuildSetFX3Register(0, 0)(0))
    End Sub

    <Fact> Public Sub Answer_MustMatchTheLastRequest()
        Dim Builder As New HIDCommand
        ' With no request made yet, even a well-formed answer is invalid.
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 0}))
        Builder.BuildGetFX3Register(4)
        ' A match must repeat the id and command, carry a nonzero count and hold at least four
        ' bytes; changing any of these, or passing Nothing, fails.
        Assert.Equal(Code.HID_ACK, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 0}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {2, 9, 1, 0}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 8, 1, 0}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 0, 0}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(Nothing))
        Builder.BuildSetFX3Register(2, 0)
        ' A new request replaces the old one, so the earlier answer no longer matches; clear then
        ' drops the request altogether.
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 0}))
        Assert.Equal(Code.HID_ACK, Builder.ParseDeviceAnswer(New Byte() {2, 8, 1, 0}))
        Builder.clear()
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {2, 8, 1, 0}))
    End Sub

    <Fact> Public Sub Answer_GivesTheDevicesErrorCodesWithoutData()
        Dim Builder As New HIDCommand
        Builder.BuildGetFX3Register(0)
        For Value As Integer = 1 To 12
            Dim Data() As Byte = {&HEE}
            ' Codes 1 to 12 come back as the matching ErrorCode, and Data keeps its old value even
            ' though a data byte follows.
            Assert.Equal(CType(Value, Code), Builder.ParseDeviceAnswer(New Byte() {1, 9, 2, CByte(Value), &H55}, Data))
            Assert.Equal(New Byte() {&HEE}, Data)
        Next
        ' Code bytes beyond 12 are treated as an invalid answer.
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 13}))
        Assert.Equal(Code.HID_NO_RESPONSE_OR_INVALID, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 255}))
    End Sub

    <Fact> Public Sub Answer_DataIsCountLessOneBytesAfterTheCode()
        Dim Builder As New HIDCommand
        Builder.BuildGetFX3Register(0)
        Dim Data() As Byte = Nothing
        ' Count 3 means the code plus 2 data bytes, so 12 34 are returned and the trailing 56 is
        ' ignored.
        Assert.Equal(Code.HID_ACK, Builder.ParseDeviceAnswer(New Byte() {1, 9, 3, 0, &H12, &H34, &H56}, Data))
        Assert.Equal(New Byte() {&H12, &H34}, Data)
        Data = {&HEE}
        ' Count 1 covers the code alone, leaving Data as it was.
        Assert.Equal(Code.HID_ACK, Builder.ParseDeviceAnswer(New Byte() {1, 9, 1, 0, &H12}, Data))
        Assert.Equal(New Byte() {&HEE}, Data)
    End Sub
#End Region

#Region "Register text"
    <Fact> Public Sub ValidateHexStringisByte_TakesHexFrom00ToFF()
        OnUi(Sub()
                 Dim Form As New FrmMain
                 ' Spaces are removed and letters upper-cased while leading zeros are kept, so
                 ' 00Fe passes as 00FE.
                 For Each Item As String() In {({"0", "0"}), ({" f f ", "FF"}), ({"00Fe", "00FE"})}
                     ' Passing an array lets reflection write the ByRef second parameter, the
                     ' cleaned text, back into Args(1).
                     Dim Args() As Object = {Item(0), Nothing}
                     Assert.True(CBool(Invoke(Form, "ValidateHexStringisByte", Args)), Item(0))
                     Assert.Equal(Item(1), Args(1))
                 Next
                 ' Values over FF, blank text, non-hex digits, prefixes, signs and overlong runs
                 ' of F all fail.
                 For Each Text As String In {"100", "", " ", "1G", "0x1F", "-1", "&HF", "FFFFFFFFFFFFFFFF", "FFFFFFFFFFFFFFFFFFFF"}
                     Assert.False(CBool(Invoke(Form, "ValidateHexStringisByte", Text, Nothing)), Text)
                 Next
             End Sub)
    End Sub
#End Region

#Region "Status panel"
    ''' <summary>
    ''' Writes the board file, runs one tick of the status panel and returns its four labels.
    ''' </summary>
    Private Shared Function Panel(ByVal form As FrmMain, ByVal ParamArray board() As String) As String()
        SetBoard(board)
        Fire(form, "Timer2_Tick")
        Return {form.lblFX3Version.Text, form.lblFPGAVersion.Text, form.lblVideoInputDetection.Text, form.lblEDIDVersion.Text}
    End Function

    <Fact> Public Sub StatusPanel_NotInitialisedWhenStatusBit1IsClear()
        OnUi(Sub()
                 Dim Form As FrmMain = DebuggerJobs.Connected()
                 ' 253 has bit 1 clear, which adds the not-initialised note to the FX3 version.
                 Assert.Equal("1.12 (Device not initialised)", Panel(Form, "status=253")(0))
             End Sub)
    End Sub

    <Fact> Public Sub StatusPanel_FpgaNibblesOrNotDetected()
        OnUi(Sub()
                 Dim Form As FrmMain = DebuggerJobs.Connected()
                 ' 240 is F0, so high nibble 15 and low nibble 0 read as 15.0, while 255 means no
                 ' FPGA.
                 Assert.Equal("15.0", Panel(Form, "fpga=240")(1))
                 Assert.Equal("FPGA Not Detected", Panel(Form, "fpga=255")(1))
             End Sub)
    End Sub

    <Fact> Public Sub StatusPanel_VideoInputAndFrameRateText()
        OnUi(Sub()
                 Dim Form As FrmMain = DebuggerJobs.Connected()
                 ' The rate is in hundredths, so 2997 gives 29.97, and a rate of 0 drops the @
                 ' part entirely.
                 Assert.Equal("1920x1080@29.97", Panel(Form, "rate=2997")(2))
                 Assert.Equal("1920x1080", Panel(Form, "rate=0")(2))
                 ' An unlocked input and a missing HDMI receiver each replace the format with
                 ' their own text.
                 Assert.Equal("No Input", Panel(Form, "locked=0")(2))
                 Assert.Equal("HDMI Receiver not Detected!", Panel(Form, "hdmi=0")(2))
             End Sub)
    End Sub

    <Fact> Public Sub StatusPanel_EdidUnknownBelow4AndDefaultsWhenUnplugged()
        OnUi(Sub()
                 Dim Form As FrmMain = DebuggerJobs.Connected()
                 Assert.Equal("Unknown", Panel(Form, "edid=3")(3))
                 ' With no board, every label falls back to its not-detected text.
                 Assert.Equal({"FX3 Not Detected", "FPGA Not Detected", "Device Not Detected", "Device Not Detected"}, Panel(Form, "present=0"))
             End Sub)
    End Sub

    <Fact> Public Sub GetVideoInputFX3_JoinsHighAndLowBytesAndTheLockBit()
        OnUi(Sub()
                 Dim Form As FrmMain = DebuggerJobs.Connected()
                 Dim Video As HIDCommand.VideoFormat
                 SetBoard("width=1280", "height=721", "locked=0")
                 ' Width and height come back whole from the board's high and low bytes, and
                 ' locked=0 leaves the lock bit clear.
                 Assert.Equal(Code.HID_ACK, Form.GetVideoInputFX3(Video))
                 Assert.Equal({1280, 721, 0}, {CInt(Video.ActivesPixel), CInt(Video.ActiveLinesF0), CInt(Video.Locked)})
                 ' Each SetBoard starts again from the defaults, so the lock bit is 1 once more
                 ' here.
                 SetBoard("width=3840", "height=2160")
                 Assert.Equal(Code.HID_ACK, Form.GetVideoInputFX3(Video))
                 Assert.Equal({3840, 2160, 1}, {CInt(Video.ActivesPixel), CInt(Video.ActiveLinesF0), CInt(Video.Locked)})
                 SetBoard("hdmi=0")
                 ' Without the HDMI receiver the call answers HID_NOT_SUPPORTED and every field of
                 ' the format is zeroed.
                 Assert.Equal(Code.HID_NOT_SUPPORTED, Form.GetVideoInputFX3(Video))
                 Assert.Equal({0, 0, 0}, {CInt(Video.ActivesPixel), CInt(Video.ActiveLinesF0), CInt(Video.Locked)})
             End Sub)
    End Sub
#End Region

End Class
