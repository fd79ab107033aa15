Imports DirectShowLib
Imports ZenbeTra.GENIE1080P

''' <summary>
''' The rules that the start, the format choice and the analyzer rest on: the capability records,
''' the frame-rate list and its range check, the rates taken from the device's frame intervals and
''' the analyzer's -1 rule.
''' </summary>
Public Class CaptureRules

#Region "Helpers"
    ''' <summary>
    ''' Pins down the capture side's rules through xUnit facts. It covers which capability records
    ''' are valid and which compare equal, how the frame-rate combo box is filled and selected from
    ''' a record, and the numeric range check for typed rates. It also covers what min, max and
    ''' average a board's formats report, and how the analyzer's readings become label text. Cap and
    ''' Steps build inputs and expected lists. The analyzer fact swaps the graph's SyriliaAnalyzer
    ''' field for a Readings object and restores the original in Finally.
    ''' </summary>
    Friend Shared Function Cap(ByVal subType As Guid, ByVal width As Long, ByVal height As Long, ByVal min As Single, ByVal max As Single,
                               Optional ByVal avg As Single = 0) As DSVideoGraph.VideoCapabilitiesDef
        Return New DSVideoGraph.VideoCapabilitiesDef With {.subType = subType, .Width = width, .Height = height,
            .MinFrameRate = min, .MaxFrameRate = max, .AvgFrameRate = avg}
    End Function

    Private Shared Function Steps(ByVal first As Integer, ByVal last As Integer) As IEnumerable(Of Single)
        ' Count is last - first + 1 so both ends are included: Steps(5, 60) yields the 56 values 5
        ' through 60, while a last below first - 1 gives a negative count, which Enumerable.Range
        ' rejects.
        Return Enumerable.Range(first, last - first + 1).Select(Function(i) CSng(i))
    End Function
#End Region

#Region "VideoCapabilitiesDef"
    <Fact> Public Sub Capability_IsValidOnlyWithAPositiveSize()
        ' A 1x1 record is the smallest valid size; a zero or negative width or height fails
        ' whatever the rates are.
        Assert.True(Cap(MediaSubType.YUY2, 1, 1, 5, 60).isvalid())
        Assert.False(Cap(MediaSubType.YUY2, 0, 1080, 5, 60).isvalid())
        Assert.False(Cap(MediaSubType.YUY2, 1920, 0, 5, 60).isvalid())
        Assert.False(Cap(MediaSubType.YUY2, -1920, 1080, 5, 60).isvalid())
    End Sub

    <Fact> Public Sub Capability_CompareLeavesOutOnlyTheAverageRate()
        Dim Chosen As DSVideoGraph.VideoCapabilitiesDef = Cap(MediaSubType.YUY2, 1920, 1080, 5, 60, 30)
        ' Only the average differs here, 30 against 25, and Compare still reports a match; each
        ' case after it changes exactly one other field and fails.
        Assert.True(Chosen.Compare(Cap(MediaSubType.YUY2, 1920, 1080, 5, 60, 25)))
        Assert.False(Chosen.Compare(Cap(MediaSubType.RGB24, 1920, 1080, 5, 60, 30)))
        Assert.False(Chosen.Compare(Cap(MediaSubType.YUY2, 1280, 1080, 5, 60, 30)))
        Assert.False(Chosen.Compare(Cap(MediaSubType.YUY2, 1920, 720, 5, 60, 30)))
        Assert.False(Chosen.Compare(Cap(MediaSubType.YUY2, 1920, 1080, 6, 60, 30)))
        Assert.False(Chosen.Compare(Cap(MediaSubType.YUY2, 1920, 1080, 5, 30, 30)))
    End Sub
#End Region

#Region "Frame rates"
    <Fact> Public Sub FrameRateList_StepsOfOneFromMinToMax()
        OnUi(Sub()
                 Dim Form As New ZenbeTra.FrmMain
                 Dim Rates As Func(Of DSVideoGraph.VideoCapabilitiesDef, Single()) =
                     Function(c)
                         ' The private method is called by name, so the list is rebuilt from the
                         ' given record on every call before the items are read back as numbers.
                         Invoke(Form, "UpdateFrameRateSelection", c)
                         Return Form.cbxFrameRate.Items.Cast(Of Object).Select(Function(i) CSng(i)).ToArray()
                     End Function
                 ' Min 5 and max 60 give whole steps 5 through 60, and the selected text follows
                 ' the average of 30.
                 Assert.Equal(Steps(5, 60), Rates(Cap(MediaSubType.YUY2, 1920, 1080, 5, 60, 30)))
                 Assert.Equal("30", Form.cbxFrameRate.Text)
                 ' When min equals max the list holds that single rate.
                 Assert.Equal({25.0F}, Rates(Cap(MediaSubType.YUY2, 1920, 1080, 25, 25, 25)))
                 ' A fractional max is not rounded into the steps: whole numbers run up to 29, the
                 ' largest below 29.97, then 29.97 itself is appended and selected as the average.
                 Assert.Equal(Steps(5, 29).Concat({29.97F}), Rates(Cap(MediaSubType.YUY2, 1920, 1080, 5, 29.97F, 29.97F)))
                 Assert.Equal("29.97", Form.cbxFrameRate.Text)
             End Sub)
    End Sub

    <Fact> Public Sub IsNumber_TakesTextFromMinToMaxIncluded()
        Dim Utility As Type = GetType(ZenbeTra.FrmMain).Assembly.GetType("VBLibraries.Utils.BaseUtility")
        ' The method is looked up by name in the program's assembly and given the range 5 to
        ' 29.97, both ends included.
        Dim IsNumber As Func(Of String, Boolean) = Function(t) CBool(Utility.GetMethod("isNumber").Invoke(Nothing, {t, 5.0F, 29.97F}))
        For Each Text As String In {"5", "12.5", "29.97"}
            Assert.True(IsNumber(Text), Text)
        Next
        ' Values just outside either end, a negative, empty text and non-numeric text all fail.
        For Each Text As String In {"4.99", "29.98", "-10", "", "abc"}
            Assert.False(IsNumber(Text), Text)
        Next
    End Sub

    <Fact> Public Sub FilterCapabilities_RatesFromFrameIntervals()
        OnUi(Sub()
                 ' Two formats: NV12 whose frame intervals span 7.5 to 29.97 fps, and YUY2
                 ' offering one rate of 60 fps.
                 SetBoard("format=NV12 1920x1080 7.5-29.97", "format=YUY2 640x480 60-60")
                 Dim Graph As New DSVideoGraph("SYRILIA", New PictureBox)
                 ' GetInterfaces is invoked by name on the new graph before the capabilities are
                 ' read from the first listed device.
                 Invoke(Graph, "GetInterfaces")
                 Dim Caps() As DSVideoGraph.VideoCapabilitiesDef = Graph.GetFilterCapabilities(DSVideoGraph.ListVideoCaptureDevice()(0, 0))
                 Assert.Equal({7.5F, 29.97F}, {Caps(0).MinFrameRate, Caps(0).MaxFrameRate})
                 ' The average is only required to lie within the min-max range, not to equal
                 ' either end.
                 Assert.InRange(Caps(0).AvgFrameRate, 7.5F, 29.97F)
                 Assert.Equal({1920L, 1080L}, {Caps(0).Width, Caps(0).Height})
                 Assert.Equal(MediaSubType.NV12, Caps(0).subType)
                 ' A single-rate format reports the same 60 for min, max and average.
                 Assert.Equal({60.0F, 60.0F, 60.0F}, {Caps(1).MinFrameRate, Caps(1).MaxFrameRate, Caps(1).AvgFrameRate})
                 Assert.Equal(2, Caps.Length)
             End Sub)
    End Sub
#End Region

#Region "Analyzer"
    ''' <summary>
    ''' Readings put in place of the analyzer filter's.
    ''' </summary>
    Private Class Readings
        Implements ZenbeTra.ISourcePropertiesSyrilia
        ''' <summary>
        ''' Values handed back by the getters below; the expected labels show Rate counted in
        ''' hundredths of a frame per second and Start and Stop in 100-ns units.
        ''' </summary>
        Public Rate, Width, Height, Start, [Stop] As Long

        Public Function GetFrameRate(ByRef pFrameRate As Long) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetFrameRate
            pFrameRate = Rate
            Return ZenbeTra.HRESULT.S_OK
        End Function
        Public Function GetFormat(ByRef pWidth As Long, ByRef pHeight As Long) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetFormat
            pWidth = Width
            pHeight = Height
            Return ZenbeTra.HRESULT.S_OK
        End Function
        Public Function GetPresentationTimeStampStart(ByRef pPresentionTimeStart As Long) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetPresentationTimeStampStart
            pPresentionTimeStart = Start
            Return ZenbeTra.HRESULT.S_OK
        End Function
        Public Function GetPresentationTimeStampStop(ByRef pPresentionTimeStop As Long) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetPresentationTimeStampStop
            pPresentionTimeStop = [Stop]
            Return ZenbeTra.HRESULT.S_OK
        End Function
        Public Function GetProperty(ByRef pValue As Long) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetProperty
            ' The remaining members answer E_NOTIMPL; the labels checked in the test come from the
            ' four values the getters above return.
            Return ZenbeTra.HRESULT.E_NOTIMPL
        End Function
        Public Function GetPresentationTimeStampLength(ByRef pPresentionLenInt As ULong, ByRef pPresentionLenRest As ULong) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetPresentationTimeStampLength
            Return ZenbeTra.HRESULT.E_NOTIMPL
        End Function
        Public Function SetPTSRegenerationMode(ByVal Enable As Byte) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.SetPTSRegenerationMode
            Return ZenbeTra.HRESULT.E_NOTIMPL
        End Function
        Public Function GetPTSRegenerationMode(ByRef pEnable As Byte) As ZenbeTra.HRESULT Implements ZenbeTra.ISourcePropertiesSyrilia.GetPTSRegenerationMode
            Return ZenbeTra.HRESULT.E_NOTIMPL
        End Function
    End Class

    <Fact> Public Sub Analyzer_MinusOneMeansNotReported()
        OnUi(Sub()
                 Dim Form As ZenbeTra.FrmMain = CaptureJobs.Playing(True)
                 Dim Graph As DSVideoGraph = CaptureJobs.Graph(Form)
                 ' The original filter is kept so Finally can restore it even when an assertion
                 ' fails.
                 Dim Filter As Object = FieldOf(Graph, "SyriliaAnalyzer")
                 Dim Fake As New Readings With {.Rate = 6000, .Width = 1280, .Height = 720, .Start = 400000, .Stop = 733667}
                 Dim Labels As Func(Of String()) = Function()
                                                       Fire(Form, "Timer3_Tick1")
                                                       Return {Form.Label24.Text, Form.Label25.Text, Form.Label27.Text}
                                                   End Function
                 SetField(Graph, "SyriliaAnalyzer", Fake)
                 Try
                     ' Rate 6000 shows as 60 fps; Start 400000 and Stop 733667 show as 40ms -->
                     ' 73ms with the fraction dropped, and the length (733667 - 400000) / 10000
                     ' gives 33.3667ms.
                     Assert.Equal({"1280x720@60 fps", "40ms --> 73ms", "33.3667ms"}, Labels())
                     Fake.Rate = 799999
                     Fake.Start = -1
                     ' 799999 still shows, as 7999.99 fps, while a Start of -1 replaces both time
                     ' labels.
                     Assert.Equal({"1280x720@7999.99 fps", "No PTS Detected!", "No PTS Detected!"}, Labels())
                     Fake.Rate = 800000
                     Fake.Start = 0
                     Fake.Stop = -1
                     ' At 800000 the rate is left out of the format text, and a Stop of -1
                     ' likewise replaces both time labels.
                     Assert.Equal({"1280x720", "No PTS Detected!", "No PTS Detected!"}, Labels())
                     Fake.Height = 0
                     ' A zero height turns the format label into the not-detected text.
                     Assert.Equal("No Format Detected!", Labels()(0))
                 Finally
                     SetField(Graph, "SyriliaAnalyzer", Filter)
                 End Try
             End Sub)
    End Sub
#End Region

End Class
