' Stand-in for DirectShow filters and pins: the board's video and audio capture filters, the AVI
' decompressor and colour space converter (pass-through), the board maker's analyzer filter and the
' audio renderer. Samples go from an output pin straight to the filter of the connected input pin.
Imports System.Diagnostics
Imports System.Threading
Imports DirectShowLib

''' <summary>
''' The media type of a connection. Video: subtype name (RGB24, YUY2, UYVY, NV12, YV12, I420), size
''' and frame interval in 100 ns units.
''' </summary>
Public Class StreamType
    Public Major As Guid
    Public SubType As String
    Public Width As Integer
    Public Height As Integer
    Public FrameInterval As Long
End Class

''' <summary>
''' A buffer with its start and stop time (100 ns units from Run).
''' </summary>
Public Class MediaSample
    Public Data As Byte()
    Public Start As Long
    Public [Stop] As Long
End Class

Public Class StreamPin
    Implements IPin

    Public Filter As StreamFilter
    Public Direction As PinDirection
    Public Category As Guid
    Public Major As Guid
    Public Peer As StreamPin
    Public Type As StreamType

    Public Sub New(ByVal filter As StreamFilter, ByVal direction As PinDirection, ByVal major As Guid)
        Me.Filter = filter
        Me.Direction = direction
        Me.Major = major
    End Sub

    ''' <summary>
    ''' Passes a sample to the connected input pin's filter.
    ''' </summary>
    Public Sub Deliver(ByVal sample As MediaSample)
        Dim Target As StreamPin = Peer
        If Target IsNot Nothing Then Target.Filter.Receive(Target, sample)
    End Sub
End Class

Public MustInherit Class StreamFilter
    Implements IBaseFilter

    Public Pins As New List(Of StreamPin)
    Public Name As String
    Protected Running As Boolean

    Public Overridable Sub Run(ByVal clock As Stopwatch)
        Running = True
    End Sub

    Public Overridable Sub [Stop]()
        Running = False
    End Sub

    ''' <summary>
    ''' An input pin was connected: its Type is the upstream pin's.
    ''' </summary>
    Public Overridable Sub Connected(ByVal pin As StreamPin)
    End Sub

    Public Overridable Sub Receive(ByVal pin As StreamPin, ByVal sample As MediaSample)
    End Sub
End Class

''' <summary>
''' A filter that hands every sample on unchanged (AVI decompressor, colour space converter).
''' </summary>
Public Class PassThroughFilter
    Inherits StreamFilter

    Public Sub New(ByVal name As String)
        Me.Name = name
        Pins.Add(New StreamPin(Me, PinDirection.Input, MediaType.Video))
        Pins.Add(New StreamPin(Me, PinDirection.Output, MediaType.Video))
    End Sub

    Public Overrides Sub Connected(ByVal pin As StreamPin)
        Pins(1).Type = pin.Type
    End Sub

    Public Overrides Sub Receive(ByVal pin As StreamPin, ByVal sample As MediaSample)
        If Running Then Pins(1).Deliver(sample)
    End Sub
End Class

