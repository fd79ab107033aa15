' Builds and drives DirectShow graphs that show a video capture device's stream in a picture box
' or an owner window, record it to an ASF file, and read frames and statistics back. GetInterfaces
' creates the graph, the helper filters and the renderers. FindCapDevice and GetFilterCapabilities
' locate the named device, its capture pin and its format list. CaptureVideo then applies the
' selected capability and wires the pin through an optional analyzer filter, a decompressor and a
' renderer chosen by pixel subtype. Play, Record and ChangePreviewState run or stop the graphs and
' track one shared play state, and closeinterfaces releases every COM object so a new build can
' start.
Option Explicit On 

Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports ZenbeTra.SYRILIAInterfaceModule

Namespace GENIE1080P
Partial Public Class DSVideoGraph
    Implements ISampleGrabberCB

#Region " Structure and enum used in the class"
    ''' <summary>
    ''' Filled by GetVideoResolution and GetSyriliaAnalyzerResolution, which zero every field first.
    ''' FrameRate stays 0 when no frame interval is known, and the analyzer path can set it to -1.
    ''' </summary>
    Public Structure VideoFormat
        Public Width As Long
        Public Height As Long
        Public FrameRate As Single
    End Structure
#End Region
    ''' <summary>
    ''' One capture format as the pin reports it: frame size, pixel subtype and frame rates in
    ''' frames per second, derived from frame intervals in 100-ns units. GetFilterCapabilities fills
    ''' a list of these and GetFormat fills one for the current format. CaptureVideo matches the
    ''' selected one against the pin's formats by width, height and subtype.
    ''' </summary>
    Public Class VideoCapabilitiesDef
        Public Width As Long = 0
        Public Height As Long = 0
        ''' <summary>
        ''' MinFrameRate comes from the longest frame interval and MaxFrameRate from the shortest.
        ''' Either is 0 when its interval was not positive.
        ''' </summary>
        Public MinFrameRate As Single = 0.0
        Public MaxFrameRate As Single = 0.0
        ''' <summary>
        ''' AvgFrameRate is the rate CaptureVideo requests when this capability is selected; there
        ''' it is turned back into a frame interval.
        ''' </summary>
        Public AvgFrameRate As Single = 0.0
        Public subType As Guid = Nothing

        Public ReadOnly Property subTypeName() As Object
            Get
                ' Returns the subtype's readable name from DirectShowLib, so Compare matches
                ' subtypes by name rather than by GUID.
                Return DirectShowLib.DsToString.MediaSubTypeToString(subType)
            End Get
        End Property

        ''' <summary>
        ''' True only when both dimensions are positive. The empty Else lets the function end and
        ''' return the default False.
        ''' </summary>
        Public Function isvalid() As Boolean
            If Height > 0 AndAlso Width > 0 Then
                Return True
            Else

            End If
        End Function

        Public Function Compare(ByVal ElementCompared As VideoCapabilitiesDef) As Boolean
            ' Equality covers size, subtype name and the min/max rate pair. AvgFrameRate is not
            ' compared, so two entries that differ only in their requested rate are equal. A
            ' Nothing argument throws.
            If ElementCompared.Height = Height AndAlso ElementCompared.Width = Width AndAlso ElementCompared.subTypeName = subTypeName AndAlso ElementCompared.MinFrameRate = MinFrameRate AndAlso ElementCompared.MaxFrameRate = MaxFrameRate Then
                Return True
            End If
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Renderer statistics copied from IQualProp by GetRenderStatistics. A field holds -1 when its
    ''' value could not be read.
    ''' </summary>
    Public Structure RendereringProp
        Public AverageFrameRate As Integer
        Public SyncOffset As Integer
        Public DevSyncOffset As Integer
        Public FramesDrawn As Integer
        Public FramesDropped As Integer
        Public Jitter As Integer
    End Structure
    ''' <summary>
    ''' Stopped, Paused and Running are 0, 1 and 2, the same numbers DirectShow uses for filter
    ''' states. Record relies on this when it compares a GetState result with Running.
    ''' </summary>
    Public Enum PlayState
        Stopped = 0
        Paused
        Running
        Init
    End Enum
    ''' <summary>
    ''' Picks where the video window is parented and whether frame grabbing works. GrabAFrame and
    ''' TakeAPicture work only in PictureBox mode; SeparatedWindow mode shows a message instead.
    ''' </summary>
    Public Enum WindowType
        SeparatedWindow = 0
        PictureBox = 1
    End Enum

#Region " Event "
    ''' <summary>
    ''' Raised by SetupVideoWindow after the owner and style are set and before the window is shown,
    ''' so a handler can size it, for example by calling VideoWindowResized.
    ''' </summary>
    Public Event OnWindowSizeRequested(ByVal Sender As Object)
    ''' <summary>
    ''' Raised only by the CurrentState setter, and only when the new state differs from the old
    ''' one.
    ''' </summary>
    Public Event OnGraphStateChanged(ByVal Sender As Object, ByVal GraphState As DSVideoGraph.PlayState)
    ''' <summary>
    ''' Raised with True at the end of a successful CaptureVideo, and with False at the start of
    ''' DisconnectTheGraph and closeinterfaces.
    ''' </summary>
    Public Event OnGraphBuilded(ByVal Sender As Object, ByVal GraphIsBuilded As Boolean)
#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Byte size of the VIDEO_STREAM_CONFIG_CAPS structure. The capability loops run only when
    ''' GetNumberOfCapabilities reports this size, which shows that each entry carries video caps.
    ''' </summary>
    Public Const VIDEO_STREAM_CONFIG_CAPS As Integer = 128
    ''' <summary>
    ''' WM_APP plus one, that is 32769: the private window message the graph posts to the notify
    ''' window. Notify compares incoming messages against it.
    ''' </summary>
    Public WM_GRAPHNOTIFY As Integer = &H8000 + 1
    Private UseAnalyzerFilterValue As Boolean = False
    Private _CurrentState As DSVideoGraph.PlayState = PlayState.Stopped
    ''' <summary>
    ''' Last list from GetFilterCapabilities; it is Nothing when the device has no usable format or
    ''' could not be read.
    ''' </summary>
    Private _VideoCapabilities As VideoCapabilitiesDef()
    ''' <summary>
    ''' Format that CaptureVideo applies to the pin. Its subtype also decides which renderer is used
    ''' there and in GetRenderStatistics.
    ''' </summary>
    Private _SelectedCap As VideoCapabilitiesDef
    ''' <summary>
    ''' VideoWindow, MediaControl and MediaEventEx are all casts of the same GraphBuilder object
    ''' made in GetInterfaces, so they always refer to the preview graph.
    ''' </summary>
    Private VideoWindow As DirectShowLib.IVideoWindow = Nothing
    Private MediaControl As DirectShowLib.IMediaControl = Nothing
    Private MediaEventEx As DirectShowLib.IMediaEventEx = Nothing
    ''' <summary>
    ''' Preview graph. FilterGraph, declared below, is a separate graph object that only the
    ''' recorder uses.
    ''' </summary>
    Protected GraphBuilder As DirectShowLib.IGraphBuilder = Nothing
    Protected CaptureGraphBuilder As DirectShowLib.ICaptureGraphBuilder2 = Nothing
    ''' <summary>
    ''' IAMStreamConfig view of PinInput. It lists the pin's formats and sets the chosen one, which
    ''' must be done before the pin is connected.
    ''' </summary>
    Protected ConfigStreamCaps As DirectShowLib.IAMStreamConfig = Nothing
    ''' <summary>
    ''' Run and Stop control of the recording graph, set by BuildRecorderGraph from FilterGraph and
    ''' used by Record.
    ''' </summary>
    Private MediaControlRecorder As DirectShowLib.IMediaControl = Nothing
    Private FilterGraph As DirectShowLib.IFilterGraph2 = Nothing
    Protected baseGrabFlt As DirectShowLib.IBaseFilter = Nothing
    ''' <summary>
    ''' When present, the sample grabber is restricted to RGB24 and set to keep the latest sample,
    ''' which GrabAFrame and TakeAPicture copy out.
    ''' </summary>
    Protected sampGrabber As DirectShowLib.ISampleGrabber = Nothing
    Protected AViDecFlt As DirectShowLib.IBaseFilter = Nothing
    ''' <summary>
    ''' Renderer serves packed formats and RendererVMR9 serves NV12, YV12 and I420. Each renderer
    ''' object is also held through IQualProp, so GetRenderStatistics can read whichever one the
    ''' selected subtype put in the graph.
    ''' </summary>
    Protected Renderer As DirectShowLib.IBaseFilter = Nothing
    Protected RendererIQualProp As DirectShowLib.IQualProp = Nothing
    Protected RendererVMR9 As DirectShowLib.IBaseFilter = Nothing
    Protected RendererIQualPropVMR9 As DirectShowLib.IQualProp = Nothing
    Protected baseSYRILIAFlt As DirectShowLib.IBaseFilter = Nothing
    Private SyriliaAnalyzer As ISourcePropertiesSyrilia = Nothing
    Protected videoRendererFilter As DirectShowLib.IBaseFilter = Nothing
    Protected AVIDecompressorFilter As DirectShowLib.IBaseFilter = Nothing
    Protected ColorSpaceConverterFilter As DirectShowLib.IBaseFilter = Nothing
    ''' <summary>
    ''' Capture output pin of the device. GetFilterCapabilities sets it, and CaptureVideo replaces
    ''' it with the pin of the device instance it adds to the graph; every pin connection in the
    ''' build starts here.
    ''' </summary>
    Protected PinInput As DirectShowLib.IPin = Nothing
    Protected SourceFilter As DirectShowLib.IBaseFilter
    ''' <summary>
    ''' Owner window handle for SeparatedWindow mode. It becomes both the video window's owner and
    ''' the target of graph notifications.
    ''' </summary>
    Private Handle As IntPtr
    Protected CLSID As Guid
    Protected _FilterName As String
    ''' <summary>
    ''' Running Object Table entry that exposes a graph for external inspection. Play and
    ''' BuildRecorderGraph replace it, and the teardown methods dispose it.
    ''' </summary>
    Private rot As DirectShowLib.DsROTEntry = Nothing
    ''' <summary>
    ''' Format header cached during the build. GrabAFrame, TakeAPicture and GetVideoResolution read
    ''' the frame size, image size and frame interval from it, so they need a built graph.
    ''' </summary>
    Protected VideoInfoHeader As DirectShowLib.VideoInfoHeader
    Private _CapturePictureBox As PictureBox
    Private _OutputType As WindowType
#End Region

#Region " Properties "
    ''' <summary>
    ''' Sets only the output type; Handle and the picture box stay unset. In PictureBox mode
    ''' CapturePictureBox must therefore be assigned before a build, because GetInterfaces registers
    ''' that box's handle for notifications.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal VideoOutput As WindowType)
        MyBase.New()
        _OutputType = VideoOutput
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
    Public Sub New(ByVal name As String, ByRef outputForm As IntPtr)
        MyBase.New()
        _OutputType = WindowType.SeparatedWindow
        ' The handle is stored as given; it is used later as the video window owner and the
        ' notification target, so it must stay valid while the graph exists.
        Handle = outputForm
        CapturePictureBox = Nothing
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
    ''' <summary>
    ''' PictureBox mode: the box's handle becomes the video window owner and notification target,
    ''' and frame grabbing is available.
    ''' </summary>
    Public Sub New(ByVal name As String, ByRef CaptureBox As PictureBox)
        MyBase.New()
        _OutputType = WindowType.PictureBox
        Handle = Nothing
        CapturePictureBox = CaptureBox
        _SelectedCap = Nothing
        _VideoCapabilities = Nothing
    End Sub
#End Region

#Region " ISampleGrabberCB "
    ''' <summary>
    ''' The sample grabber callbacks only log and return 0. CaptureVideo registers no callback, so
    ''' frames are read by polling GetCurrentBuffer instead.
    ''' </summary>
    Public Function BufferCB(ByVal SampleTime As Double, pBuffer As IntPtr, BufferLen As Integer) As Integer Implements ISampleGrabberCB.BufferCB
        System.Diagnostics.Debug.WriteLine("ISampleGrabberCB::BufferCB ")
        Return 0
    End Function
    Public Function SampleCB(ByVal SampleTime As Double, ByVal pSample As IMediaSample) As Integer Implements ISampleGrabberCB.SampleCB
        System.Diagnostics.Debug.WriteLine("ISampleGrabberCB::SampleCB")
        Return 0
    End Function
#End Region

