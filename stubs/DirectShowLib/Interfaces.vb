' Stand-in for the DirectShowLib library: the DirectShow COM interfaces that ZenbeTra calls.
' Real IIDs; methods in the real vtable order, each interface ending at the last method called.
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    ''' <summary>
    ''' This stub declares no methods, so an IBaseFilter here can only be held and passed on.
    ''' DirectShowLib's IBaseFilter declares the IPersist, IMediaFilter and IBaseFilter methods,
    ''' such as GetClassID, Stop, Pause, Run, EnumPins and FindPin.
    ''' </summary>
    <ComImport(), Guid("56a86895-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IBaseFilter
    End Interface

    ''' <summary>
    ''' This is empty here as well, while DirectShowLib's IPin declares Connect, ConnectedTo,
    ''' QueryDirection and the other pin methods, so a pin can only be handed from one graph call to
    ''' another.
    ''' </summary>
    <ComImport(), Guid("56a86891-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IPin
    End Interface

    ''' <summary>
    ''' This has no methods here, unlike DirectShowLib, which declares GetPointer, GetSize, GetTime
    ''' and the other sample methods, so a sample given to SampleCB can't be read through this stub.
    ''' </summary>
    <ComImport(), Guid("56a8689a-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IMediaSample
    End Interface

    ''' <summary>
    ''' This is empty here, where DirectShowLib declares SetFileName and GetCurFile.
    ''' </summary>
    <ComImport(), Guid("a2104830-7c70-11cf-8bce-00aa00a3f1a6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IFileSinkFilter
    End Interface

    <ComImport(), Guid("56a868a9-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IGraphBuilder
        <PreserveSig()> Function AddFilter(<[In]()> ByVal pFilter As IBaseFilter, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pName As String) As Integer
        <PreserveSig()> Function RemoveFilter(<[In]()> ByVal pFilter As IBaseFilter) As Integer
        ''' <summary>
        ''' This gives back a raw pointer here, where DirectShowLib returns an IEnumFilters object,
        ''' so the enumerator arrives as an unwrapped interface pointer.
        ''' </summary>
        <PreserveSig()> Function EnumFilters(<Out()> ByRef ppEnum As IntPtr) As Integer
        <PreserveSig()> Function FindFilterByName(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pName As String, <Out()> ByRef ppFilter As IBaseFilter) As Integer
        <PreserveSig()> Function ConnectDirect(<[In]()> ByVal ppinOut As IPin, <[In]()> ByVal ppinIn As IPin, <[In]()> ByVal pmt As AMMediaType) As Integer
        <PreserveSig()> Function Reconnect(<[In]()> ByVal ppin As IPin) As Integer
        <PreserveSig()> Function Disconnect(<[In]()> ByVal ppin As IPin) As Integer
        <PreserveSig()> Function SetDefaultSyncSource() As Integer
        <PreserveSig()> Function Connect(<[In]()> ByVal ppinOut As IPin, <[In]()> ByVal ppinIn As IPin) As Integer
        <PreserveSig()> Function Render(<[In]()> ByVal ppinOut As IPin) As Integer
    End Interface

    ''' <summary>
    ''' This stands on its own here, while DirectShowLib's IFilterGraph2 inherits IGraphBuilder. An
    ''' IFilterGraph2 declared here is not an IGraphBuilder, so the same graph reaches IGraphBuilder
    ''' only through a cast on the COM object.
    ''' </summary>
    <ComImport(), Guid("36b73882-c2c8-11cf-8b46-00805f6cef60"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IFilterGraph2
        <PreserveSig()> Function AddFilter(<[In]()> ByVal pFilter As IBaseFilter, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pName As String) As Integer
        <PreserveSig()> Function RemoveFilter(<[In]()> ByVal pFilter As IBaseFilter) As Integer
        <PreserveSig()> Function EnumFilters(<Out()> ByRef ppEnum As IntPtr) As Integer
        <PreserveSig()> Function FindFilterByName(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pName As String, <Out()> ByRef ppFilter As IBaseFilter) As Integer
        <PreserveSig()> Function ConnectDirect(<[In]()> ByVal ppinOut As IPin, <[In]()> ByVal ppinIn As IPin, <[In]()> ByVal pmt As AMMediaType) As Integer
        <PreserveSig()> Function Reconnect(<[In]()> ByVal ppin As IPin) As Integer
        <PreserveSig()> Function Disconnect(<[In]()> ByVal ppin As IPin) As Integer
    End Interface

    ''' <summary>
    ''' Dual (IDispatch) in Windows; declared here from IUnknown, as both sides of this project share it.
    ''' </summary>
    <ComImport(), Guid("56a868b1-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IMediaControl
        <PreserveSig()> Function Run() As Integer
        <PreserveSig()> Function Pause() As Integer
        <PreserveSig()> Function [Stop]() As Integer
        <PreserveSig()> Function GetState(<[In]()> ByVal msTimeout As Integer, <Out()> ByRef pfs As Integer) As Integer
        <PreserveSig()> Function RenderFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal strFilename As String) As Integer
        ''' <summary>
        ''' The object comes back as a raw IntPtr here, where DirectShowLib marshals it as an
        ''' IDispatch object. Under COM rules the pointer carries a reference that the receiver
        ''' releases, and the two collection getters below work the same way.
        ''' </summary>
        <PreserveSig()> Function AddSourceFilter(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal strFilename As String, <Out()> ByRef ppUnk As IntPtr) As Integer
        <PreserveSig()> Function get_FilterCollection(<Out()> ByRef ppUnk As IntPtr) As Integer
        <PreserveSig()> Function get_RegFilterCollection(<Out()> ByRef ppUnk As IntPtr) As Integer
        <PreserveSig()> Function StopWhenReady() As Integer
    End Interface

    ''' <summary>
    ''' Dual (IDispatch) in Windows; declared here from IUnknown, as both sides of this project share it.
    ''' </summary>
    <ComImport(), Guid("56a868b4-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IVideoWindow
        <PreserveSig()> Function put_Caption(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal caption As String) As Integer
        <PreserveSig()> Function get_Caption(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef caption As String) As Integer
        <PreserveSig()> Function put_WindowStyle(<[In]()> ByVal windowStyle As WindowStyle) As Integer
        <PreserveSig()> Function get_WindowStyle(<Out()> ByRef windowStyle As WindowStyle) As Integer
        <PreserveSig()> Function put_WindowStyleEx(<[In]()> ByVal windowStyleEx As Integer) As Integer
        <PreserveSig()> Function get_WindowStyleEx(<Out()> ByRef windowStyleEx As Integer) As Integer
        <PreserveSig()> Function put_AutoShow(<[In]()> ByVal autoShow As OABool) As Integer
        <PreserveSig()> Function get_AutoShow(<Out()> ByRef autoShow As OABool) As Integer
        <PreserveSig()> Function put_WindowState(<[In]()> ByVal windowState As Integer) As Integer
        <PreserveSig()> Function get_WindowState(<Out()> ByRef windowState As Integer) As Integer
        <PreserveSig()> Function put_BackgroundPalette(<[In]()> ByVal backgroundPalette As OABool) As Integer
        <PreserveSig()> Function get_BackgroundPalette(<Out()> ByRef backgroundPalette As OABool) As Integer
        <PreserveSig()> Function put_Visible(<[In]()> ByVal visible As OABool) As Integer
        <PreserveSig()> Function get_Visible(<Out()> ByRef visible As OABool) As Integer
        <PreserveSig()> Function put_Left(<[In]()> ByVal left As Integer) As Integer
        <PreserveSig()> Function get_Left(<Out()> ByRef left As Integer) As Integer
        <PreserveSig()> Function put_Width(<[In]()> ByVal width As Integer) As Integer
        <PreserveSig()> Function get_Width(<Out()> ByRef width As Integer) As Integer
        <PreserveSig()> Function put_Top(<[In]()> ByVal top As Integer) As Integer
        <PreserveSig()> Function get_Top(<Out()> ByRef top As Integer) As Integer
        <PreserveSig()> Function put_Height(<[In]()> ByVal height As Integer) As Integer
        <PreserveSig()> Function get_Height(<Out()> ByRef height As Integer) As Integer
        <PreserveSig()> Function put_Owner(<[In]()> ByVal owner As IntPtr) As Integer
        <PreserveSig()> Function get_Owner(<Out()> ByRef owner As IntPtr) As Integer
        <PreserveSig()> Function put_MessageDrain(<[In]()> ByVal drain As IntPtr) As Integer
        <PreserveSig()> Function get_MessageDrain(<Out()> ByRef drain As IntPtr) As Integer
        <PreserveSig()> Function get_BorderColor(<Out()> ByRef color As Integer) As Integer
        <PreserveSig()> Function put_BorderColor(<[In]()> ByVal color As Integer) As Integer
        <PreserveSig()> Function get_FullScreenMode(<Out()> ByRef fullScreenMode As OABool) As Integer
        <PreserveSig()> Function put_FullScreenMode(<[In]()> ByVal fullScreenMode As OABool) As Integer
        <PreserveSig()> Function SetWindowForeground(<[In]()> ByVal focus As OABool) As Integer
        <PreserveSig()> Function NotifyOwnerMessage(<[In]()> ByVal hwnd As IntPtr, <[In]()> ByVal msg As Integer, <[In]()> ByVal wParam As IntPtr, <[In]()> ByVal lParam As IntPtr) As Integer
        <PreserveSig()> Function SetWindowPosition(<[In]()> ByVal left As Integer, <[In]()> ByVal top As Integer, <[In]()> ByVal width As Integer, <[In]()> ByVal height As Integer) As Integer
    End Interface

    ''' <summary>
    ''' IMediaEvent's methods first, then IMediaEventEx's (dual in Windows; declared here from IUnknown).
    ''' </summary>
    <ComImport(), Guid("56a868c0-0ad4-11ce-b03a-0020af0ba770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IMediaEventEx
        <PreserveSig()> Function GetEventHandle(<Out()> ByRef hEvent As IntPtr) As Integer
        <PreserveSig()> Function GetEvent(<Out()> ByRef lEventCode As EventCode, <Out()> ByRef lParam1 As IntPtr, <Out()> ByRef lParam2 As IntPtr, <[In]()> ByVal msTimeout As Integer) As Integer
        <PreserveSig()> Function WaitForCompletion(<[In]()> ByVal msTimeout As Integer, <Out()> ByRef pEvCode As EventCode) As Integer
        <PreserveSig()> Function CancelDefaultHandling(<[In]()> ByVal lEvCode As EventCode) As Integer
        <PreserveSig()> Function RestoreDefaultHandling(<[In]()> ByVal lEvCode As EventCode) As Integer
        <PreserveSig()> Function FreeEventParams(<[In]()> ByVal lEvCode As EventCode, <[In]()> ByVal lParam1 As IntPtr, <[In]()> ByVal lParam2 As IntPtr) As Integer
        <PreserveSig()> Function SetNotifyWindow(<[In]()> ByVal hwnd As IntPtr, <[In]()> ByVal lMsg As Integer, <[In]()> ByVal lInstanceData As IntPtr) As Integer
    End Interface

    <ComImport(), Guid("93e5a4e0-2d50-11d2-abfa-00a0c9c6e38d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ICaptureGraphBuilder2
        <PreserveSig()> Function SetFiltergraph(<[In]()> ByVal pfg As IGraphBuilder) As Integer
        <PreserveSig()> Function GetFiltergraph(<Out()> ByRef ppfg As IGraphBuilder) As Integer
        <PreserveSig()> Function SetOutputFileName(<[In]()> ByRef pType As Guid, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal lpstrFile As String, <Out()> ByRef ppf As IBaseFilter, <Out()> ByRef ppSink As IFileSinkFilter) As Integer
        <PreserveSig()> Function FindInterface(<[In]()> ByVal pCategory As DsGuid, <[In]()> ByVal pType As DsGuid, <[In]()> ByVal pf As IBaseFilter, <[In]()> ByRef riid As Guid, <Out(), MarshalAs(UnmanagedType.IUnknown)> ByRef ppint As Object) As Integer
        <PreserveSig()> Function RenderStream(<[In]()> ByVal pCategory As DsGuid, <[In]()> ByVal pType As DsGuid, <[In](), MarshalAs(UnmanagedType.IUnknown)> ByVal pSource As Object, <[In]()> ByVal pfCompressor As IBaseFilter, <[In]()> ByVal pfRenderer As IBaseFilter) As Integer
        <PreserveSig()> Function ControlStream(<[In]()> ByVal pCategory As DsGuid, <[In]()> ByVal pType As DsGuid, <[In]()> ByVal pFilter As IBaseFilter, <[In]()> ByVal pstart As IntPtr, <[In]()> ByVal pstop As IntPtr, <[In]()> ByVal wStartCookie As Short, <[In]()> ByVal wStopCookie As Short) As Integer
        <PreserveSig()> Function AllocCapFile(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal lpstr As String, <[In]()> ByVal dwlSize As Long) As Integer
        ''' <summary>
        ''' DirectShowLib types the third argument as a Boolean and the fourth as
        ''' IAMCopyCaptureFileProgress, while here they are an Integer and a raw pointer.
        ''' </summary>
        <PreserveSig()> Function CopyCaptureFile(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal lpwstrOld As String, <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal lpwstrNew As String, <[In]()> ByVal fAllowEscAbort As Integer, <[In]()> ByVal pCallback As IntPtr) As Integer
        <PreserveSig()> Function FindPin(<[In](), MarshalAs(UnmanagedType.IUnknown)> ByVal pSource As Object, <[In]()> ByVal pindir As PinDirection, <[In]()> ByVal pCategory As DsGuid, <[In]()> ByVal pType As DsGuid, <[In](), MarshalAs(UnmanagedType.Bool)> ByVal fUnconnected As Boolean, <[In]()> ByVal num As Integer, <Out()> ByRef ppPin As IPin) As Integer
    End Interface

    <ComImport(), Guid("c6e13340-30ac-11d0-a18c-00a0c9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IAMStreamConfig
        <PreserveSig()> Function SetFormat(<[In]()> ByVal pmt As AMMediaType) As Integer
        <PreserveSig()> Function GetFormat(<Out()> ByRef ppmt As AMMediaType) As Integer
        <PreserveSig()> Function GetNumberOfCapabilities(<Out()> ByRef piCount As Integer, <Out()> ByRef piSize As Integer) As Integer
        <PreserveSig()> Function GetStreamCaps(<[In]()> ByVal iIndex As Integer, <Out()> ByRef ppmt As AMMediaType, <[In]()> ByVal pSCC As IntPtr) As Integer
    End Interface

    <ComImport(), Guid("1bd0ecb0-f8e2-11ce-aac6-0020af0b99a3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IQualProp
        <PreserveSig()> Function get_FramesDroppedInRenderer(<Out()> ByRef pcFrames As Integer) As Integer
        <PreserveSig()> Function get_FramesDrawn(<Out()> ByRef pcFramesDrawn As Integer) As Integer
        <PreserveSig()> Function get_AvgFrameRate(<Out()> ByRef piAvgFrameRate As Integer) As Integer
        <PreserveSig()> Function get_Jitter(<Out()> ByRef iJitter As Integer) As Integer
        <PreserveSig()> Function get_AvgSyncOffset(<Out()> ByRef piAvg As Integer) As Integer
        <PreserveSig()> Function get_DevSyncOffset(<Out()> ByRef piDev As Integer) As Integer
    End Interface

    <ComImport(), Guid("0579154a-2b53-4994-b0d0-e773148eff85"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ISampleGrabberCB
        <PreserveSig()> Function SampleCB(<[In]()> ByVal SampleTime As Double, <[In]()> ByVal pSample As IMediaSample) As Integer
        <PreserveSig()> Function BufferCB(<[In]()> ByVal SampleTime As Double, <[In]()> ByVal pBuffer As IntPtr, <[In]()> ByVal BufferLen As Integer) As Integer
    End Interface

    <ComImport(), Guid("6b652fff-11fe-4fce-92ad-0266b5d7c78f"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ISampleGrabber
        <PreserveSig()> Function SetOneShot(<[In](), MarshalAs(UnmanagedType.Bool)> ByVal OneShot As Boolean) As Integer
        <PreserveSig()> Function SetMediaType(<[In]()> ByVal pmt As AMMediaType) As Integer
        <PreserveSig()> Function GetConnectedMediaType(<Out()> ByVal pmt As AMMediaType) As Integer
        <PreserveSig()> Function SetBufferSamples(<[In](), MarshalAs(UnmanagedType.Bool)> ByVal BufferThem As Boolean) As Integer
        <PreserveSig()> Function GetCurrentBuffer(ByRef pBufferSize As Integer, <[In]()> ByVal pBuffer As IntPtr) As Integer
        <PreserveSig()> Function GetCurrentSample(<Out()> ByRef ppSample As IMediaSample) As Integer
        <PreserveSig()> Function SetCallback(<[In]()> ByVal pCallback As ISampleGrabberCB, <[In]()> ByVal WhichMethodToCallback As Integer) As Integer
    End Interface

    <ComImport(), Guid("29840822-5b84-11d0-bd3b-00a0c911ce86"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ICreateDevEnum
        <PreserveSig()> Function CreateClassEnumerator(<[In]()> ByRef pType As Guid, <Out()> ByRef ppEnumMoniker As IEnumMoniker, <[In]()> ByVal dwFlags As Integer) As Integer
    End Interface

    <ComImport(), Guid("55272a00-42cb-11ce-8135-00aa004bb851"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IPropertyBag
        <PreserveSig()> Function Read(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszPropName As String, <MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object, <[In]()> ByVal pErrorLog As IntPtr) As Integer
    End Interface

    <ComImport(), Guid("45086030-f7e4-486a-b504-826bb5792a3b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IConfigAsfWriter
        <PreserveSig()> Function ConfigureFilterUsingProfileId(<[In]()> ByVal dwProfileId As Integer) As Integer
        <PreserveSig()> Function GetCurrentProfileId(<Out()> ByRef pdwProfileId As Integer) As Integer
        <PreserveSig()> Function ConfigureFilterUsingProfileGuid(<[In]()> ByRef guidProfile As Guid) As Integer
    End Interface

    <ComImport(), Guid("b196b28b-bab4-101a-b69c-00aa00341d07"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ISpecifyPropertyPages
        <PreserveSig()> Function GetPages(<Out()> ByRef pPages As CAUUID) As Integer
    End Interface

End Namespace