''' <summary>
''' The interface of the board maker's analyzer filter (same IID and method order as the program's
''' SYRILIAInterfaceModule).
''' </summary>
<ComImport(), Guid("05BCD40C-E0F9-4b65-9431-6D12CB82D963"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface ISourcePropertiesSyrilia
    <PreserveSig()> Function GetProperty(ByRef pValue As Long) As Integer
    <PreserveSig()> Function GetFrameRate(ByRef pFrameRate As Long) As Integer
    <PreserveSig()> Function GetFormat(ByRef pWidth As Long, ByRef pHeight As Long) As Integer
    <PreserveSig()> Function GetPresentationTimeStampLength(ByRef pPresentionLenInt As ULong, ByRef pPresentionLenRest As ULong) As Integer
    <PreserveSig()> Function GetPresentationTimeStampStart(ByRef pPresentionTimeStart As Long) As Integer
    <PreserveSig()> Function GetPresentationTimeStampStop(ByRef pPresentionTimeStop As Long) As Integer
    <PreserveSig()> Function SetPTSRegenerationMode(ByVal Enable As Byte) As Integer
    <PreserveSig()> Function GetPTSRegenerationMode(ByRef pEnable As Byte) As Integer
End Interface

''' <summary>
''' The analyzer: a pass-through that measures the frames it passes. The rate (x100) comes from the
''' start times of the samples; with PTS regeneration on, it stamps them again from its frame count.
''' </summary>
Public Class AnalyzerFilter
    Inherits PassThroughFilter
    Implements ISourcePropertiesSyrilia

    Private LastStart As Long = -1
    Private LastStop As Long = -1
    Private FrameRate As Long
    Private Count As Long
    Private Regenerate As Byte

    Public Sub New()
        MyBase.New("Analyzer")
    End Sub

    Public Overrides Sub Run(ByVal clock As Stopwatch)
        LastStart = -1
        LastStop = -1
        FrameRate = 0
        Count = 0
        MyBase.Run(clock)
    End Sub

    Public Overrides Sub Receive(ByVal pin As StreamPin, ByVal sample As MediaSample)
        If Regenerate <> 0 AndAlso pin.Type.FrameInterval > 0 Then
            sample.Start = Count * pin.Type.FrameInterval
            sample.Stop = sample.Start + pin.Type.FrameInterval
        End If
        If LastStart >= 0 AndAlso sample.Start > LastStart Then
            FrameRate = 1000000000L \ (sample.Start - LastStart)
        End If
        LastStart = sample.Start
        LastStop = sample.Stop
        Count += 1
        MyBase.Receive(pin, sample)
    End Sub

    Public Function GetProperty(ByRef pValue As Long) As Integer Implements ISourcePropertiesSyrilia.GetProperty
        pValue = 0
        Return GraphManager.E_NOTIMPL
    End Function

    Public Function GetFrameRate(ByRef pFrameRate As Long) As Integer Implements ISourcePropertiesSyrilia.GetFrameRate
        pFrameRate = FrameRate
        Return 0
    End Function

    Public Function GetFormat(ByRef pWidth As Long, ByRef pHeight As Long) As Integer Implements ISourcePropertiesSyrilia.GetFormat
        Dim Type As StreamType = Pins(0).Type
        pWidth = If(Type Is Nothing, 0, Type.Width)
        pHeight = If(Type Is Nothing, 0, Type.Height)
        Return 0
    End Function

    ''' <summary>
    ''' The length of the last sample in whole milliseconds and the rest in 100 ns units.
    ''' </summary>
    Public Function GetPresentationTimeStampLength(ByRef pPresentionLenInt As ULong, ByRef pPresentionLenRest As ULong) As Integer Implements ISourcePropertiesSyrilia.GetPresentationTimeStampLength
        Dim Length As Long = Math.Max(0, LastStop - LastStart)
        pPresentionLenInt = CULng(Length \ 10000)
        pPresentionLenRest = CULng(Length Mod 10000)
        Return 0
    End Function

    Public Function GetPresentationTimeStampStart(ByRef pPresentionTimeStart As Long) As Integer Implements ISourcePropertiesSyrilia.GetPresentationTimeStampStart
        pPresentionTimeStart = LastStart
        Return 0
    End Function

    Public Function GetPresentationTimeStampStop(ByRef pPresentionTimeStop As Long) As Integer Implements ISourcePropertiesSyrilia.GetPresentationTimeStampStop
        pPresentionTimeStop = LastStop
        Return 0
    End Function

    Public Function SetPTSRegenerationMode(ByVal Enable As Byte) As Integer Implements ISourcePropertiesSyrilia.SetPTSRegenerationMode
        Regenerate = Enable
        Return 0
    End Function

    Public Function GetPTSRegenerationMode(ByRef pEnable As Byte) As Integer Implements ISourcePropertiesSyrilia.GetPTSRegenerationMode
        pEnable = Regenerate
        Return 0
    End Function
End Class

''' <summary>
''' A filter whose thread produces one sample per interval of its output type while it runs.
''' </summary>
Public MustInherit Class SourceFilter
    Inherits StreamFilter

    Private Worker As Thread
    Private Clock As Stopwatch

    Public Overrides Sub Run(ByVal clock As Stopwatch)
        If Running Then Return
        MyBase.Run(clock)
        Me.Clock = clock
        Worker = New Thread(AddressOf Produce)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Public Overrides Sub [Stop]()
        MyBase.Stop()
        If Worker IsNot Nothing Then Worker.Join(2000)
        Worker = Nothing
    End Sub

    ''' <summary>
    ''' Sample n starts at n intervals; when the thread falls behind it skips to the current one.
    ''' </summary>
    Private Sub Produce()
        Dim Pin As StreamPin = Pins(0)
        Dim Interval As Long = Pin.Type.FrameInterval
        Dim Number As Long = 0
        While Running
            Dim Now As Long = Clock.Elapsed.Ticks
            Dim Due As Long = Number * Interval
            If Now < Due Then
                Thread.Sleep(CInt(Math.Max(1, (Due - Now) \ 10000)))
                Continue While
            End If
            If Now - Due > Interval Then Number = Now \ Interval
            Dim Sample As New MediaSample
            Sample.Start = Number * Interval
            Sample.Stop = Sample.Start + Interval
            Sample.Data = MakeBuffer(Number)
            Try
                Pin.Deliver(Sample)
            Catch ex As Exception
                Debug.WriteLine("Sample delivery failed: " & ex.Message)
            End Try
            Number += 1
        End While
    End Sub

    Protected MustOverride Function MakeBuffer(ByVal number As Long) As Byte()
End Class

''' <summary>
''' The board's video capture filter: one capture pin (IAMStreamConfig) with the formats of the
''' board file; running, it sends a picture of colour bars that scrolls across in four seconds.
''' </summary>
Public Class VideoCaptureFilter
    Inherits SourceFilter

    Private Base As Byte()

    Public Sub New(ByVal formats As List(Of BoardFormat))
        Name = DeviceEnumerator.VideoDeviceName
        Pins.Add(New CapturePin(Me, formats))
    End Sub

    Public Overrides Sub Run(ByVal clock As Stopwatch)
        Dim Type As StreamType = Pins(0).Type
        Base = VideoFormats.Encode(Type.SubType, Type.Width * 2, Type.Height, Type.Width)
        MyBase.Run(clock)
    End Sub

    Protected Overrides Function MakeBuffer(ByVal number As Long) As Byte()
        Dim Type As StreamType = Pins(0).Type
        Dim W As Integer = Type.Width
        Dim H As Integer = Type.Height
        Dim Period As Long = Math.Max(1, 40000000L \ Type.FrameInterval)
        Dim Shift As Integer = CInt(((number Mod Period) * W \ Period)) And Not 1
        Dim Result As Byte() = New Byte(VideoFormats.ImageSize(Type.SubType, W, H) - 1) {}
        Select Case Type.SubType
            Case "RGB24"
                CopyPlane(Result, 0, 0, H, W * 3, Shift * 3)
            Case "YUY2", "UYVY"
                CopyPlane(Result, 0, 0, H, W * 2, Shift * 2)
            Case "NV12"
                CopyPlane(Result, 0, 0, H, W, Shift)
                CopyPlane(Result, 2 * W * H, W * H, H \ 2, W, Shift)
            Case Else
                CopyPlane(Result, 0, 0, H, W, Shift)
                CopyPlane(Result, 2 * W * H, W * H, H \ 2, W \ 2, Shift \ 2)
                CopyPlane(Result, 2 * W * H + W * H \ 2, W * H + W * H \ 4, H \ 2, W \ 2, Shift \ 2)
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Copies the rows of one plane out of the double-width picture, shifted by some bytes.
    ''' </summary>
    Private Sub CopyPlane(ByVal target As Byte(), ByVal baseOffset As Integer, ByVal frameOffset As Integer, ByVal rows As Integer, ByVal rowBytes As Integer, ByVal shiftBytes As Integer)
        For Row As Integer = 0 To rows - 1
            Buffer.BlockCopy(Base, baseOffset + Row * rowBytes * 2 + shiftBytes, target, frameOffset + Row * rowBytes, rowBytes)
        Next
    End Sub
End Class

''' <summary>
''' The capture pin of the video capture filter. Its type is the format set last (first format at
''' its highest rate until then).
''' </summary>
Public Class CapturePin
    Inherits StreamPin
    Implements IAMStreamConfig

    Private Formats As List(Of BoardFormat)

    Public Sub New(ByVal filter As StreamFilter, ByVal formats As List(Of BoardFormat))
        MyBase.New(filter, PinDirection.Output, MediaType.Video)
        Category = PinCategory.Capture
        Me.Formats = formats
        If formats.Count > 0 Then Type = TypeFor(formats(0), CLng(10000000 / formats(0).MaxRate))
    End Sub

    Private Shared Function TypeFor(ByVal format As BoardFormat, ByVal interval As Long) As StreamType
        Return New StreamType With {.Major = MediaType.Video, .SubType = format.SubType, .Width = format.Width, .Height = format.Height, .FrameInterval = interval}
    End Function

    ''' <summary>
    ''' Takes a VideoInfo type of one of the formats, at a rate inside its range.
    ''' </summary>
    Public Function SetFormat(ByVal pmt As AMMediaType) As Integer Implements IAMStreamConfig.SetFormat
        If pmt Is Nothing OrElse pmt.formatPtr = IntPtr.Zero Then Return GraphManager.E_POINTER
        Dim Header As VideoInfoHeader = CType(Marshal.PtrToStructure(pmt.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
        For Each Format As BoardFormat In Formats
            If VideoFormats.SubTypeGuid(Format.SubType) = pmt.subType AndAlso Format.Width = Header.BmiHeader.Width AndAlso Format.Height = Math.Abs(Header.BmiHeader.Height) Then
                Dim Interval As Long = Header.AvgTimePerFrame
                If Interval < CLng(10000000 / Format.MaxRate) - 1 OrElse Interval > CLng(10000000 / Format.MinRate) + 1 Then Return &H80040200
                Type = TypeFor(Format, Interval)
                Return 0
            End If
        Next
        Return &H80040200
    End Function

    Public Function GetFormat(ByRef ppmt As AMMediaType) As Integer Implements IAMStreamConfig.GetFormat
        If Type Is Nothing Then Return &H80004005
        ppmt = VideoFormats.MediaTypeFor(Type.SubType, Type.Width, Type.Height, Type.FrameInterval)
        Return 0
    End Function

    Public Function GetNumberOfCapabilities(ByRef piCount As Integer, ByRef piSize As Integer) As Integer Implements IAMStreamConfig.GetNumberOfCapabilities
        piCount = Formats.Count
        piSize = Marshal.SizeOf(GetType(VideoStreamConfigCaps))
        Return 0
    End Function

    ''' <summary>
    ''' The format's media type at its highest rate and its VIDEO_STREAM_CONFIG_CAPS.
    ''' </summary>
    Public Function GetStreamCaps(ByVal iIndex As Integer, ByRef ppmt As AMMediaType, ByVal pSCC As IntPtr) As Integer Implements IAMStreamConfig.GetStreamCaps
        If iIndex < 0 OrElse iIndex >= Formats.Count Then Return 1
        Dim Format As BoardFormat = Formats(iIndex)
        Dim Caps As New VideoStreamConfigCaps
        Caps.guid = FormatType.VideoInfo
        Caps.InputSize = New Drawing.Size(Format.Width, Format.Height)
        Caps.MinCroppingSize = Caps.InputSize
        Caps.MaxCroppingSize = Caps.InputSize
        Caps.MinOutputSize = Caps.InputSize
        Caps.MaxOutputSize = Caps.InputSize
        Caps.MinFrameInterval = CLng(10000000 / Format.MaxRate)
        Caps.MaxFrameInterval = CLng(10000000 / Format.MinRate)
        Dim Bits As Long = CLng(VideoFormats.ImageSize(Format.SubType, Format.Width, Format.Height)) * 8
        Caps.MinBitsPerSecond = CInt(Math.Min(Integer.MaxValue, Bits * Format.MinRate))
        Caps.MaxBitsPerSecond = CInt(Math.Min(Integer.MaxValue, Bits * Format.MaxRate))
        If pSCC <> IntPtr.Zero Then Marshal.StructureToPtr(Caps, pSCC, False)
        ppmt = VideoFormats.MediaTypeFor(Format.SubType, Format.Width, Format.Height, Caps.MinFrameInterval)
        Return 0
    End Function
End Class

''' <summary>
''' The board's audio capture filter: 48 kHz 16-bit stereo, a 1 kHz tone in 10 ms buffers.
''' </summary>
Public Class AudioCaptureFilter
    Inherits SourceFilter

    Public Sub New()
        Name = DeviceEnumerator.AudioDeviceName
        Dim Pin As New StreamPin(Me, PinDirection.Output, MediaType.Audio)
        Pin.Category = PinCategory.Capture
        Pin.Type = New StreamType With {.Major = MediaType.Audio, .SubType = "PCM", .FrameInterval = 100000}
        Pins.Add(Pin)
    End Sub

    Protected Overrides Function MakeBuffer(ByVal number As Long) As Byte()
        Dim Result As Byte() = New Byte(480 * 4 - 1) {}
        For I As Integer = 0 To 479
            Dim Value As Short = CShort(8000 * Math.Sin(2 * Math.PI * 1000 * (number * 480 + I) / 48000))
            Dim Bytes As Byte() = BitConverter.GetBytes(Value)
            Result(I * 4) = Bytes(0)
            Result(I * 4 + 1) = Bytes(1)
            Result(I * 4 + 2) = Bytes(0)
            Result(I * 4 + 3) = Bytes(1)
        Next
        Return Result
    End Function
End Class

''' <summary>
''' The audio renderer: takes the buffers it is given (no sound is played here).
''' </summary>
Public Class AudioRendererFilter
    Inherits StreamFilter

    Public BytesRendered As Long

    Public Sub New()
        Name = "Audio Renderer"
        Pins.Add(New StreamPin(Me, PinDirection.Input, MediaType.Audio))
    End Sub

    Public Overrides Sub Receive(ByVal pin As StreamPin, ByVal sample As MediaSample)
        If Running Then BytesRendered += sample.Data.Length
    End Sub
End Class
