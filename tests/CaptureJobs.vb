Imports System.Text.RegularExpressions
Imports ZenbeTra
Imports ZenbeTra.GENIE1080P

''' <summary>
''' ZenbeTra's main form against the stand-in board and DirectShow, one test a job.
''' </summary>
Public Class CaptureJobs

#Region "Helpers"
    ''' <summary>
    ''' Opens the main form as My.Application does.
    ''' </summary>
    Friend Shared Function Open() As FrmMain
        Dim Form As New FrmMain
        Form.Show()
        Pump(200)
        Return Form
    End Function

    ''' <summary>
    ''' Opens the main form, clicks Play and lets the graph run a while.
    ''' </summary>
    Friend Shared Function Playing(Optional ByVal analyzer As Boolean = False) As FrmMain
        Dim Form As FrmMain = Open()
        ' The analyzer choice is set before Play is clicked, so the click handler sees it when it
        ' builds the graph.
        Form.cbxUseanalyser.Checked = analyzer
        Form.btnPlay.PerformClick()
        Pump(1500)
        Return Form
    End Function

    Friend Shared Function Graph(ByVal form As FrmMain) As DSVideoGraph
        ' The graph is read from the private field _graph1 by its name, so renaming that field
        ' breaks every test that calls Graph.
        Return CType(FieldOf(form, "_graph1"), DSVideoGraph)
    End Function

    Private Shared Function Texts(ByVal box As ComboBox) As String()
        Return box.Items.Cast(Of Object).Select(Function(i) i.ToString()).ToArray()
    End Function

    ''' <summary>
    ''' The picture box as it is on the screen.
    ''' </summary>
    Private Shared Function Screen(ByVal box As PictureBox) As Bitmap
        ' The pixels are copied from the screen at the box's position, so the form must be visible
        ' and uncovered, and anything drawn over the box counts too.
        Dim Shot As New Bitmap(box.Width, box.Height)
        Using Drawing As Graphics = Graphics.FromImage(Shot)
            Drawing.CopyFromScreen(box.PointToScreen(Point.Empty), Point.Empty, box.Size)
        End Using
        Return Shot
    End Function

    ''' <summary>
    ''' How many of a grid of sample points differ between two pictures.
    ''' </summary>
    Private Shared Function Changed(ByVal first As Bitmap, ByVal second As Bitmap) As Integer
        Dim Count As Integer
        ' The grid starts 5 pixels in, with a step of 20. A 640x480 box gives X values 5 to 625
        ' (32) and Y values 5 to 465 (24), so 768 points. Both bitmaps must be at least as large
        ' as the first.
        For X As Integer = 5 To first.Width - 5 Step 20
            For Y As Integer = 5 To first.Height - 5 Step 20
                If first.GetPixel(X, Y) <> second.GetPixel(X, Y) Then Count += 1
            Next
        Next
        Return Count
    End Function
#End Region

    <Fact> Public Sub StartListsDevicesFormatsRatesAndAudio()
        OnUi(Sub()
                 Dim Form As FrmMain = Open()
                 Dim Version As Version = Reflection.Assembly.GetEntryAssembly().GetName().Version
                 ' The title uses Major.Minor.Build of the entry assembly; the revision number is
                 ' left out.
                 Assert.Equal(String.Format("SYRILIA Sample Capture (Version {0}.{1}.{2})", Version.Major, Version.Minor, Version.Build), Form.Text)
                 Assert.Equal(1, Form.cbxDevice.Items.Count)
                 ' The board in use offers a single device, and it is expected to be selected at
                 ' start.
                 Assert.Equal(0, Form.cbxDevice.SelectedIndex)
                 Assert.Equal({"YUY2 1920x1080 (5Hz-60Hz)", "RGB24 1280x720 (5Hz-30Hz)"}, Texts(Form.cbxCaps))
                 ' The rate list depends on the format selected: YUY2's 5Hz-60Hz gives 60 - 5 + 1
                 ' = 56 entries and RGB24's 5Hz-30Hz gives 26.
                 Assert.Equal(If(Form.cbxCaps.SelectedIndex = 0, 56, 26), Form.cbxFrameRate.Items.Count)
                 Assert.NotEmpty(Form.cbxDeviceAudio.Items)
                 Assert.Equal(0, Form.cbxDeviceAudio.SelectedIndex)
                 Assert.Empty(Messages)
             End Sub)
    End Sub

    <Fact> Public Sub FormatRefillsRatesAndARateInRangeIsTaken()
        OnUi(Sub()
                 Dim Form As FrmMain = Open()
                 Form.cbxCaps.SelectedIndex = 1
                 ' Range(5, 26) yields 5 through 30, so choosing RGB24 must rebuild the list to
                 ' match its 5Hz-30Hz span.
                 Assert.Equal(Enumerable.Range(5, 26).Select(Function(i) CStr(i)), Texts(Form.cbxFrameRate))
                 Dim PinRate As Func(Of Single) = Function()
                                                      Dim Used As DSVideoGraph.VideoFormat
                                                      Graph(Form).GetVideoResolution(Used)
                                                      ' The rate is rounded to two places so that a pin
                                                      ' rate of 25 compares equal to 25.0F exactly.
                                                      Return CSng(Math.Round(Used.FrameRate, 2))
                                                  End Function

                 ' 45 lies outside RGB24's 5-30 range, so the test only requires that the rate the
                 ' pin runs at stays inside that range.
                 Form.cbxFrameRate.Text = "45"
                 Form.btnPlay.PerformClick()
                 Assert.Equal(1280, Graph(Form).SelectedCap.Width)
                 Assert.InRange(PinRate(), 5.0F, 30.0F)
                 Form.btnStop.PerformClick()

                 ' The list starts at 5, so index 20 is 5 + 20 = 25, which must be used as is and
                 ' also stay shown in the box.
                 Form.cbxFrameRate.SelectedIndex = 20
                 Form.btnPlay.PerformClick()
                 Assert.Equal(25.0F, PinRate())
                 Assert.Equal("25", Form.cbxFrameRate.Text)
                 Assert.Empty(Messages)
             End Sub)
    End Sub

    <Fact> Public Sub PlayShowsLiveVideoAndSwitchesTheButtons()
        OnUi(Sub()
                 ' Reading a My.Forms default instance creates it if there is none yet; Play is
                 ' then expected to make this same instance visible.
                 Dim Shown As Form1 = Global.ZenbeTra.My.MyProject.Forms.Form1
                 Dim Form As FrmMain = Playing()
                 Assert.True(Graph(Form).isGraphRunning)
                 Assert.False(Form.btnPlay.Enabled OrElse Form.btnRefresh.Enabled OrElse Form.cbxDevice.Enabled OrElse Form.cbxCaps.Enabled)
                 Assert.True(Form.btnStop.Enabled)
                 Assert.True(Shown.Visible)
                 Dim First As Bitmap = Screen(Form.pbxCapture)
                 Pump(300)
                 ' More than 10 of the sample points must change within 300 ms for the picture to
                 ' count as live.
                 Assert.True(Changed(First, Screen(Form.pbxCapture)) > 10)
                 Assert.Empty(Messages)
             End Sub)
    End Sub

    <Fact> Public Sub StopEndsThePreview()
        OnUi(Sub()
                 Dim Form As FrmMain = Playing()
                 Form.btnStop.PerformClick()
                 Assert.False(Graph(Form).isGraphRunning)
                 Assert.True(Form.btnPlay.Enabled AndAlso Form.btnRefresh.Enabled AndAlso Form.cbxCaps.Enabled)
                 Assert.False(Form.btnStop.Enabled)
                 Dim First As Bitmap = Screen(Form.pbxCapture)
                 Pump(300)
                 ' After Stop not a single sample point may change, so the last frame stays frozen
                 ' on the screen.
                 Assert.True(Changed(First, Screen(Form.pbxCapture)) = 0)
             End Sub)
    End Sub

    <Fact> Public Sub RendererStatisticsOrError()
        OnUi(Sub()
                 Dim Form As FrmMain = Playing()
                 Fire(Form, "Timer3_Tick1")
                 ' The range 1 to 61 admits any rate the offered formats allow, which is at most
                 ' 60, with slack for measurement.
                 Assert.InRange(CDbl(Form.lblAverageFrameRate.Text), 1.0, 61.0)
                 Assert.True(CInt(Form.lblFrameDisplayed.Text) > 0)
                 Assert.Matches("^\d+$", Form.lblFrameDropped.Text)
                 ' Jitter and both sync offsets may be negative, while dropped frames must be a
                 ' plain count.
                 Assert.Matches("^-?\d+$", Form.lblJitter.Text)
                 Assert.Matches("^-?\d+$", Form.lblSyncOffset.Text)
                 Assert.Matches("^-?\d+$", Form.lblDevSyncOffset.Text)

                 ' With the renderer's quality interface cleared, the same Tick handler must
                 ' report Error in place of its statistics.
                 SetField(Graph(Form), "RendererIQualProp", Nothing)
                 Fire(Form, "Timer3_Tick1")
                 Assert.Equal("Error", Form.lblAverageFrameRate.Text)
                 Assert.Equal("Error", Form.lblDevSyncOffset.Text)
             End Sub)
    End Sub

    <Fact> Public Sub AnalyzerMeasuresTheStreamAndCheckingStopsIt()
        OnUi(Sub()
                 Dim Form As FrmMain = Playing(True)
                 Fire(Form, "Timer3_Tick1")
                 Assert.Matches("^1920x1080@[\d.]+ fps$", Form.Label24.Text)
                 Assert.Matches("^\d+ms --> \d+ms$", Form.Label25.Text)
                 Assert.Matches("^\d+\.\d{4}ms$", Form.Label27.Text)
                 ' No pump follows, so the checkbox's own change handler must stop the graph and
                 ' re-enable Play before these asserts run.
                 Form.cbxUseanalyser.Checked = False
                 Assert.False(Graph(Form).isGraphRunning)
                 Assert.True(Form.btnPlay.Enabled)
             End Sub)
    End Sub

    <Fact> Public Sub RefreshReadsDevicesAndFormatsAgain()
        OnUi(Sub()
                 Dim Form As FrmMain = Open()
                 ' After this change the board offers only one UYVY format, and Refresh must
                 ' replace the whole format list with it.
                 SetBoard("format=UYVY 1280x720 10-30")
                 Form.btnRefresh.PerformClick()
                 Assert.Equal(1, Form.cbxDevice.Items.Count)
                 Assert.Equal({"UYVY 1280x720 (10Hz-30Hz)"}, Texts(Form.cbxCaps))

                 ' Refreshing the capabilities of a running graph releases that graph.
                 Form.btnPlay.PerformClick()
                 Pump(500)
                 ' Calling updatecap directly on the running graph bypasses the buttons, which
                 ' shows that the graph itself releases the stream.
                 Graph(Form).updatecap(Form.cbxDevice.Text)
                 Assert.False(Graph(Form).isGraphRunning)
                 Dim First As Bitmap = Screen(Form.pbxCapture)
                 Pump(300)
                 Assert.Equal(0, Changed(First, Screen(Form.pbxCapture)))
             End Sub)
    End Sub

    <Fact> Public Sub AudioPlaysAndStops()
        OnUi(Sub()
                 Dim Form As FrmMain = Open()
                 Form.btnPlayAudio.PerformClick()
                 Assert.False(Form.btnPlayAudio.Enabled OrElse Form.cbxDeviceAudio.Enabled OrElse Form.btnRefreshAudioDevice.Enabled)
                 Assert.True(Form.btnStopAudio.Enabled)
                 Form.btnStopAudio.PerformClick()
                 Assert.True(Form.btnPlayAudio.Enabled AndAlso Form.cbxDeviceAudio.Enabled AndAlso Form.btnRefreshAudioDevice.Enabled)
                 Assert.False(Form.btnStopAudio.Enabled)
                 Dim Count As Integer = Form.cbxDeviceAudio.Items.Count
                 Form.btnRefreshAudioDevice.PerformClick()
                 ' Refreshing the audio devices must neither lose entries nor add duplicates of
                 ' existing ones.
                 Assert.Equal(Count, Form.cbxDeviceAudio.Items.Count)
                 Assert.Empty(Messages)

                 ' A device that another program holds does not run: the error is shown and the
                 ' buttons stay as they were.
                 SetBoard("busy=1")
                 Form.btnPlayAudio.PerformClick()
                 Assert.True(Form.btnPlayAudio.Enabled)
                 Assert.False(Form.btnStopAudio.Enabled)
                 ' Single requires exactly one message, which is the error shown for the busy
                 ' device.
                 Assert.StartsWith("An unrecoverable error has occurred.", Messages.Single())
             End Sub)
    End Sub

End Class