#Region "general API "

    ''' <summary>
    ''' Reads the statistics from the renderer that matches the selected subtype: the VMR-9 renderer
    ''' for NV12, YV12 and I420, and the other renderer otherwise. Returns True only when every call
    ''' succeeds.
    ''' </summary>
    Public Function GetRenderStatistics(ByRef stat As RendereringProp) As Boolean
        Dim hr As Integer = 0
        Dim CurrentQualProp As DirectShowLib.IQualProp = Nothing
        Try
            ' The -1 defaults mark values not read yet. A failing call stops the sequence, so the
            ' fields read before it keep their values and the rest stay -1.
            stat.AverageFrameRate = -1
            stat.SyncOffset = -1
            stat.DevSyncOffset = -1
            stat.FramesDrawn = -1
            stat.FramesDropped = -1
            stat.Jitter = -1

            ' With no selected capability this access throws, and the catch returns False with
            ' every field still -1.
            If _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                CurrentQualProp = RendererIQualPropVMR9
            Else
                CurrentQualProp = RendererIQualProp
            End If

            ' With no renderer interface held, for example before a build, the method returns
            ' False and leaves all fields at -1.
            If Not (CurrentQualProp Is Nothing) Then
                ' Retrieve the average rate (how fast we are capturing) 
                hr = CurrentQualProp.get_AvgFrameRate(stat.AverageFrameRate)
                ' IQualProp reports the average rate in frames per second times 100, so an
                ' AverageFrameRate of 2997 means 29.97 fps.
                DsError.ThrowExceptionForHR(hr)

                '  Retrieve the average timing offset (used as a guide only)
                hr = CurrentQualProp.get_AvgSyncOffset(stat.SyncOffset)
                DsError.ThrowExceptionForHR(hr)

                '  Retrieve the standard deviation of the sync-offset
                hr = CurrentQualProp.get_DevSyncOffset(stat.DevSyncOffset)
                DsError.ThrowExceptionForHR(hr)

                '  Retrieve the number of frames drawn since one of these renderer filters APIs,
                '  basically how many frames were actually displayed on the screen.
                hr = CurrentQualProp.get_FramesDrawn(stat.FramesDrawn)
                DsError.ThrowExceptionForHR(hr)

                ' Retrieve the number of frames dropped so far by the renderer in its 
                ' own scheduling process. The only possible consolation is that the upstream 
                ' filters would have saved some CPU by knowing not to waste time decoding 
                ' these frames. 
                hr = CurrentQualProp.get_FramesDroppedInRenderer(stat.FramesDropped)
                DsError.ThrowExceptionForHR(hr)

                ' Retrieve the amount of jitter. This is the variation or error between the 
                ' time that the frames were expected at and what actually happened. 
                ' Although the valued returned is in reference time units, the 
                ' number will really be a count of milliseconds. 
                hr = CurrentQualProp.get_Jitter(stat.Jitter)
                DsError.ThrowExceptionForHR(hr)

                ' True means all six values come from the same renderer.
                Return True
            End If
            Return False
        Catch ex As Exception

            ' Any failing HRESULT or other exception ends here. The caller sees False, but the
            ' fields filled before the failure keep their values.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Grab a frame
    ''' </summary>
    ''' <returns>A picture in RGB 24 or nothing( if you are in separated window mode)</returns>
    ''' <remarks></remarks>
    Public Function GrabAFrame() As Byte()
        ' Copies the grabber's latest buffered sample into a new array. Only PictureBox mode sets
        ' the grabber to buffer samples. The size comes from the cached header, so the graph must
        ' be built first.
        If _OutputType = WindowType.PictureBox Then

            'create a picture
            Dim bufferVideoHeader As Integer = VideoInfoHeader.BmiHeader.ImageSize

            ' Bounds the allocation. A 640x480 RGB24 frame is 921,600 bytes and passes; a zero or
            ' implausibly large ImageSize returns Nothing before anything is copied.
            If bufferVideoHeader < 1000 OrElse bufferVideoHeader > 16000000 Then
                Return Nothing
            End If
            Dim snapShotPicByte() As Byte

            ' Create a byte array, under the form of a .Net Framework structure.
            snapShotPicByte = New Byte(bufferVideoHeader) {}

            ' The unsafe way : 

            ' Create the GCHandle on the snapShotPicByte, so that the garbage collector doesn't 
            ' not move the byte array around. This is necessary, because we pass pointers over to 
            ' unmanaged code. The downside of this, is that the garbage collector can not work 
            ' optimally anymore. 
            Dim GCH As GCHandle = GCHandle.Alloc(snapShotPicByte, System.Runtime.InteropServices.GCHandleType.Pinned)

            ' Copy the data from the native buffer into the managed byte array 
            Dim bufferAddress As IntPtr = GCH.AddrOfPinnedObject
            ' GetCurrentBuffer copies up to bufferVideoHeader bytes into the pinned array. The
            ' array is one byte longer than ImageSize because a VB array bound is the last index.
            ' The result code is not read, so when no sample is buffered yet the caller gets a
            ' zero-filled array.
            sampGrabber.GetCurrentBuffer(bufferVideoHeader, bufferAddress)

            ' Release the GCHandle or the array will be pinned forever. 
            GCH.Free()

            ' The caller gets raw RGB24 pixel bytes with no header, laid out bottom row first as
            ' the grabber stores them.
            Return snapShotPicByte
        Else
            ' SeparatedWindow mode does not set up grabber buffering here, so the call shows a
            ' message and returns Nothing.
            MsgBox("Error samplegrabber is not supported yet in separated windows!")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Take a snapshot
    ''' </summary>
    ''' <returns>The snapshot</returns>
    ''' <remarks></remarks>
    Public Function TakeAPicture() As Bitmap
        ' Works like GrabAFrame but turns the bytes into a Bitmap. The same size bounds apply, and
        ' the frame must also pass the width and height checks below.
        If _OutputType = WindowType.PictureBox Then

            'create a picture
            Dim bufferVideoHeader As Integer = VideoInfoHeader.BmiHeader.ImageSize

            ' Frames outside 1,000 to 16,000,000 bytes return Nothing before the array is pinned,
            ' so nothing needs freeing.
            If bufferVideoHeader < 1000 OrElse bufferVideoHeader > 16000000 Then
                Return Nothing
            End If
            ' The array holds ImageSize plus 64,000 bytes, plus one from the VB bound. Only
            ' ImageSize bytes are copied into it.
            Dim snapShotPicByte() As Byte

            ' Create a byte array, under the form of a .Net Framework structure.
            snapShotPicByte = New Byte(bufferVideoHeader + 64000) {}

            ' The unsafe way : 

            ' Create the GCHandle on the snapShotPicByte, so that the garbage collector doesn't 
            ' not move the byte array around. This is necessary, because we pass pointers over to 
            ' unmanaged code. The downside of this, is that the garbage collector can not work 
            ' optimally anymore. 
            Dim GCH As GCHandle = GCHandle.Alloc(snapShotPicByte, System.Runtime.InteropServices.GCHandleType.Pinned)

            ' Copy the data from the native buffer into the managed byte array 
            Dim bufferAddress As IntPtr = GCH.AddrOfPinnedObject
            ' The copy needs sampGrabber and a buffered sample; the cached header must describe
            ' the grabber's connected format for the bitmap below to line up.
            sampGrabber.GetCurrentBuffer(bufferVideoHeader, bufferAddress)

            Dim Width As Integer = VideoInfoHeader.BmiHeader.Width
            Dim Height As Integer = VideoInfoHeader.BmiHeader.Height

            ' A width that is a multiple of 4 makes each 3-byte-per-pixel row a multiple of 4
            ' bytes, so rows carry no padding and Width * 3 is the true stride: 640 gives 1920. A
            ' width such as 642 would need padding and is refused, as is any side under 32 or over
            ' 4096.
            If ((Width And 3) <> 0) Or Width < 32 Or Width > 4096 Or Height < 32 Or Height > 4096 Then
                ' The pinned handle is freed on this early exit too, so the array never stays
                ' pinned.
                GCH.Free()
                Return Nothing
            End If

            ' Don't modify the alpha since some formats use the alpha channel for mode info 
            '   Bitmap.RGB_COLORS, or Bitmap.RGBA_PALETTE
            Dim stride As Integer = Width * 3

            ' RGB24 samples are stored bottom row first, so the pointer moves to the start of the
            ' last row and the negative stride walks upward. For 640x480 that is (480 - 1) * 1920
            ' = 919,680 bytes in.
            bufferAddress = bufferAddress + (Height - 1) * stride

            ' Create a new .Net Framework bitmap structure. The outer Bitmap copies the pixels, so
            ' the image no longer points into the array once the GCHandle is released.
            Dim ModifierImage As New Bitmap(New Bitmap(Width, Height,
                                         -stride,
                                         Imaging.PixelFormat.Format24bppRgb,
                                         bufferAddress))
            ' Release the GCHandle or the array will be pinned forever. 
            GCH.Free()
            ' The returned bitmap owns its pixels and no longer depends on the array; disposing it
            ' is the caller's job.
            Return ModifierImage

        Else
            ' SeparatedWindow mode has no grabber buffering here, so the call shows a message and
            ' returns Nothing.
            MsgBox("Error snapshot are not supported yet in separated windows!")
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds the preview graph for the device with this friendly name. CaptureVideo reports
    ''' failures in message boxes, so the caller gets only the Boolean.
    ''' </summary>
    Public Function BuildTheGraph(ByVal FilterName As String) As Boolean
        Return (CaptureVideo(FilterName))
    End Function
    ''' <summary>
    ''' Stops and releases everything the graph holds, so the next BuildTheGraph starts from new
    ''' objects.
    ''' </summary>
    Public Sub BreakTheGraph()
        closeinterfaces()
    End Sub

    ''' <summary>
    ''' This releases the current graph and builds new graph objects just to refresh the
    ''' capability list and the selection; all errors are swallowed.
    ''' </summary>
    Public Sub updatecap(ByVal Filtername As String)
        Try
            closeinterfaces()
            GetInterfaces()
            _VideoCapabilities = Nothing
            ' The list is refreshed even when no graph will be built, which also leaves PinInput
            ' and ConfigStreamCaps set for the property-page methods.
            _VideoCapabilities = GetFilterCapabilities(Filtername)
            If (_SelectedCap Is Nothing) Then
                _SelectedCap = GetFormat()
            End If
            ' A capability chosen earlier survives the refresh. It is replaced by the device's
            ' current format only when none was selected, and by the first listed capability only
            ' when that also fails.
            If _SelectedCap Is Nothing AndAlso Not _VideoCapabilities Is Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Graph"

    ''' <summary>
    ''' Builds the preview graph in a fixed order: new graph objects, the format list, the helper
    ''' and renderer filters, the capture pin with its format set, the capture filter, and finally
    ''' the pin connections chosen by output type, analyzer use and pixel subtype. The format must
    ''' be set before any connection, because connecting fixes the media type. Any failure shows the
    ''' error and returns False, leaving what was created for closeinterfaces to release.
    ''' </summary>
    Private Function CaptureVideo(ByVal FilterName As String) As Boolean
        Dim hr As Integer = 0
        Dim VideoDevice1 As DirectShowLib.IBaseFilter = Nothing
        Try
            ' Get the Graphbuilder object
            GetInterfaces()
            ' GetInterfaces must run first, because GetFilterCapabilities needs the capture graph
            ' builder it creates to find the pin.
            _VideoCapabilities = Nothing
            _VideoCapabilities = GetFilterCapabilities(FilterName)
            If (_SelectedCap Is Nothing) Then
                _SelectedCap = GetFormat()
            End If
            ' With no selection and an empty list, _SelectedCap stays Nothing, and the subtype
            ' checks below then throw into the catch.
            If _SelectedCap Is Nothing AndAlso Not _VideoCapabilities Is Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If
            ' Link the CaptureGraphBuilder to the filter graph
            hr = CaptureGraphBuilder.SetFiltergraph(GraphBuilder)

            System.Diagnostics.Debug.WriteLine("Attach the filter graph to the capture graph : " & DsError.GetErrorText(hr))
            ' Every later RenderStream and FindPin call works on this graph, so the attachment
            ' must succeed before any filter is wired.
            DsError.ThrowExceptionForHR(hr)

            If Not sampGrabber Is Nothing Then
                ' Set the media type to Video/RBG24 
                Dim media As New AMMediaType()
                media.majorType = MediaType.Video
                media.subType = MediaSubType.RGB24
                media.formatType = FormatType.VideoInfo
                ' The grabber is limited to RGB24 video before anything connects, so any
                ' connection to it has to negotiate that format.
                hr = sampGrabber.SetMediaType(media)

                If hr < 0 Then
                    Marshal.ThrowExceptionForHR(hr)
                End If
            End If

            ' The analyzer filter joins the graph only when the property asks for it and
            ' GetInterfaces could create it; the same test picks the analyzer branches below.
            If UseAnalyzerFilterValue AndAlso Not baseSYRILIAFlt Is Nothing Then
                ' Add the Syrilia video source filter to the graph
                hr = GraphBuilder.AddFilter(baseSYRILIAFlt, "Inoggeni Analyzer")

                System.Diagnostics.Debug.WriteLine("Add Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                DsError.ThrowExceptionForHR(hr)
            End If

            ' The decompressor made from its CLSID in GetInterfaces is added only when it exists,
            ' under its own filter name.
            If Not AViDecFlt Is Nothing Then
                hr = GraphBuilder.AddFilter(AViDecFlt, "AVI decompressor")
                System.Diagnostics.Debug.WriteLine("add AVI Decompressor to our graph : " & DsError.GetErrorText(hr))
                DsError.ThrowExceptionForHR(hr)
            End If

            'add AVI Decompressor
            AVIDecompressorFilter = New AVIDec
            ' This AVIDec instance is kept in AVIDecompressorFilter; the YUY2 analyzer branches
            ' connect to its input pin and render from it.
            hr = GraphBuilder.AddFilter(AVIDecompressorFilter, "AVI Decompressor")
            DsError.ThrowExceptionForHR(hr)

            'add Color Space Converter
            ColorSpaceConverterFilter = New Colour
            ' The Colour instance is added to the graph but never connected here; RenderStream and
            ' Render may use it while completing paths.
            hr = GraphBuilder.AddFilter(ColorSpaceConverterFilter, "Color Space Converter")
            DsError.ThrowExceptionForHR(hr)

            ' The device is looked up again by friendly name, giving a new filter instance
            ' separate from the one GetFilterCapabilities released.
            VideoDevice1 = FindCapDevice(FilterName)

            If VideoDevice1 Is Nothing Then
                System.Diagnostics.Debug.WriteLine("Unable to find device")
                MsgBox("Unable to lock on " & FilterName & "!")
                ' A missing device returns False after the helper filters were already added; they
                ' stay in the graph until closeinterfaces.
                Return False
            End If

            ' The pin that GetFilterCapabilities kept is released before it is replaced.
            If Not PinInput Is Nothing Then
                Marshal.ReleaseComObject(PinInput)
            End If
            ' Get the filter output pin 
            hr = CaptureGraphBuilder.FindPin(VideoDevice1, _
                                            DirectShowLib.PinDirection.Output, _
                                            DirectShowLib.PinCategory.Capture, _
                                            CLSID_MEdiaType_Video, _
                                            False, _
                                            0, _
                                            PinInput _
                                            )

            System.Diagnostics.Debug.WriteLine("Get the filter output pin : " & DsError.GetErrorText(hr))
            ' FindPin fills PinInput with the capture-category video output pin of this device
            ' instance.
            DsError.ThrowExceptionForHR(hr)
            If PinInput Is Nothing Then
                System.Windows.Forms.MessageBox.Show("Input pin cannot be created!")
                Return False
            End If

            ' Assigning the pin to an IAMStreamConfig field queries the interface. A pin without
            ' it throws InvalidCastException, which the outer catch reports.
            ConfigStreamCaps = PinInput

            Dim iCount As Integer
            Dim iSize As Integer
            iCount = 0
            iSize = 0
            ' Stops the build without an exception when the pin gives no stream configuration.
            If ConfigStreamCaps Is Nothing Then
                System.Windows.Forms.MessageBox.Show("unable to query the IAMStreamConfig interface of the pin!")
                Return False
            End If

            ' iCount is the number of formats and iSize the byte size of each caps structure; both
            ' are needed before any GetStreamCaps call.
            hr = ConfigStreamCaps.GetNumberOfCapabilities(iCount, iSize)
            System.Diagnostics.Debug.WriteLine("GetNumberOfCapabilities return an error : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            ' Each format is read into unmanaged memory and a media type. Only entries matching
            ' the selected width, height and subtype are applied, and each entry's memory is freed
            ' before the next. If several entries match, the last SetFormat wins.
            If (iSize = VIDEO_STREAM_CONFIG_CAPS) Then
                ' For each format type RGB24, YVU9, YUY2, etc... 
                For iFormat As Integer = 0 To iCount - 1
                    Dim vscc As New VideoStreamConfigCaps
                    ' The buffer is owned here and freed at the end of the pass; GetStreamCaps
                    ' writes the caps structure into it.
                    Dim ptrToVideoStreamConfigCaps As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(vscc))
                    Dim capsMediaType As DirectShowLib.AMMediaType = Nothing
                    Dim capsVideoInfoHeader As DirectShowLib.VideoInfoHeader = Nothing
                    ' The media type returned here is owned by this code and is freed with
                    ' FreeAMMediaType at the end of the pass.
                    hr = ConfigStreamCaps.GetStreamCaps(iFormat, capsMediaType, ptrToVideoStreamConfigCaps)
                    System.Diagnostics.Debug.WriteLine("GetNumberOfCapabilities return an error : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    System.Diagnostics.Debug.WriteLine(capsMediaType.subType.ToString())
                    ' The caps structure is copied into the managed object so its frame intervals
                    ' can be read.
                    Marshal.PtrToStructure(ptrToVideoStreamConfigCaps, vscc)

                    'copies a block of memory from an unmanaged to a managed object, and transforms the data to the new format
                    capsVideoInfoHeader = New VideoInfoHeader
                    ' The video header is copied out of the media type's format block, so the
                    ' match below can use its width and height.
                    Marshal.PtrToStructure(capsMediaType.formatPtr, capsVideoInfoHeader)

                    ' The maximum rate is 10,000,000 divided by the shortest frame interval in
                    ' 100-ns units, so 333,333 gives 30.0.
                    System.Diagnostics.Debug.WriteLine("Set Format: " & capsVideoInfoHeader.BmiHeader.Width.ToString() & "x" & capsVideoInfoHeader.BmiHeader.Height.ToString() & "@" & Math.Round(10000000 / vscc.MinFrameInterval, 2))
                    System.Diagnostics.Debug.WriteLine("Set Format size: " & capsVideoInfoHeader.BmiHeader.ImageSize.ToString())

                    If capsMediaType.subType = DirectShowLib.MediaSubType.RGB24 Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: RGB24")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.UYVY Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: UYVY")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.YUY2 Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: YUY2")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.YUYV Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: YUYV")
                    Else
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: " & capsMediaType.subType.ToString())
                    End If
                    ' A match needs the same frame size and the same subtype, compared as GUID
                    ' strings; frame rates are not part of the match.
                    If Not _SelectedCap Is Nothing AndAlso _SelectedCap.Height = capsVideoInfoHeader.BmiHeader.Height AndAlso _SelectedCap.Width = capsVideoInfoHeader.BmiHeader.Width AndAlso _SelectedCap.subType.ToString() = capsMediaType.subType.ToString() Then
                        ' Set the framerate, and video size 
                        capsVideoInfoHeader.AvgTimePerFrame = CLng(10000000 / _SelectedCap.AvgFrameRate)
                        ' The requested rate becomes a frame interval in 100-ns units: 30 fps
                        ' gives CLng(10,000,000 / 30) = 333,333. An AvgFrameRate of 0 makes the
                        ' quotient infinite, CLng then throws, and the build ends in the catch.
                        ' The edited header is written back into the media type's own format block
                        ' before SetFormat.
                        Marshal.StructureToPtr(capsVideoInfoHeader, capsMediaType.formatPtr, True)
                        hr = ConfigStreamCaps.SetFormat(capsMediaType)
                        System.Diagnostics.Debug.WriteLine("SetFormat return an error : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' The header is re-read from the applied media type and cached, so the
                        ' chosen format's dimensions are known in either output mode.
                        VideoInfoHeader = CType(Marshal.PtrToStructure(capsMediaType.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
                    End If
                    Marshal.DestroyStructure(ptrToVideoStreamConfigCaps, GetType(VideoStreamConfigCaps))
                    Marshal.FreeHGlobal(ptrToVideoStreamConfigCaps)
                    Marshal.DestroyStructure(capsMediaType.formatPtr, GetType(VideoInfoHeader))
                    DsUtils.FreeAMMediaType(capsMediaType)
                    ' Clearing the locals after FreeAMMediaType keeps the freed media type from
                    ' being used on the next pass.
                    capsMediaType = Nothing
                    capsVideoInfoHeader = Nothing
                    vscc = Nothing

                Next iFormat
            End If
            ' The log shows how many formats the pin offered and the caps size that decided
            ' whether they were read.
            System.Diagnostics.Debug.WriteLine("Count = " & iCount.ToString() & " Size = " & iSize.ToString())


            ' Add Capture filter to our graph. 
            hr = GraphBuilder.AddFilter(VideoDevice1, "Video Capture")
            System.Diagnostics.Debug.WriteLine("Add capture filter to our graph : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' PictureBox mode: the grabber type is set again, the renderer that fits the subtype
            ' is added, the pins are connected, and then the grabber's negotiated format is read
            ' and buffering is turned on for GrabAFrame and TakeAPicture.
            If _OutputType = WindowType.PictureBox Then

                'The following code create a picture 
                Dim myMediaTypeSample As New AMMediaType()
                ' Without a grabber the RGB24 restriction is skipped and the renderers receive the
                ' negotiated type directly.
                If Not sampGrabber Is Nothing Then
                    myMediaTypeSample.majorType = MediaType.Video
                    myMediaTypeSample.subType = MediaSubType.RGB24
                    myMediaTypeSample.formatType = FormatType.VideoInfo
                    hr = sampGrabber.SetMediaType(myMediaTypeSample)
                    System.Diagnostics.Debug.WriteLine("Create media type for sample grabber failed : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                ' NV12, YV12 and I420 go to the VMR-9 renderer and every other subtype goes to the
                ' other renderer; GetRenderStatistics makes the same split.
                If _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                    hr = GraphBuilder.AddFilter(RendererVMR9, "DirectDraw Renderer")
                    System.Diagnostics.Debug.WriteLine("AddFilter renderer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                Else
                    hr = GraphBuilder.AddFilter(Renderer, "Renderer")
                    System.Diagnostics.Debug.WriteLine("AddFilter renderer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If


                ' Analyzer path: the capture pin is connected directly to the analyzer's first
                ' input pin, and what follows depends on the subtype.
                If UseAnalyzerFilterValue AndAlso Not baseSYRILIAFlt Is Nothing Then
                    Dim InputPinIngenieAnalyzer As IPin = Nothing
                    hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                     DirectShowLib.PinDirection.Input, _
                                                     Nothing, _
                                                     Nothing, _
                                                     False, _
                                                     0, _
                                                     InputPinIngenieAnalyzer _
                                                     )
                    System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' Connect lets the graph insert converters if the two pins cannot agree on a
                    ' type directly.
                    hr = GraphBuilder.Connect(PinInput, InputPinIngenieAnalyzer)
                    System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    ' For YUY2 the analyzer's output is connected by hand to the decompressor's
                    ' input, and RenderStream completes the path from the decompressor to the
                    ' renderer.
                    If (_SelectedCap.subType = MediaSubType.YUY2) Then
                        Dim OutputPinIngenieAnalyzer As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                         DirectShowLib.PinDirection.Output, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         OutputPinIngenieAnalyzer _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        Dim InputPinAVIDecompressor As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(AVIDecompressorFilter, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinAVIDecompressor _
                                                         )

                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' After this connection the decompressor's output is still free, which is
                        ' what the next RenderStream starts from.
                        hr = GraphBuilder.Connect(OutputPinIngenieAnalyzer, InputPinAVIDecompressor)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        'Here we need the CaptureGraphBuilder2 to tell w/c preview pin to render
                        'Note the Preview pin is attached to Video Capture filter not to the Smart Tee Filter

                        hr = CaptureGraphBuilder.RenderStream(Nothing, DirectShowLib.MediaType.Video, AVIDecompressorFilter, Nothing, Renderer)
                    ElseIf _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                        ' For planar subtypes the analyzer output goes straight to the VMR-9
                        ' input, and Render is then called on the capture pin, whose downstream
                        ' path is already connected.
                        Dim OutputPinIngenieAnalyzer As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                         DirectShowLib.PinDirection.Output, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         OutputPinIngenieAnalyzer _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim InputPinRendererVMR9 As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(RendererVMR9, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinRendererVMR9 _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Connect(OutputPinIngenieAnalyzer, InputPinRendererVMR9)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' The result of Render is checked once after the branches, together with
                        ' the RenderStream results of the other branches.
                        hr = GraphBuilder.Render(PinInput)

                    Else
                        ' Any other subtype lets RenderStream build whatever chain is needed from
                        ' the analyzer to the renderer.
                        hr = CaptureGraphBuilder.RenderStream(Nothing, DirectShowLib.MediaType.Video, baseSYRILIAFlt, Nothing, Renderer)
                    End If
                    System.Diagnostics.Debug.WriteLine("Render the preview pin on the video capture filter : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                Else
                    ' Without the analyzer, planar subtypes connect the capture pin straight to
                    ' the VMR-9 input, while other subtypes let RenderStream build the
                    ' capture-category path from the device to the renderer.
                    If _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                        Dim InputPinRendererVMR9 As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(RendererVMR9, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinRendererVMR9 _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' A direct connection means no converter sits between the capture pin and
                        ' the VMR-9 renderer unless the graph inserts one to make the connection
                        ' work.
                        hr = GraphBuilder.Connect(PinInput, InputPinRendererVMR9)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        hr = GraphBuilder.Render(PinInput)
                    Else

                        'Here we need the CaptureGraphBuilder2 to tell w/c preview pin to render
                        'Note the Preview pin is attached to Video Capture filter not to the Smart Tee Filter
                        hr = CaptureGraphBuilder.RenderStream(PinCategory.Capture, DirectShowLib.MediaType.Video, VideoDevice1, Nothing, Renderer)

                    End If
                    System.Diagnostics.Debug.WriteLine("Render the preview pin on the video capture filter : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If

                ' The connected type shows which format the grabber actually accepted. Its header
                ' is cached for the frame methods, replacing the one cached by the format loop.
                If Not sampGrabber Is Nothing Then
                    myMediaTypeSample = New AMMediaType
                    hr = sampGrabber.GetConnectedMediaType(myMediaTypeSample)
                    System.Diagnostics.Debug.WriteLine("GetConnectedMediaType : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    ' A non-VideoInfo type or a missing format block only raises a message here;
                    ' the build goes on to read the header.
                    If myMediaTypeSample.formatType <> FormatType.VideoInfo Or myMediaTypeSample.formatPtr = IntPtr.Zero Then
                        MsgBox("Unknown Grabber Media Format")
                    End If
                    VideoInfoHeader = CType(Marshal.PtrToStructure(myMediaTypeSample.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
                    ' GetConnectedMediaType hands the format block to the caller, so it is freed
                    ' here and the pointer cleared once the header is copied.
                    Marshal.FreeCoTaskMem(myMediaTypeSample.formatPtr)
                    myMediaTypeSample.formatPtr = IntPtr.Zero

                    ' Buffering must be on for GetCurrentBuffer to have a sample to return.
                    hr = sampGrabber.SetBufferSamples(True)
                    System.Diagnostics.Debug.WriteLine("SetBufferSamples : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' One-shot off keeps the stream running after the first sample instead of
                    ' stopping the graph.
                    hr = sampGrabber.SetOneShot(False)
                    System.Diagnostics.Debug.WriteLine("SetOneShot : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' No callback is registered, so BufferCB and SampleCB are not called by this
                    ' setup.
                    hr = sampGrabber.SetCallback(Nothing, 0)
                    System.Diagnostics.Debug.WriteLine("SetCallback : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
            Else

                ' SeparatedWindow mode makes the same renderer choice and analyzer connections as
                ' PictureBox mode. It never reads the grabber's connected type, and its non-planar
                ' direct path routes through baseGrabFlt.
                Dim myMediaTypeSample As New AMMediaType()
                If Not sampGrabber Is Nothing Then
                    myMediaTypeSample.majorType = MediaType.Video
                    myMediaTypeSample.subType = MediaSubType.RGB24
                    myMediaTypeSample.formatType = FormatType.VideoInfo
                    hr = sampGrabber.SetMediaType(myMediaTypeSample)
                    System.Diagnostics.Debug.WriteLine("Create media type for sample grabber failed : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If
                If _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                    hr = GraphBuilder.AddFilter(RendererVMR9, "DirectDraw Renderer")
                    System.Diagnostics.Debug.WriteLine("AddFilter renderer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                Else
                    hr = GraphBuilder.AddFilter(Renderer, "Renderer")
                    System.Diagnostics.Debug.WriteLine("AddFilter renderer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                End If

                If UseAnalyzerFilterValue AndAlso Not baseSYRILIAFlt Is Nothing Then


                    Dim InputPinIngenieAnalyzer As IPin = Nothing
                    hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                     DirectShowLib.PinDirection.Input, _
                                                     Nothing, _
                                                     Nothing, _
                                                     False, _
                                                     0, _
                                                     InputPinIngenieAnalyzer _
                                                     )
                    System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' As in PictureBox mode, the capture pin feeds the analyzer's first input pin
                    ' directly.
                    hr = GraphBuilder.Connect(PinInput, InputPinIngenieAnalyzer)
                    System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    If (_SelectedCap.subType = MediaSubType.YUY2) Then
                        Dim OutputPinIngenieAnalyzer As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                         DirectShowLib.PinDirection.Output, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         OutputPinIngenieAnalyzer _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        Dim InputPinAVIDecompressor As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(AVIDecompressorFilter, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinAVIDecompressor _
                                                         )

                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Connect(OutputPinIngenieAnalyzer, InputPinAVIDecompressor)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        'Here we need the CaptureGraphBuilder2 to tell w/c preview pin to render
                        'Note the Preview pin is attached to Video Capture filter not to the Smart Tee Filter
                        hr = CaptureGraphBuilder.RenderStream(Nothing, DirectShowLib.MediaType.Video, AVIDecompressorFilter, Nothing, Renderer)
                    ElseIf _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                        Dim OutputPinIngenieAnalyzer As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(baseSYRILIAFlt, _
                                                         DirectShowLib.PinDirection.Output, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         OutputPinIngenieAnalyzer _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        Dim InputPinRendererVMR9 As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(RendererVMR9, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinRendererVMR9 _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Connect(OutputPinIngenieAnalyzer, InputPinRendererVMR9)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        ' The planar analyzer branch ends with Render on the capture pin here too;
                        ' its result is not checked in this mode.
                        hr = GraphBuilder.Render(PinInput)

                    Else
                        hr = CaptureGraphBuilder.RenderStream(Nothing, DirectShowLib.MediaType.Video, baseSYRILIAFlt, Nothing, Renderer)
                    End If
                Else
                    If _SelectedCap.subType = DirectShowLib.MediaSubType.NV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.YV12 Or _SelectedCap.subType = DirectShowLib.MediaSubType.I420 Then
                        Dim InputPinRendererVMR9 As IPin = Nothing
                        hr = CaptureGraphBuilder.FindPin(RendererVMR9, _
                                                         DirectShowLib.PinDirection.Input, _
                                                         Nothing, _
                                                         Nothing, _
                                                         False, _
                                                         0, _
                                                         InputPinRendererVMR9 _
                                                         )
                        System.Diagnostics.Debug.WriteLine("FindPin of Syrilia analyser to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                        hr = GraphBuilder.Connect(PinInput, InputPinRendererVMR9)
                        System.Diagnostics.Debug.WriteLine("Connect to Syrilia Analyzer to our graph : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)

                        ' The direct planar path ends with Render on the capture pin after the
                        ' explicit connection; this result is not checked either.
                        hr = GraphBuilder.Render(PinInput)
                    Else

                        'Here we need the CaptureGraphBuilder2 to tell w/c preview pin to render
                        'Note the Preview pin is attached to Video Capture filter not to the Smart Tee Filter
                        hr = CaptureGraphBuilder.RenderStream(PinCategory.Capture, DirectShowLib.MediaType.Video, VideoDevice1, baseGrabFlt, Renderer)
                        System.Diagnostics.Debug.WriteLine("Render the preview pin on the video capture filter : " & DsError.GetErrorText(hr))
                        DsError.ThrowExceptionForHR(hr)
                    End If
                End If
            End If


            'split windows.

            If Me._OutputType = WindowType.SeparatedWindow Then
                ' SeparatedWindow mode caches the pin's current format, so GetVideoResolution
                ' still has a header in this mode.
                Dim vscc As New VideoStreamConfigCaps
                Dim ptrToVideoStreamConfigCaps As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(vscc))
                Dim formatMediaType As DirectShowLib.AMMediaType = Nothing
                ' GetFormat returns the media type now set on the pin, which reflects a successful
                ' SetFormat from the loop above.
                hr = ConfigStreamCaps.GetFormat(formatMediaType)
                System.Diagnostics.Debug.WriteLine("GetNumberOfCapabilities return an error : " & DsError.GetErrorText(hr))
                DsError.ThrowExceptionForHR(hr)

                Marshal.PtrToStructure(ptrToVideoStreamConfigCaps, vscc)


                'copies a block of memory from an unmanaged to a managed object, and transforms the data to the new format
                ' Set the framerate, and video size 
                VideoInfoHeader = DirectCast(System.Runtime.InteropServices.Marshal.PtrToStructure(formatMediaType.formatPtr, GetType(DirectShowLib.VideoInfoHeader)), DirectShowLib.VideoInfoHeader)
                ' Both the caps buffer and the media type are released before leaving this block.
                Runtime.InteropServices.Marshal.DestroyStructure(ptrToVideoStreamConfigCaps, GetType(VideoStreamConfigCaps))
                Runtime.InteropServices.Marshal.FreeHGlobal(ptrToVideoStreamConfigCaps)
                Runtime.InteropServices.Marshal.DestroyStructure(formatMediaType.formatPtr, GetType(VideoInfoHeader))
                DsUtils.FreeAMMediaType(formatMediaType)
                formatMediaType = Nothing
                vscc = Nothing
            End If

            ' Now that the filter has been added to the graph and we have 
            ' rendered its stream, we can release this reference to the filter.
            'if we don't do this we are stuck with the sample grabber behaving badly !!!
            Marshal.ReleaseComObject(VideoDevice1)
            ' Listeners learn that the graph is ready only after every step succeeded; a failed
            ' build raises no True event.
            RaiseEvent OnGraphBuilded(Me, True)
            Return True
        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the pin's current media type and turns it into one capability. Returns Nothing unless
    ''' SourceFilter and PinInput are both set, and also after showing any error.
    ''' </summary>
    Public Function GetFormat() As VideoCapabilitiesDef
        Dim hr As Integer = 0
        Dim videoClassCapability As VideoCapabilitiesDef = Nothing
        Try
            ' Both fields must be set, so calling this before a capability scan returns Nothing.
            If SourceFilter Is Nothing OrElse PinInput Is Nothing Then
                System.Diagnostics.Debug.WriteLine("Unable to find device")
                Return Nothing
            End If

            ' Queries the pin for IAMStreamConfig; a pin without it throws into the catch.
            ConfigStreamCaps = PinInput

            Dim iCount As Integer = 0
            Dim iSize As Integer = 0

            If (ConfigStreamCaps Is Nothing) Then
                Return Nothing
            End If

            Dim capsMediaType As DirectShowLib.AMMediaType = Nothing
            ' GetFormat gives the format in use now, which may differ from every entry in the
            ' capability list.
            hr = ConfigStreamCaps.GetFormat(capsMediaType)
            System.Diagnostics.Debug.WriteLine("GetFormat return an error : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            'copies a block of memory from an unmanaged to a managed object, and transforms the data to the new format
            Dim capsVideoInfoHeader As DirectShowLib.VideoInfoHeader = Nothing
            capsVideoInfoHeader = New VideoInfoHeader
            ' The header is copied from the media type's format block before the capability is
            ' built from it.
            Marshal.PtrToStructure(capsMediaType.formatPtr, capsVideoInfoHeader)

            System.Diagnostics.Debug.WriteLine("Get Format: " & capsVideoInfoHeader.BmiHeader.Width.ToString() & "x" & capsVideoInfoHeader.BmiHeader.Height.ToString())
            System.Diagnostics.Debug.WriteLine("Get Format size: " & capsVideoInfoHeader.BmiHeader.ImageSize.ToString())

            'frames per second 
            videoClassCapability = New VideoCapabilitiesDef
            videoClassCapability.Height = capsVideoInfoHeader.BmiHeader.Height
            videoClassCapability.Width = capsVideoInfoHeader.BmiHeader.Width
            videoClassCapability.subType = capsMediaType.subType

            ' The average rate is 10,000,000 / AvgTimePerFrame rounded to two places, so 333,333
            ' gives 30.0; a non-positive interval gives 0.
            If capsVideoInfoHeader.AvgTimePerFrame > 0 Then
                videoClassCapability.AvgFrameRate = CType(Math.Round(10000000 / capsVideoInfoHeader.AvgTimePerFrame, 2), Single)
            Else
                videoClassCapability.AvgFrameRate = 0.0
            End If
            Return videoClassCapability
        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the named device, keeps its capture pin in PinInput and returns one capability per
    ''' listed format with positive width and height, in the order the pin lists them. Returns
    ''' Nothing when the device or pin is missing, the pin lacks IAMStreamConfig, the caps size is
    ''' not the video one, or no entry qualifies.
    ''' </summary>
    Public Function GetFilterCapabilities(ByVal FilterName As String) As VideoCapabilitiesDef()
        Dim hr As Integer = 0
        Dim VideoDevice1 As DirectShowLib.IBaseFilter = Nothing
        Dim VideoClass As VideoCapabilitiesDef() = Nothing
        Dim JVideoClass As Integer = 0
        Try
            ' FindCapDevice makes a new filter instance on each call; this one is released in
            ' Finally.
            VideoDevice1 = FindCapDevice(FilterName)

            If VideoDevice1 Is Nothing Then
                System.Diagnostics.Debug.WriteLine("Unable to find device")
                Return Nothing
            End If

            ' Get the filter output pin 

            'Workaround For Vista :
            hr = CaptureGraphBuilder.FindPin(VideoDevice1, _
                                            DirectShowLib.PinDirection.Output, _
                                            DirectShowLib.PinCategory.Capture, _
                                            CLSID_MEdiaType_Video, _
                                            False, _
                                            0, _
                                            PinInput _
                                            )

            System.Diagnostics.Debug.WriteLine("Get the filter output pin : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' FindPin needs CaptureGraphBuilder from GetInterfaces; a capture pin that cannot be
            ' found ends the method with Nothing.
            If PinInput Is Nothing Then
                Return Nothing
            End If
            Try
                ' The cast queries the pin for IAMStreamConfig. A pin without it only logs,
                ' ConfigStreamCaps keeps its earlier value, and the test below returns Nothing
                ' when that value is Nothing.
                ConfigStreamCaps = PinInput
            Catch e As Exception
                System.Diagnostics.Debug.WriteLine("ooops the inferface IAMStreamconfig")
            End Try
            If (ConfigStreamCaps Is Nothing) Then
                Return Nothing
            End If

            Dim iCount As Integer = 0
            Dim iSize As Integer = 0
            If (ConfigStreamCaps Is Nothing) Then
                Return Nothing
            End If

            ' The count and size decide whether the loop runs at all: a size other than 128 skips
            ' every entry and the method returns Nothing.
            hr = ConfigStreamCaps.GetNumberOfCapabilities(iCount, iSize)
            System.Diagnostics.Debug.WriteLine("GetNumberOfCapabilities return an error : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            If (iSize = VIDEO_STREAM_CONFIG_CAPS) Then
                ' For each format type RGB24, YVU9, YUY2, etc... 
                For iFormat As Integer = 0 To iCount - 1
                    Dim vscc As New VideoStreamConfigCaps
                    Dim ptrToVideoStreamConfigCaps As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(vscc))
                    Dim capsMediaType As DirectShowLib.AMMediaType = Nothing
                    Dim capsVideoInfoHeader As DirectShowLib.VideoInfoHeader = Nothing
                    ' Each GetStreamCaps call hands back a media type and fills the caps buffer;
                    ' both are released at the end of the pass.
                    hr = ConfigStreamCaps.GetStreamCaps(iFormat, capsMediaType, ptrToVideoStreamConfigCaps)
                    System.Diagnostics.Debug.WriteLine("GetNumberOfCapabilities return an error : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    System.Diagnostics.Debug.WriteLine(capsMediaType.subType.ToString())
                    Marshal.PtrToStructure(ptrToVideoStreamConfigCaps, vscc)

                    'copies a block of memory from an unmanaged to a managed object, and transforms the data to the new format
                    capsVideoInfoHeader = New VideoInfoHeader
                    Marshal.PtrToStructure(capsMediaType.formatPtr, capsVideoInfoHeader)
                    If vscc.MinFrameInterval > 0 Then
                        System.Diagnostics.Debug.WriteLine("Set Format: " & capsVideoInfoHeader.BmiHeader.Width.ToString() & "x" & capsVideoInfoHeader.BmiHeader.Height.ToString() & "@" & Math.Round(10000000 / vscc.MinFrameInterval, 2))
                    Else
                        System.Diagnostics.Debug.WriteLine("Set Format: " & capsVideoInfoHeader.BmiHeader.Width.ToString() & "x" & capsVideoInfoHeader.BmiHeader.Height.ToString())
                    End If

                    System.Diagnostics.Debug.WriteLine("Set Format size: " & capsVideoInfoHeader.BmiHeader.ImageSize.ToString())
                    If capsMediaType.subType = DirectShowLib.MediaSubType.RGB24 Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: RGB24")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.UYVY Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: UYVY")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.YUY2 Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: YUY2")
                    ElseIf capsMediaType.subType = DirectShowLib.MediaSubType.YUYV Then
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: YUYV")
                    Else
                        System.Diagnostics.Debug.WriteLine("Set Format media subtype: " & capsMediaType.subType.ToString())
                    End If

                    ' Entries with a zero or negative size are skipped, so JVideoClass counts only
                    ' kept entries and ReDim Preserve grows the array by one for each.
                    If capsVideoInfoHeader.BmiHeader.Height > 0 AndAlso capsVideoInfoHeader.BmiHeader.Width > 0 Then

                        ReDim Preserve VideoClass(JVideoClass)
                        VideoClass(JVideoClass) = New VideoCapabilitiesDef
                        VideoClass(JVideoClass).Height = capsVideoInfoHeader.BmiHeader.Height
                        VideoClass(JVideoClass).Width = capsVideoInfoHeader.BmiHeader.Width
                        VideoClass(JVideoClass).subType = capsMediaType.subType
                        If vscc.MinFrameInterval > 0 Then
                            ' Rates come from 100-ns intervals: a MinFrameInterval of 333,333
                            ' gives a MaxFrameRate of 30.0, and a MaxFrameInterval of 10,000,000
                            ' gives a MinFrameRate of 1.0. A non-positive interval gives 0.
                            VideoClass(JVideoClass).MaxFrameRate = CType(Math.Round(10000000 / vscc.MinFrameInterval, 2), Single)
                        Else
                            VideoClass(JVideoClass).MaxFrameRate = 0.0
                        End If
                        If vscc.MaxFrameInterval > 0 Then
                            VideoClass(JVideoClass).MinFrameRate = CType(Math.Round(10000000 / vscc.MaxFrameInterval, 2), Single)
                        Else
                            VideoClass(JVideoClass).MinFrameRate = 0.0
                        End If
                        If capsVideoInfoHeader.AvgTimePerFrame > 0 Then
                            VideoClass(JVideoClass).AvgFrameRate = CType(Math.Round(10000000 / capsVideoInfoHeader.AvgTimePerFrame, 2), Single)
                        Else
                            VideoClass(JVideoClass).AvgFrameRate = 0.0
                        End If

                        JVideoClass = JVideoClass + 1
                    End If
                    ' All unmanaged memory for this entry is released before the next
                    ' GetStreamCaps, whether or not the entry was kept.
                    Marshal.DestroyStructure(ptrToVideoStreamConfigCaps, GetType(VideoStreamConfigCaps))
                    Marshal.FreeHGlobal(ptrToVideoStreamConfigCaps)
                    Marshal.DestroyStructure(capsMediaType.formatPtr, GetType(VideoInfoHeader))
                    DsUtils.FreeAMMediaType(capsMediaType)
                    capsMediaType = Nothing
                    capsVideoInfoHeader = Nothing
                    vscc = Nothing

                Next iFormat
            End If
            System.Diagnostics.Debug.WriteLine("Count = " & iCount.ToString() & " Size = " & iSize.ToString())

            ' VideoClass is still Nothing when no entry qualified, which callers treat as no list.
            Return VideoClass

        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return Nothing
        Finally
            ' Only the capture pin is kept, in PinInput; the device reference is released.
            If Not VideoDevice1 Is Nothing Then
                Marshal.ReleaseComObject(VideoDevice1)
            End If
        End Try

    End Function
    ''' <summary>
    ''' Shared probe used by ListVideoCaptureDevice. It finds the device by name, asks a private
    ''' capture graph builder for the capture video pin, and checks that the pin exposes
    ''' IAMStreamConfig. No graph is built, every object made here is released in Finally, and any
    ''' failure yields False.
    ''' </summary>
    Public Shared Function TestFilterSupportIAMStreamConfig(ByVal FilterName As String) As Boolean
        Dim VideoDevice1 As DirectShowLib.IBaseFilter = Nothing
        Dim CaptureGraphBuilder1 As DirectShowLib.ICaptureGraphBuilder2 = Nothing
        Dim hr As Integer = 0
        Dim outputVideoPin As DirectShowLib.IPin = Nothing
        Dim ConfigStreamCaps1 As DirectShowLib.IAMStreamConfig = Nothing

        Try
            ' The device is found by friendly name, so the probe tests the first device with that
            ' name.
            VideoDevice1 = FindCapDevice(FilterName)

            If VideoDevice1 Is Nothing Then
                Return False
            End If

            ' A private builder keeps the probe independent of any graph this instance holds.
            CaptureGraphBuilder1 = New CaptureGraphBuilder2

            ' Get the filter output pin 
            hr = CaptureGraphBuilder1.FindPin(VideoDevice1, _
                                            DirectShowLib.PinDirection.Output, _
                                            DirectShowLib.PinCategory.Capture, _
                                            CLSID_MEdiaType_Video, _
                                            False, _
                                            0, _
                                            outputVideoPin _
                                            )

            System.Diagnostics.Debug.WriteLine("Get the filter output pin : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            If outputVideoPin Is Nothing Then
                Return False
            End If

            Try
                ' The interface cast throws when the pin lacks IAMStreamConfig, which is exactly
                ' the False case this probe detects.
                ConfigStreamCaps1 = outputVideoPin
            Catch e As Exception
                System.Diagnostics.Debug.WriteLine("ooops the inferface IAMStreamconfig")
                Return False
            End Try
            If (ConfigStreamCaps1 Is Nothing) Then
                Return False
            End If
            Return True
        Catch e As Exception

            Return False
        Finally
            ' Finally runs on every exit path, including the early Return False, so nothing made
            ' here outlives the call.
            If Not (CaptureGraphBuilder1 Is Nothing) Then
                Marshal.ReleaseComObject(CaptureGraphBuilder1)
                CaptureGraphBuilder1 = Nothing
            End If
            If Not (outputVideoPin Is Nothing) Then
                Marshal.ReleaseComObject(outputVideoPin)
                outputVideoPin = Nothing
            End If
            If Not ConfigStreamCaps1 Is Nothing Then
                Marshal.ReleaseComObject(ConfigStreamCaps1)
                ConfigStreamCaps1 = Nothing
            End If
            If Not VideoDevice1 Is Nothing Then
                Marshal.ReleaseComObject(VideoDevice1)
                VideoDevice1 = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Get the VideoInfoHeader of the Syrilia Analyzer
    ''' </summary>
    ''' <param name="PixelFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSyriliaAnalyzerResolution(ByRef PixelFormat As VideoFormat) As Boolean
        ' Asks the analyzer filter for its frame rate and frame size. Returns False with zeros
        ' when the analyzer is absent or either call does not return S_OK.
        Dim hr As HRESULT = HRESULT.S_FALSE
        Try
            Dim FrameRate As Long = 0

            PixelFormat.FrameRate = 0
            PixelFormat.Height = 0
            PixelFormat.Width = 0
            If Not SyriliaAnalyzer Is Nothing Then
                hr = SyriliaAnalyzer.GetFrameRate(FrameRate)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                ' The rate arrives in hundredths of a frame per second, so 2997 becomes 29.97. A
                ' reading of 800,000 or more is passed on as -1 instead of a rate.
                If FrameRate >= 800000 Then
                    PixelFormat.FrameRate = -1
                Else
                    PixelFormat.FrameRate = CType(FrameRate / 100, Single)
                End If
                ' The analyzer writes width and height directly into the caller's structure; on
                ' failure they may already hold partial values.
                hr = SyriliaAnalyzer.GetFormat(PixelFormat.Width, PixelFormat.Height)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the analyzer's start and stop presentation time stamps. Both stay 0 and False is
    ''' returned if the analyzer is absent or the start call fails; a failing stop call leaves the
    ''' start value set.
    ''' </summary>
    Public Function GetSyriliaAnalyzerPTS(ByRef PTSStart As Long, ByRef PTSEnd As Long) As Boolean

        Dim hr As HRESULT = HRESULT.S_FALSE
        Try
            PTSStart = 0
            PTSEnd = 0
            If Not SyriliaAnalyzer Is Nothing Then
                hr = SyriliaAnalyzer.GetPresentationTimeStampStart(PTSStart)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                hr = SyriliaAnalyzer.GetPresentationTimeStampStop(PTSEnd)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The analyzer reports the mode as a byte and any nonzero value means enabled. Enabled stays
    ''' False on every failure path.
    ''' </summary>
    Public Function getSyriliaAnalyzerPTSRegenerationMode(ByRef Enabled As Boolean) As Boolean
        Dim hr As HRESULT = HRESULT.S_FALSE
        Dim PTSRegenerationMode As Byte = 0
        Try
            Enabled = False
            If Not SyriliaAnalyzer Is Nothing Then
                hr = SyriliaAnalyzer.GetPTSRegenerationMode(PTSRegenerationMode)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                If PTSRegenerationMode <> 0 Then
                    Enabled = True
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True is sent as 1 and False as 0. Returns False when no analyzer is loaded, without changing
    ''' anything.
    ''' </summary>
    Public Function SetSyriliaAnalyzerPTSRegenerationMode(ByVal Enabled As Boolean) As Boolean
        Dim hr As HRESULT = HRESULT.S_FALSE
        Dim PTSRegenerationMode As Byte = 0
        Try
            If Enabled Then
                PTSRegenerationMode = 1
            End If
            If Not SyriliaAnalyzer Is Nothing Then
                hr = SyriliaAnalyzer.SetPTSRegenerationMode(PTSRegenerationMode)
                If hr <> HRESULT.S_OK Then
                    Return False
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get the videoInfoHeader of the filter
    ''' </summary>
    ''' <param name="PixelFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetVideoResolution(ByRef PixelFormat As VideoFormat) As Boolean
        ' Reads the header cached during the build, so 10,000,000 / 333,333 gives about 30.00003
        ' fps. Before a build the header is Nothing, the access throws, and the result is False
        ' with zeros.
        Dim hr As HRESULT = HRESULT.S_FALSE


        Try
            PixelFormat.FrameRate = 0
            PixelFormat.Height = 0
            PixelFormat.Width = 0

            If VideoInfoHeader.AvgTimePerFrame > 0 Then
                PixelFormat.FrameRate = 10000000.0F / VideoInfoHeader.AvgTimePerFrame
            End If
            PixelFormat.Height = VideoInfoHeader.BmiHeader.Height
            PixelFormat.Width = VideoInfoHeader.BmiHeader.Width

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the recording graph on the separate FilterGraph object. The device's capture output
    ''' is rendered straight into an ASF writer for FileName, with no preview renderer.
    ''' GetInterfaces runs again, so the build starts from new graph objects, and
    ''' MediaControlRecorder is left ready for Record.
    ''' </summary>
    Public Function BuildRecorderGraph(ByVal FilterName As String, ByVal FileName As String) As Boolean
        Dim hr As Integer = 0
        Dim VideoDevice1 As DirectShowLib.IBaseFilter = Nothing
        Dim AsFWriter As DirectShowLib.IBaseFilter = Nothing
        Try
            ' Get the Graphbuilder object
            GetInterfaces()
            _VideoCapabilities = Nothing
            _VideoCapabilities = GetFilterCapabilities(FilterName)
            If (_SelectedCap Is Nothing) Then
                _SelectedCap = GetFormat()
            End If
            If _SelectedCap Is Nothing AndAlso Not _VideoCapabilities Is Nothing AndAlso _VideoCapabilities.Length > 0 Then
                _SelectedCap = _VideoCapabilities(0)
            End If
            'add to rot
            rot = New DsROTEntry(FilterGraph)

            ' Link the CaptureGraphBuilder to the filter graph 
            hr = CaptureGraphBuilder.SetFiltergraph(FilterGraph)

            ' The capture graph builder is attached to the recorder graph, so every RenderStream
            ' below wires filters into FilterGraph, not GraphBuilder.
            System.Diagnostics.Debug.WriteLine("Attach the filter graph to the capture graph : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)

            VideoDevice1 = FindCapDevice(FilterName)

            ' The device filter is added under the same name as in the preview build, but to the
            ' recorder graph.
            hr = FilterGraph.AddFilter(VideoDevice1, "Video Capture")

            System.Diagnostics.Debug.WriteLine("Add capture filter to our graph : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' Add an AsF file output filter
            AsFWriter = ConfigAsf(CaptureGraphBuilder, FileName)

            ' Render the Stream 'start
            hr = CaptureGraphBuilder.RenderStream(Nothing, Nothing, VideoDevice1, Nothing, AsFWriter)
            ' With no category or media type given, RenderStream picks a suitable output pin of
            ' the device and connects it through to the writer.
            System.Diagnostics.Debug.WriteLine("RenderStream : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            ' Casting the graph queries its IMediaControl, which Record uses to run and stop the
            ' recording.
            MediaControlRecorder = FilterGraph
            ' Now that the filter has been added to the graph and we have 
            ' rendered its stream, we can release this reference to the filter.
            Return True
        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return False
        Finally

            ' The graph holds its own references to the device and the writer, so the local ones
            ' are released on every exit.
            If Not VideoDevice1 Is Nothing Then
                Marshal.ReleaseComObject(VideoDevice1)
            End If
            If Not AsFWriter Is Nothing Then
                Marshal.ReleaseComObject(AsFWriter)
            End If
        End Try
    End Function

    ' Configure ASF Writer Output
    Private Function ConfigAsf(ByVal capGraph As DirectShowLib.ICaptureGraphBuilder2, ByVal szOutputFileName As String) As DirectShowLib.IBaseFilter
        ' SetOutputFileName creates the ASF writer for the file, adds it to the graph the builder
        ' is attached to, and returns the writer with its file sink. The writer is then configured
        ' from a fixed profile GUID; on failure the error is shown and rethrown.
        Dim hr As Integer = 0
        Dim writerSink As DirectShowLib.IFileSinkFilter = Nothing
        Dim asfilter As DirectShowLib.IBaseFilter = Nothing
        hr = 0
        Try
            ' Configure output file
            ' Create the Asf Writer Filter
            hr = capGraph.SetOutputFileName(DirectShowLib.MediaSubType.Asf, szOutputFileName, asfilter, writerSink)
            System.Diagnostics.Debug.WriteLine("SetOutputFileName : " & DsError.GetErrorText(hr))

            Marshal.ThrowExceptionForHR(hr)
            ' The writer is queried for IConfigAsfWriter; a writer without it throws, which leads
            ' to the rethrow.
            Dim writerConfig As DirectShowLib.IConfigAsfWriter = CType(asfilter, DirectShowLib.IConfigAsfWriter)

            ' Set profile
            Dim guidProfile As New Guid(1848273237UI, 33247, 18755, 186, 80, 104, 169, 134, 167, 8, 246)
            hr = writerConfig.ConfigureFilterUsingProfileGuid(guidProfile)
            System.Diagnostics.Debug.WriteLine("ConfigureFilterUsingProfileGuid : " & DsError.GetErrorText(hr))

            Marshal.ThrowExceptionForHR(hr)

        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            ' A writer that could not be configured is not handed on; the recorder build fails.
            Throw
        Finally
            ' Only the writer filter is handed back; the sink interface is not needed after the
            ' file name is set.
            Marshal.ReleaseComObject(writerSink)
        End Try
        Return asfilter
    End Function

    Public Sub Play(ByVal play As Boolean)
        Dim hr As Integer = 0
        Try
            ' Starting wires the video window to its owner and re-registers the preview graph in
            ' the Running Object Table before running. Stopping calls Stop only when the state is
            ' not already Stopped. Errors are shown in a message box and the state is left
            ' unchanged.
            If (play) Then
                If (CurrentState <> PlayState.Running) Then
                    ' Make the video window visible, now that it's on the screen.
                    'that also sets the parent of the window 
                    SetupVideoWindow()
                    ' Any earlier table entry, including the recorder's, is disposed first, so
                    ' only the preview graph stays registered.
                    If Not rot Is Nothing Then
                        rot.Dispose()
                        rot = Nothing
                    End If
                    rot = New DsROTEntry(GraphBuilder)

                    Dim bSuccessfullyRun As Boolean = False
                    Dim attempts As Integer = 10
                    ' Run is tried up to 10 times, and each failure is only logged before the next
                    ' try. When the last try fails too, its error is shown and the state stays.
                    Do
                        Try
                            ' Start previewing video data
                            hr = MediaControl.Run()
                            System.Diagnostics.Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                            DsError.ThrowExceptionForHR(hr)
                            bSuccessfullyRun = True
                        Catch e As Exception
                            System.Diagnostics.Debug.WriteLine("Start capturing video data exception: " & e.Message)
                            bSuccessfullyRun = False
                        End Try
                        attempts = attempts - 1
                    Loop While ((attempts > 0) AndAlso (Not bSuccessfullyRun))
                    ' Only negative HRESULTs throw, so a Run that returns S_FALSE while the graph
                    ' is still changing state counts as success.
                    DsError.ThrowExceptionForHR(hr)

                    ' Remember current state
                    CurrentState = PlayState.Running
                    System.Diagnostics.Debug.WriteLine("The currentstate : " & CurrentState.ToString())
                End If
            Else ' stop the preview
                ' Stop is skipped when the state is already Stopped, so repeated stop requests do
                ' nothing.
                If (CurrentState <> PlayState.Stopped) Then
                    ' Stop the flow '
                    hr = MediaControl.Stop()

                    System.Diagnostics.Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' Remember current state
                    CurrentState = PlayState.Stopped
                    System.Diagnostics.Debug.WriteLine("The currentstate : " & CurrentState.ToString())
                End If
            End If
        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
        End Try
    End Sub

    Public Sub Record(ByVal play As Boolean)
        Dim hr As Integer = 0
        Try
            If (play) Then
                ' Record and Play share one state, so the preview state changes when a recording
                ' starts or stops. Starting looks at the recorder graph's own state, so a running
                ' preview does not keep the recording from starting.
                Dim RecorderState As Integer
                ' A timeout of 0 reads the state without waiting. The value can be compared with
                ' PlayState.Running because both use 2 for running.
                MediaControlRecorder.GetState(0, RecorderState)
                If (RecorderState <> PlayState.Running) Then

                    ' Start recording video data'
                    hr = MediaControlRecorder.Run()
                    System.Diagnostics.Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)

                    ' Remember current state
                    CurrentState = PlayState.Running
                    System.Diagnostics.Debug.WriteLine("The currentstate : " & CurrentState.ToString())
                End If
            Else ' stop the preview
                ' Stopping checks the shared state, not the recorder's own state, so it stops the
                ' recorder whenever preview or recording last left a non-stopped state.
                If (CurrentState <> PlayState.Stopped) Then
                    ' Stop the flow '
                    hr = MediaControlRecorder.Stop()

                    System.Diagnostics.Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    ' Remember current state
                    CurrentState = PlayState.Stopped
                    System.Diagnostics.Debug.WriteLine("The currentstate : " & CurrentState.ToString())
                End If
            End If
        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
        End Try
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns a 2 x N array with names in row 0 and CLSID values in row 1, one column per device
    ''' whose capture pin supports IAMStreamConfig, or Nothing when none qualify. Devices are
    ''' columns because ReDim Preserve can only grow the last dimension.
    ''' </summary>
    Public Shared Function ListVideoCaptureDevice() As String(,)
        Try
            Dim deviceList(,) As String = Nothing
            Dim j As Integer = 0
            ' Lists every device in the video input category; the IAMStreamConfig probe below
            ' filters them.
            Dim keysDevice() As DsDevice = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)

            If keysDevice IsNot Nothing Then

                For Each d As DsDevice In keysDevice
                    If Not d Is Nothing Then
                        ' The probe looks devices up by friendly name, so two devices that share a
                        ' name both test the first one.
                        If TestFilterSupportIAMStreamConfig(d.Name) = True Then
                            ' The first column needs a plain ReDim because the array starts as
                            ' Nothing; later columns keep earlier entries with Preserve.
                            If j = 0 Then
                                ReDim deviceList(1, 0)
                            Else
                                ReDim Preserve deviceList(1, j)
                            End If
                            deviceList(0, j) = d.Name
                            deviceList(1, j) = d.GetPropBagValue("CLSID")
                            j = j + 1
                        End If
                    End If
                Next
            End If
            ' Nothing means the category was empty or no device passed the probe.
            Return deviceList
        Catch e As Exception

            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when the analyzer filter object exists, meaning GetInterfaces created it. It does not
    ''' check that the filter is connected or streaming.
    ''' </summary>
    Public Function isSyriliaAnalyserWorking() As Boolean
        Try
            If Not baseSYRILIAFlt Is Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every state change in Play, Record, ChangePreviewState and the teardown methods goes through
    ''' this setter, so listeners hear only about real changes.
    ''' </summary>
    Private Property CurrentState() As PlayState
        Get
            Return _CurrentState
        End Get
        Set(ByVal Value As PlayState)
            ' The event fires before the field changes, so a handler that reads State still sees
            ' the old value.
            If Value <> _CurrentState Then
                RaiseEvent OnGraphStateChanged(Me, Value)
            End If
            _CurrentState = Value
        End Set
    End Property

    Public ReadOnly Property State() As PlayState
        Get
            Return _CurrentState
        End Get
    End Property
    Public ReadOnly Property VideoCapabilities() As VideoCapabilitiesDef()
        Get
            Return _VideoCapabilities
        End Get
    End Property

    ''' <summary>
    ''' Set this before building to choose the format CaptureVideo applies. The build keeps a
    ''' non-Nothing value and fills it only when it is Nothing.
    ''' </summary>
    Public Property SelectedCap() As VideoCapabilitiesDef
        Get
            Return _SelectedCap
        End Get
        Set(ByVal value As VideoCapabilitiesDef)
            _SelectedCap = value
        End Set
    End Property

    ''' <summary>
    ''' Read by GetInterfaces and CaptureVideo, so a change takes effect at the next build.
    ''' </summary>
    Public Property UseAnalyzerFilter() As Boolean
        Get
            Return UseAnalyzerFilterValue
        End Get
        Set(ByVal value As Boolean)
            UseAnalyzerFilterValue = value
        End Set
    End Property

    Public ReadOnly Property FilterName() As String
        Get
            Return _FilterName
        End Get
    End Property

    ''' <summary>
    ''' return the GUID of the Filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SourceFilterCLSID() As Guid
        Get
            Return CLSID
        End Get
    End Property

    Public ReadOnly Property isGraphBuilded() As Boolean
        Get

            ' True only when every preview graph interface exists and FilterName is not empty; in
            ' VB a Nothing string compares equal to an empty string.
            If GraphBuilder Is Nothing OrElse CaptureGraphBuilder Is Nothing OrElse VideoWindow Is Nothing OrElse MediaControl Is Nothing OrElse MediaEventEx Is Nothing OrElse FilterName = "" Then

                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property isGraphRunning() As Boolean
        Get
            If _CurrentState = DSVideoGraph.PlayState.Running Then

                Return True
            End If
            Return False

        End Get
    End Property
    Public Property CapturePictureBox() As PictureBox
        Get
            Return _CapturePictureBox
        End Get
        Set(ByVal Value As PictureBox)
            _CapturePictureBox = Value
        End Set
    End Property


    ''' <summary>
    ''' Read by GetInterfaces, CaptureVideo, SetupVideoWindow and the frame methods. A change after
    ''' a build leaves the existing graph as it was built.
    ''' </summary>
    Public Property OutputType() As WindowType
        Get
            Return _OutputType
        End Get
        Set(ByVal value As WindowType)
            _OutputType = value

        End Set
    End Property


#End Region

#Region " Support's function "
    ''' <summary>
    ''' Creates new graph objects and the optional filters each build needs, then points graph
    ''' notifications at the output window. Optional filters are created from their CLSIDs, and a
    ''' failure only logs and leaves that field as it was, so later steps test for Nothing.
    ''' </summary>
    Protected Sub GetInterfaces()
        ' Get the graphbuilder object
        Dim hr As Integer = 0
        ' The preview graph and the recorder graph made below are two separate FilterGraph
        ' instances.
        GraphBuilder = New FilterGraph
        CaptureGraphBuilder = New CaptureGraphBuilder2
        MediaControl = CType(GraphBuilder, IMediaControl)
        VideoWindow = CType(GraphBuilder, IVideoWindow)
        MediaEventEx = CType(GraphBuilder, IMediaEventEx)
        ' FilterGraph is a second, independent graph used only by BuildRecorderGraph.
        FilterGraph = New FilterGraph

        ' The analyzer is created only when the property is set; otherwise both analyzer fields
        ' are cleared, so no later step uses an old one.
        If UseAnalyzerFilterValue Then
            ' Getting an not retrieving an instance of the filter  
            Dim TSyriliaAnalyzer As Type = Nothing
            Dim SyriliaAnaLyzerfltObj As Object = Nothing
            Try
                ' A CLSID that is not registered makes this call or CreateInstance throw, which
                ' the catch only logs.
                TSyriliaAnalyzer = Type.GetTypeFromCLSID(CLSID_SYRILIAFilterAnalyzer)
                SyriliaAnaLyzerfltObj = Activator.CreateInstance(TSyriliaAnalyzer)
                SyriliaAnalyzer = DirectCast(SyriliaAnaLyzerfltObj, ISourcePropertiesSyrilia)
                baseSYRILIAFlt = SyriliaAnalyzer
            Catch e As Exception
                System.Diagnostics.Debug.WriteLine("Does not find SYRILIA Analyzer!")
            End Try
        Else
            SyriliaAnalyzer = Nothing
            baseSYRILIAFlt = Nothing
        End If

        'Getting an not retrieving an instance of the filter
        Dim TAVIDecompressor As Type = Nothing
        Dim AVIDecompressorfltObj As Object = Nothing
        Try
            ' The decompressor made here is the one CaptureVideo adds when the field is not
            ' Nothing.
            TAVIDecompressor = Type.GetTypeFromCLSID(CLSID_AVIDec)
            AVIDecompressorfltObj = Activator.CreateInstance(TAVIDecompressor)
            AViDecFlt = DirectCast(AVIDecompressorfltObj, IBaseFilter)
        Catch e As Exception
            System.Diagnostics.Debug.WriteLine("Does not find AVI Decompressor!")
        End Try

        'old renderer (it can work with some cameras using weird color space conversion) 
        Dim TVideoRenderer As Type = Nothing
        Dim AVideoRendererfltObj As Object = Nothing
        Try
            TVideoRenderer = Type.GetTypeFromCLSID(CLSID_Renderer)
            AVideoRendererfltObj = Activator.CreateInstance(TVideoRenderer)
            ' The renderer object is held through two interfaces, IQualProp for statistics and
            ' IBaseFilter for the graph; the VMR-9 renderer below is held the same way.
            RendererIQualProp = DirectCast(AVideoRendererfltObj, IQualProp)
            Renderer = DirectCast(AVideoRendererfltObj, IBaseFilter)
        Catch e As Exception
            System.Diagnostics.Debug.WriteLine("Does not find the old video renderer!")
        End Try

        'new renderer YV12=>RGB24 and NV12=>RGB24 using shader 3.0 
        Dim TVideoRendererVMR9 As Type = Nothing
        Dim AVideoRendererVMR9fltObj As Object = Nothing
        Try
            TVideoRendererVMR9 = Type.GetTypeFromCLSID(CLSID_RendererVMR9)
            AVideoRendererVMR9fltObj = Activator.CreateInstance(TVideoRendererVMR9)
            RendererIQualPropVMR9 = DirectCast(AVideoRendererVMR9fltObj, IQualProp)
            RendererVMR9 = DirectCast(AVideoRendererVMR9fltObj, IBaseFilter)
        Catch e As Exception
            System.Diagnostics.Debug.WriteLine("Does not find the VMR-9 renderer!")
        End Try

        ' Graph events are posted as WM_GRAPHNOTIFY to the picture box or owner window, and that
        ' window must pass them to Notify. In PictureBox mode a Nothing CapturePictureBox throws
        ' here, and the build stops.
        If _OutputType = WindowType.PictureBox Then
            hr = MediaEventEx.SetNotifyWindow(_CapturePictureBox.Handle, WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
            System.Diagnostics.Debug.WriteLine("I started Sub Get interfaces , the result is : " & DsError.GetErrorText(hr))
        ElseIf _OutputType = WindowType.SeparatedWindow Then
            ' SeparatedWindow mode uses the handle from the constructor; a zero handle gives
            ' notifications no target window.
            hr = MediaEventEx.SetNotifyWindow(Handle, WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)

            System.Diagnostics.Debug.WriteLine("I started Sub Get interfaces , the result is : " & DsError.GetErrorText(hr))
        End If
    End Sub

    ''' <summary>
    ''' Walks the video input device category one moniker at a time, reads each FriendlyName and
    ''' binds the first exact match to an IBaseFilter. Returns Nothing when no name matches or a
    ''' bind fails, and also after showing any error. Each call creates a new filter instance that
    ''' the caller must release.
    ''' </summary>
    Public Shared Function FindCapDevice(ByVal FilterName As String) As DirectShowLib.IBaseFilter
        Try

            System.Diagnostics.Debug.WriteLine("Start the Sub FindCaptureDevice")
            Dim hr As Integer = 0

#Region " Enumerating the devices "
            ' Create the System Device Enumerator.
            ' Retrieve the proper KSCATEGORY Guid from DirectShow.Net so the filter will be place in the correct device list( All software : DMO , VCM ... , VC: Video Compressor, VI: Video Input , VCAP : Video Capture 2.0)
            ' This was to ensure that the we will be able to find it's rendering pin.
            Dim VideoCaptureFilterDeviceEnum As IEnumMoniker = Nothing
            Dim mArray(0) As IMoniker
            Dim device As Object = Nothing
            Dim SystemDeviceEnum As DirectShowLib.ICreateDevEnum
            ' The system device enumerator is needed only to make the class enumerator and is
            ' released right after.
            SystemDeviceEnum = New CreateDevEnum

            'If no media type is specified, then no filtering will be put on the return enumerator. 
            hr = SystemDeviceEnum.CreateClassEnumerator(FilterCategory.VideoInputDevice, VideoCaptureFilterDeviceEnum, 0)
            System.Diagnostics.Debug.WriteLine("Create an enumerator for the video capture devices : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            Marshal.ReleaseComObject(SystemDeviceEnum)


            ' CreateClassEnumerator returns S_FALSE with no enumerator when the category is empty;
            ' this check turns that into an exception that the catch reports.
            If VideoCaptureFilterDeviceEnum Is Nothing Then
                Throw New ApplicationException("No video capture device was detected.\r\n\r\n" & "This sample requires a video capture device, such as a USB WebCam,\r\n" & "to be installed and working properly.  The sample will now close.")
            End If


            Dim found As Boolean = False
            ' The And does not short-circuit, so after a match Next is still called once more
            ' before the loop ends; the release after the loop handles that extra moniker.
            While ((VideoCaptureFilterDeviceEnum.Next(mArray.Length, mArray, IntPtr.Zero) = 0) And (Not found))

                Dim baseFilterGuid As Guid = GetType(IBaseFilter).GUID
                Dim objCur As Object = Nothing

                Dim propBagCur As IPropertyBag = Nothing
                Dim propertyBagGuid As Guid = GetType(IPropertyBag).GUID
                Dim valName As Object
                ' The moniker's property bag gives the device's friendly name without creating the
                ' filter.
                mArray(0).BindToStorage(Nothing, Nothing, propertyBagGuid, objCur)

                propBagCur = CType(objCur, IPropertyBag)
                If Not propBagCur Is Nothing Then
                    valName = ""

                    hr = propBagCur.Read("FriendlyName", valName, Nothing)
                    If (hr <> 0) Then
                        System.Diagnostics.Debug.WriteLine("Error in getting filter name : " & DsError.GetErrorText(hr))
                    End If

                    ' The match is exact and case-sensitive on the whole friendly name.
                    If CType(valName, String) = FilterName Then

                        'Here is a subtlety. The VideoDevice is created using the Moniker
                        'defined in the SystemDevEnum. But when the Moniker is used in the
                        'following iteration, the folowing error arises.
                        'Error in mArray = 2147942653
                        'The system cannot find the file specified.
                        'Indeed DirectShow5 create a VfwCapture filter when binding the 
                        'Moniker. This VfwCapture filter hosts all the legacy DirectShow 
                        'WDM filters and it cannot be deleted. 
                        Try
                            mArray(0).BindToObject(Nothing, Nothing, baseFilterGuid, device)
                            found = True
                        Catch e As Exception
                            ' A failed bind logs and keeps searching; device stays Nothing unless
                            ' a later moniker with the same name binds.
                            System.Diagnostics.Debug.WriteLine("Error in BindToObject : " & DsError.GetErrorText(hr))
                            found = False
                        End Try
                    End If

                End If
                propBagCur = Nothing
                ' The property bag and the moniker are released on every pass, found or not,
                ' before Next fetches another.
                Marshal.ReleaseComObject(objCur)
                Marshal.ReleaseComObject(mArray(0))
                mArray(0) = Nothing
            End While
#End Region

#Region " Releasing ressources "
            ' Releases COM resources associated.
            If Not (mArray(0) Is Nothing) Then
                ' Releases the moniker fetched by the final Next after a match; when the
                ' enumerator ran out, mArray(0) is already Nothing.
                Marshal.ReleaseComObject(mArray(0))
            End If

            If Not (VideoCaptureFilterDeviceEnum Is Nothing) Then
                Marshal.ReleaseComObject(VideoCaptureFilterDeviceEnum)
            End If
#End Region

            'get the videoCaptureFilter ( WDM filter ).
            Return CType(device, DirectShowLib.IBaseFilter)

        Catch e As Exception
            Windows.Forms.MessageBox.Show("An unrecoverable error has occurred." & "With error : " & e.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Parents the graph's video window to the owner handle or the picture box as a clipped child,
    ''' lets listeners size it, then shows it. It needs the interfaces from GetInterfaces.
    ''' </summary>
    Public Sub SetupVideoWindow()
        Dim hr As Integer = 0

        If _OutputType = WindowType.SeparatedWindow Then
            ' Set the video window to be a child of the main window
            hr = VideoWindow.put_Owner(Handle)
            DsError.ThrowExceptionForHR(hr)

            ' Set video window style
            hr = VideoWindow.put_WindowStyle(WindowStyle.Child Or WindowStyle.ClipChildren)
            DsError.ThrowExceptionForHR(hr)

            'call an event to ask some intense information about size to the client.   
            RaiseEvent OnWindowSizeRequested(Me)

        ElseIf _OutputType = WindowType.PictureBox Then

            ' Without a picture box the method shows a message and returns before the window is
            ' made visible.
            If CapturePictureBox Is Nothing Then
                MsgBox("The capturebox is not defined yet")
                Exit Sub
            End If
            ' Set the video window to be a child of the main window
            hr = VideoWindow.put_Owner(CapturePictureBox.Handle)
            DsError.ThrowExceptionForHR(hr)

            ' Set video window style
            hr = VideoWindow.put_WindowStyle(WindowStyle.Child Or WindowStyle.ClipChildren)
            DsError.ThrowExceptionForHR(hr)

            'call an event to ask some intense information about size to the client.   
            RaiseEvent OnWindowSizeRequested(Me)
        End If

        ' Make the video window visible
        hr = VideoWindow.put_Visible(OABool.True)
        ' Reached in both modes, so the window appears only after its owner, style and size
        ' handler are in place.
        DsError.ThrowExceptionForHR(hr)
    End Sub

    ''' <summary>
    ''' release all COM object to use the camera with another application
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub DisconnectTheGraph()
        'reinitialize the devicename
        _FilterName = ""
        'said the graph is not available 
        RaiseEvent OnGraphBuilded(Me, False)
        ' Unlike closeinterfaces, this only stops and detaches the preview. Notifications, window
        ' ownership and the table entry are dropped and the capture pin is disconnected, but all
        ' COM objects stay held.
        If Not (MediaControl Is Nothing) Then
            MediaControl.StopWhenReady()
        End If
        ' The state becomes Stopped as soon as the stop is requested, raising OnGraphStateChanged
        ' if the graph was running.
        CurrentState = PlayState.Stopped

        If Not (MediaEventEx Is Nothing) Then
            MediaEventEx.SetNotifyWindow(IntPtr.Zero, WM_GRAPHNOTIFY, IntPtr.Zero)
        End If
        If Not (VideoWindow Is Nothing) Then
            ' Relinquish ownership (IMPORTANT!) after hiding the video window and 
            ' setting the owner to nothing, otherwise the video renderer will be locked
            VideoWindow.put_Visible(OABool.False)
            VideoWindow.put_Owner(IntPtr.Zero)
        End If
        If Not rot Is Nothing Then
            rot.Dispose()
            rot = Nothing
        End If
        ' The capture pin is connected in the preview graph.
        If Not (GraphBuilder Is Nothing) Then
            GraphBuilder.Disconnect(PinInput)
        End If
    End Sub

    ''' <summary>
    ''' Release all COM objects
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub closeinterfaces()
        'reinitialize the devicename
        _FilterName = ""
        'said the graph is not available 
        RaiseEvent OnGraphBuilded(Me, False)
        ' The graph is stopped and the video window detached first, while the interfaces still
        ' exist; then each COM field is released and set to Nothing. Clearing the fields lets the
        ' method run again, or on a half-built graph, without touching released objects.
        If Not (MediaControl Is Nothing) Then
            MediaControl.StopWhenReady()
        End If
        CurrentState = PlayState.Stopped

        If Not (MediaEventEx Is Nothing) Then
            MediaEventEx.SetNotifyWindow(IntPtr.Zero, WM_GRAPHNOTIFY, IntPtr.Zero)
        End If

        If Not (VideoWindow Is Nothing) Then
            ' Relinquish ownership (IMPORTANT!) after hiding the video window and 
            ' setting the owner to nothing, otherwise the video renderer will be locked
            VideoWindow.put_Visible(OABool.False)
            VideoWindow.put_Owner(IntPtr.Zero)
        End If
        If Not rot Is Nothing Then
            rot.Dispose()
            rot = Nothing
        End If
        ' The recorder graph is released here, so Record cannot be used after this without a new
        ' BuildRecorderGraph.
        If Not FilterGraph Is Nothing Then
            Marshal.ReleaseComObject(FilterGraph)
            FilterGraph = Nothing
        End If

        If Not (MediaControl Is Nothing) Then
            Marshal.ReleaseComObject(MediaControl)
            MediaControl = Nothing
        End If
        If Not (MediaEventEx Is Nothing) Then
            Marshal.ReleaseComObject(MediaEventEx)
            MediaEventEx = Nothing
        End If
        If Not (VideoWindow Is Nothing) Then
            Marshal.ReleaseComObject(VideoWindow)
            VideoWindow = Nothing
        End If
        If Not (GraphBuilder Is Nothing) Then
            Marshal.ReleaseComObject(GraphBuilder)
            GraphBuilder = Nothing
        End If

        If Not (CaptureGraphBuilder Is Nothing) Then
            Marshal.ReleaseComObject(CaptureGraphBuilder)
            CaptureGraphBuilder = Nothing
        End If
        ' ConfigStreamCaps is a view of the capture pin, which is released separately below.
        If Not (ConfigStreamCaps Is Nothing) Then
            Marshal.ReleaseComObject(ConfigStreamCaps)
            ConfigStreamCaps = Nothing
        End If
        If Not MediaControlRecorder Is Nothing Then
            Marshal.ReleaseComObject(MediaControlRecorder)
            MediaControlRecorder = Nothing
        End If


        If Not (baseGrabFlt Is Nothing) Then
            Marshal.ReleaseComObject(baseGrabFlt)
            baseGrabFlt = Nothing
        End If
        If Not (sampGrabber Is Nothing) Then
            Marshal.ReleaseComObject(sampGrabber)
            sampGrabber = Nothing
        End If

        If Not (baseSYRILIAFlt Is Nothing) Then
            Marshal.ReleaseComObject(baseSYRILIAFlt)
            baseSYRILIAFlt = Nothing
        End If
        If Not (AViDecFlt Is Nothing) Then
            Marshal.ReleaseComObject(AViDecFlt)
            AViDecFlt = Nothing
        End If

        If Not (Renderer Is Nothing) Then
            Marshal.ReleaseComObject(Renderer)
            Renderer = Nothing
        End If
        If Not (RendererIQualProp Is Nothing) Then
            Marshal.ReleaseComObject(RendererIQualProp)
            RendererIQualProp = Nothing
        End If

        If Not (RendererVMR9 Is Nothing) Then
            Marshal.ReleaseComObject(RendererVMR9)
            RendererVMR9 = Nothing
        End If
        If Not (RendererIQualPropVMR9 Is Nothing) Then
            Marshal.ReleaseComObject(RendererIQualPropVMR9)
            RendererIQualPropVMR9 = Nothing
        End If
        If Not SyriliaAnalyzer Is Nothing Then
            Marshal.ReleaseComObject(SyriliaAnalyzer)
            SyriliaAnalyzer = Nothing
        End If
        If Not (videoRendererFilter Is Nothing) Then
            Marshal.ReleaseComObject(videoRendererFilter)
            videoRendererFilter = Nothing
        End If
        If Not (AVIDecompressorFilter Is Nothing) Then
            Marshal.ReleaseComObject(AVIDecompressorFilter)
            AVIDecompressorFilter = Nothing
        End If
        If Not (ColorSpaceConverterFilter Is Nothing) Then
            Marshal.ReleaseComObject(ColorSpaceConverterFilter)
            ColorSpaceConverterFilter = Nothing
        End If
        If Not (SourceFilter Is Nothing) Then
            Marshal.ReleaseComObject(SourceFilter)
            SourceFilter = Nothing
        End If
        ' Releasing the pin last means the next capability scan or build has to find it again.
        If Not (PinInput Is Nothing) Then
            Marshal.ReleaseComObject(PinInput)
            PinInput = Nothing
        End If
    End Sub

#End Region
#Region "Property Pages"
    ''' <summary>
    ''' Shows the renderer's property page, preferring videoRendererFilter over Renderer. It returns
    ''' False in every case.
    ''' </summary>
    Public Function ShowRendererPropertyPage(ByVal o As Control) As Boolean
        Dim PropertyPageV As PropertyPage
        Dim SourceexcludedFilterName As String
        Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
        SourceexcludedFilterName = ""
        If Not (videoRendererFilter Is Nothing) Then
            m_ISpecifyPropertyPages = CType(videoRendererFilter, ISpecifyPropertyPages)
            SourceexcludedFilterName = "Video Renderer"
        ElseIf Not (Renderer Is Nothing) Then
            m_ISpecifyPropertyPages = CType(Renderer, ISpecifyPropertyPages)
            SourceexcludedFilterName = "Video Renderer"
        End If

        PropertyPageV = New PropertyPage(SourceexcludedFilterName, m_ISpecifyPropertyPages)
        If Not PropertyPageV Is Nothing Then
            PropertyPageV.show(o)
            PropertyPageV.Dispose()
        End If
        Return False

    End Function


    ''' <summary>
    ''' if the renderer has a property pages
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isRendererHasPropertyPage() As Boolean
        ' The cast succeeds only when the renderer exposes ISpecifyPropertyPages; a failed cast
        ' lands in the catch as False.
        Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
        Try
            If Not (videoRendererFilter Is Nothing) Then
                m_ISpecifyPropertyPages = CType(videoRendererFilter, ISpecifyPropertyPages)
                Marshal.ReleaseComObject(m_ISpecifyPropertyPages)
                m_ISpecifyPropertyPages = Nothing
                Return True
            ElseIf Not (Renderer Is Nothing) Then
                m_ISpecifyPropertyPages = CType(Renderer, ISpecifyPropertyPages)
                Marshal.ReleaseComObject(m_ISpecifyPropertyPages)
                m_ISpecifyPropertyPages = Nothing
                Return True
            Else
                Return False
            End If
        Catch e As Exception

            Return False
        End Try


    End Function
    ''' <summary>
    ''' Shows the source filter's pages and returns True unless something throws; with no source
    ''' filter the page is built with a Nothing interface.
    ''' </summary>
    Public Function ShowsourcePropertyPage(ByVal o As Control) As Boolean
        Try
            Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
            Dim SourceexcludedFilterName As String = ""
            If Not (SourceFilter Is Nothing) Then
                m_ISpecifyPropertyPages = CType(SourceFilter, ISpecifyPropertyPages)
                SourceexcludedFilterName = "Video Renderer"
            End If
            Dim FPropertyPages As New PropertyPage(SourceexcludedFilterName, m_ISpecifyPropertyPages)
            If Not FPropertyPages Is Nothing Then
                FPropertyPages.show(o)
                FPropertyPages.Dispose()
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' False when there is no source filter, or when the cast or the page creation throws;
    ''' otherwise the page is created only as a test and then disposed.
    ''' </summary>
    Public Function isSourceHasPropertyPage() As Boolean
        Try
            Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
            Dim SourceexcludedFilterName As String = ""
            If Not (SourceFilter Is Nothing) Then
                m_ISpecifyPropertyPages = CType(SourceFilter, ISpecifyPropertyPages)
                SourceexcludedFilterName = "Video Renderer"
            Else
                Return False
            End If
            Dim FPropertyPages As New PropertyPage(SourceexcludedFilterName, m_ISpecifyPropertyPages)
            If Not FPropertyPages Is Nothing Then
                FPropertyPages.Dispose()
                Marshal.ReleaseComObject(m_ISpecifyPropertyPages)
                m_ISpecifyPropertyPages = Nothing

                FPropertyPages = Nothing
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Show the pin's configuration screen
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ShowpinPropertyPage(ByVal o As Control) As Boolean
        ' Shows the capture pin's own property page; PinInput must come from a previous capability
        ' scan or build.
        Try
            Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
            Dim SourceexcludedFilterName As String = ""
            If Not (PinInput Is Nothing) Then
                m_ISpecifyPropertyPages = CType(PinInput, ISpecifyPropertyPages)
                SourceexcludedFilterName = "Video Renderer"
            End If
            Dim FPropertyPages As New PropertyPage(SourceexcludedFilterName, m_ISpecifyPropertyPages)
            If Not FPropertyPages Is Nothing Then
                FPropertyPages.show(o)
                FPropertyPages.Dispose()
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same test as isSourceHasPropertyPage, applied to the capture pin: the cast and the page
    ''' creation must both succeed.
    ''' </summary>
    Public Function isPinHasPropertyPage() As Boolean
        Try
            Dim m_ISpecifyPropertyPages As ISpecifyPropertyPages = Nothing
            Dim SourceexcludedFilterName As String = ""
            If Not (PinInput Is Nothing) Then
                m_ISpecifyPropertyPages = CType(PinInput, ISpecifyPropertyPages)
                SourceexcludedFilterName = "Video Renderer"
            Else
                Return False
            End If
            Dim FPropertyPages As New PropertyPage(SourceexcludedFilterName, m_ISpecifyPropertyPages)
            If Not FPropertyPages Is Nothing Then
                Marshal.ReleaseComObject(m_ISpecifyPropertyPages)
                m_ISpecifyPropertyPages = Nothing
                FPropertyPages.Dispose()
                FPropertyPages = Nothing
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try


    End Function
#End Region
    ''' <summary>
    ''' A lighter run and stop than Play: no window setup, no retries and no table entry. Starting
    ''' throws on a negative HRESULT, since this method has no catch.
    ''' </summary>
    Public Sub ChangePreviewState(ByVal showVideo As Boolean)
        Dim hr As Integer = 0

        If (MediaControl Is Nothing) Then
            System.Diagnostics.Debug.WriteLine("MediaControl is nothing")
            Return

        End If

        If (showVideo) Then
            If (CurrentState <> PlayState.Running) Then

                ' Start previewing video data
                System.Diagnostics.Debug.WriteLine("Start previewing video data")
                hr = MediaControl.Run()
                DsError.ThrowExceptionForHR(hr)

                ' Remember current state
                CurrentState = PlayState.Running
            End If
        Else
            ' Stop previewing video data
            System.Diagnostics.Debug.WriteLine("Stop previewing video data")
            ' Stopping ignores the StopWhenReady result and always records Stopped.
            hr = MediaControl.StopWhenReady()

            ' Remember current state
            CurrentState = PlayState.Stopped
        End If
    End Sub
    ''' <summary>
    ''' Positions the video window inside its owner. In PictureBox mode nothing happens before the
    ''' graph exists, while SeparatedWindow mode needs VideoWindow to be set.
    ''' </summary>
    Public Sub VideoWindowResized(ByVal left As Integer, ByVal top As Integer, ByVal Width As Integer, ByVal Height As Integer)

        If _OutputType = WindowType.PictureBox AndAlso Not VideoWindow Is Nothing Then
            VideoWindow.SetWindowPosition(left, top, Width, Height)
        ElseIf _OutputType = WindowType.SeparatedWindow Then
            VideoWindow.SetWindowPosition(left, top, Width, Height)
        End If
    End Sub

    ''' <summary>
    ''' Empties the graph's event queue. Events are not acted on, and any error is swallowed.
    ''' </summary>
    Private Sub HandleGraphEvent()
        Dim evCode As EventCode
        Dim l1, l2 As Integer
        Dim hr As Integer = 0
        Try
            If (MediaEventEx Is Nothing) Then
                Return
            End If

            ' A zero timeout returns at once when the queue is empty, so the loop ends without
            ' blocking the window thread.
            While (MediaEventEx.GetEvent(evCode, l1, l2, 0) = 0)
                ' Every event fetched with GetEvent must have its parameters freed, even though
                ' the event is ignored.
                hr = MediaEventEx.FreeEventParams(evCode, l1, l2)
                DsError.ThrowExceptionForHR(hr)
            End While

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The owner's window procedure passes each message here. WM_GRAPHNOTIFY empties the event
    ''' queue, and every message, that one included, is forwarded to the video window so it can
    ''' react to messages sent to its owner.
    ''' </summary>
    Public Sub Notify(ByRef m As Message)
        Select Case m.Msg
            Case WM_GRAPHNOTIFY
                HandleGraphEvent()
                Exit Select
        End Select

        Try
            ' Forwarding is skipped once the graph is closed, and any error from it is swallowed.
            If Not (VideoWindow Is Nothing) Then
                VideoWindow.NotifyOwnerMessage(m.HWnd, m.Msg, m.WParam, m.LParam)
            End If
        Catch
        End Try
    End Sub
End Class
End Namespace
