' Stand-in for DirectShow's filter graph manager (CLSID_FilterGraph) and capture graph builder
' (CLSID_CaptureGraphBuilder2): filters, connections, running state, events and the video window.
Imports System.Diagnostics
Imports System.Reflection
Imports DirectShowLib

''' <summary>
''' The filter graph manager. Its IVideoWindow is the first video renderer in the graph.
''' </summary>
Public Class GraphManager
    Implements IGraphBuilder, IFilterGraph2, IMediaControl, IMediaEventEx, IVideoWindow

    Public Const E_NOTIMPL As Integer = &H80004001
    Public Const E_NOINTERFACE As Integer = &H80004002
    Public Const E_POINTER As Integer = &H80004003
    Public Const E_ABORT As Integer = &H80004004
    Public Const VFW_E_ALREADY_CONNECTED As Integer = &H80040204
    Public Const VFW_E_NOT_CONNECTED As Integer = &H80040209
    Public Const VFW_E_CANNOT_CONNECT As Integer = &H80040217
    Public Const VFW_E_NOT_FOUND As Integer = &H80040216
    Public Const HRESULT_ERROR_BUSY As Integer = &H800700AA
    Public Const EC_STATE_CHANGE As Integer = &H32

    Public Filters As New List(Of StreamFilter)
    Private State As Integer
    Private Clock As Stopwatch
    Private Events As New Queue(Of Integer)
    Private NotifyWindow As IntPtr
    Private NotifyMessage As Integer
    Private NotifyData As IntPtr

#Region " Filters and connections "
    Public Function AddFilter(ByVal pFilter As IBaseFilter, ByVal pName As String) As Integer Implements IGraphBuilder.AddFilter, IFilterGraph2.AddFilter
        Dim Filter As StreamFilter = TryCast(ComClasses.TakeIn(pFilter), StreamFilter)
        If Filter Is Nothing Then Return E_POINTER
        Filter.Name = pName
        If Not Filters.Contains(Filter) Then Filters.Add(Filter)
        If State = 2 Then Filter.Run(Clock)
        Return 0
    End Function

    Public Function RemoveFilter(ByVal pFilter As IBaseFilter) As Integer Implements IGraphBuilder.RemoveFilter, IFilterGraph2.RemoveFilter
        Dim Filter As StreamFilter = TryCast(ComClasses.TakeIn(pFilter), StreamFilter)
        If Filter Is Nothing OrElse Not Filters.Remove(Filter) Then Return VFW_E_NOT_FOUND
        Filter.Stop()
        For Each Pin As StreamPin In Filter.Pins
            Unlink(Pin)
        Next
        Return 0
    End Function

    Public Function EnumFilters(ByRef ppEnum As IntPtr) As Integer Implements IGraphBuilder.EnumFilters, IFilterGraph2.EnumFilters
        ppEnum = IntPtr.Zero
        ' DirectShow's graph manager returns an enumerator of its filters, but this stub gives no
        ' enumerator and returns E_NOTIMPL. Callers can reach the filters only through the public
        ' Filters list or FindFilterByName.
        Return E_NOTIMPL
    End Function

    Public Function FindFilterByName(ByVal pName As String, ByRef ppFilter As IBaseFilter) As Integer Implements IGraphBuilder.FindFilterByName, IFilterGraph2.FindFilterByName
        ppFilter = Nothing
        For Each Filter As StreamFilter In Filters
            If Filter.Name = pName Then
                ppFilter = CType(ComClasses.HandOut(Filter), IBaseFilter)
                Return 0
            End If
        Next
        Return VFW_E_NOT_FOUND
    End Function

    Public Function ConnectDirect(ByVal ppinOut As IPin, ByVal ppinIn As IPin, ByVal pmt As AMMediaType) As Integer Implements IGraphBuilder.ConnectDirect, IFilterGraph2.ConnectDirect
        ' The media type argument is ignored, and the pins are linked with the output pin's own
        ' type. DirectShow connects with pmt when it is given.
        Return Connect(ppinOut, ppinIn)
    End Function

    Public Function Reconnect(ByVal ppin As IPin) As Integer Implements IGraphBuilder.Reconnect, IFilterGraph2.Reconnect
        ' Reconnect does nothing here, while DirectShow breaks and remakes the pin's connection.
        Return E_NOTIMPL
    End Function

    ''' <summary>
    ''' Breaks the pin's connection (both ends).
    ''' </summary>
    Public Function Disconnect(ByVal ppin As IPin) As Integer Implements IGraphBuilder.Disconnect, IFilterGraph2.Disconnect
        Dim Pin As StreamPin = TryCast(ComClasses.TakeIn(ppin), StreamPin)
        If Pin Is Nothing Then Return E_POINTER
        ' Unlink clears both ends at once. In DirectShow, Disconnect frees only the pin it is
        ' given, and the peer must be disconnected separately.
        If Pin.Peer Is Nothing Then Return 1
        Unlink(Pin)
        Return 0
    End Function

    Private Shared Sub Unlink(ByVal pin As StreamPin)
        If pin.Peer IsNot Nothing Then pin.Peer.Peer = Nothing
        pin.Peer = Nothing
    End Sub

    Public Function SetDefaultSyncSource() As Integer Implements IGraphBuilder.SetDefaultSyncSource
        ' No reference clock is chosen here; filters run against the Stopwatch that Run creates.
        Return 0
    End Function

    ''' <summary>
    ''' Connects an output pin to an input pin of the same major type; the input takes its type.
    ''' </summary>
    Public Function Connect(ByVal ppinOut As IPin, ByVal ppinIn As IPin) As Integer Implements IGraphBuilder.Connect
        ' No intermediate filters are inserted, as DirectShow's intelligent connect would do, so
        ' the two pins must match directly or the call fails.
        Return Link(TryCast(ComClasses.TakeIn(ppinOut), StreamPin), TryCast(ComClasses.TakeIn(ppinIn), StreamPin))
    End Function

    Public Function Link(ByVal output As StreamPin, ByVal input As StreamPin) As Integer
        If output Is Nothing OrElse input Is Nothing Then Return E_POINTER
        If output.Peer IsNot Nothing OrElse input.Peer IsNot Nothing Then Return VFW_E_ALREADY_CONNECTED
        If output.Direction <> PinDirection.Output OrElse input.Direction <> PinDirection.Input OrElse output.Major <> input.Major OrElse output.Type Is Nothing Then Return VFW_E_CANNOT_CONNECT
        output.Peer = input
        input.Peer = output
        input.Type = output.Type
        input.Filter.Connected(input)
        Return 0
    End Function

    ''' <summary>
    ''' Renders an output pin into a new default renderer; a pin already connected is rendered.
    ''' </summary>
    Public Function Render(ByVal ppinOut As IPin) As Integer Implements IGraphBuilder.Render
        Dim Pin As StreamPin = TryCast(ComClasses.TakeIn(ppinOut), StreamPin)
        If Pin Is Nothing Then Return E_POINTER
        If Pin.Peer IsNot Nothing Then Return 0
        Return Link(Pin, DefaultRenderer(Pin.Major).Pins(0))
    End Function

    ''' <summary>
    ''' A new renderer for the major type, added to the graph.
    ''' </summary>
    Public Function DefaultRenderer(ByVal major As Guid) As StreamFilter
        Dim Result As StreamFilter
        If major = MediaType.Audio Then Result = New AudioRendererFilter Else Result = New VideoRendererFilter
        Filters.Add(Result)
        Return Result
    End Function
#End Region

#Region " IMediaControl "
    Public Function Run() As Integer Implements IMediaControl.Run
        If State = 2 Then Return 0
        Dim Current As Board = Board.Current()
        For Each Filter As StreamFilter In Filters
            If TypeOf Filter Is SourceFilter AndAlso Current IsNot Nothing AndAlso Current.Busy Then Return HRESULT_ERROR_BUSY
        Next
        Clock = Stopwatch.StartNew()
        For Each Filter As StreamFilter In Filters.ToArray()
            Filter.Run(Clock)
        Next
        ChangeState(2)
        Return 0
    End Function

    Public Function Pause() As Integer Implements IMediaControl.Pause
        ' Pausing stops every filter just as Stop does and differs only in the state reported,
        ' whereas DirectShow keeps paused filters cued.
        StopFilters()
        ChangeState(1)
        Return 0
    End Function

    Public Function [Stop]() As Integer Implements IMediaControl.Stop
        StopFilters()
        ChangeState(0)
        Return 0
    End Function

    Public Function StopWhenReady() As Integer Implements IMediaControl.StopWhenReady
        Return [Stop]()
    End Function

    Private Sub StopFilters()
        For Each Filter As StreamFilter In Filters.ToArray()
            Filter.Stop()
        Next
    End Sub

    Public Function GetState(ByVal msTimeout As Integer, ByRef pfs As Integer) As Integer Implements IMediaControl.GetState
        ' The timeout is ignored and S_OK always comes back at once. DirectShow can report
        ' VFW_S_STATE_INTERMEDIATE while a transition is still pending.
        pfs = State
        Return 0
    End Function

    Public Function RenderFile(ByVal strFilename As String) As Integer Implements IMediaControl.RenderFile
        Return E_NOTIMPL
    End Function

    Public Function AddSourceFilter(ByVal strFilename As String, ByRef ppUnk As IntPtr) As Integer Implements IMediaControl.AddSourceFilter
        ppUnk = IntPtr.Zero
        Return E_NOTIMPL
    End Function

    Public Function get_FilterCollection(ByRef ppUnk As IntPtr) As Integer Implements IMediaControl.get_FilterCollection
        ppUnk = IntPtr.Zero
        Return E_NOTIMPL
    End Function

    Public Function get_RegFilterCollection(ByRef ppUnk As IntPtr) As Integer Implements IMediaControl.get_RegFilterCollection
        ppUnk = IntPtr.Zero
        Return E_NOTIMPL
    End Function
#End Region

#Region " IMediaEventEx "
    ''' <summary>
    ''' A state change is queued as EC_STATE_CHANGE (new state) and posted to the notify window.
    ''' </summary>
    Private Sub ChangeState(ByVal newState As Integer)
        If State = newState Then Return
        State = newState
        SyncLock Events
            Events.Enqueue(EC_STATE_CHANGE)
            Events.Enqueue(newState)
        End SyncLock
        If NotifyWindow = IntPtr.Zero Then Return
        Try
            Dim XplatUI As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI")
            For Each Post As MethodInfo In XplatUI.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If Post.Name = "PostMessage" AndAlso Post.GetParameters().Length = 4 Then
                    Post.Invoke(Nothing, New Object() {NotifyWindow, [Enum].ToObject(Post.GetParameters()(1).ParameterType, NotifyMessage), IntPtr.Zero, NotifyData})
                End If
            Next
        Catch ex As Exception
            Debug.WriteLine("Graph notification not posted: " & ex.Message)
        End Try
    End Sub

    Public Function GetEvent(ByRef lEventCode As EventCode, ByRef lParam1 As IntPtr, ByRef lParam2 As IntPtr, ByVal msTimeout As Integer) As Integer Implements IMediaEventEx.GetEvent
        SyncLock Events
            ' An empty queue gives E_ABORT at once whatever msTimeout is, where DirectShow waits
            ' up to the timeout for an event.
            If Events.Count = 0 Then Return E_ABORT
            lEventCode = CType(Events.Dequeue(), EventCode)
            lParam1 = New IntPtr(Events.Dequeue())
            lParam2 = IntPtr.Zero
        End SyncLock
        Return 0
    End Function

    Public Function FreeEventParams(ByVal lEvCode As EventCode, ByVal lParam1 As IntPtr, ByVal lParam2 As IntPtr) As Integer Implements IMediaEventEx.FreeEventParams
        Return 0
    End Function

    Public Function SetNotifyWindow(ByVal hwnd As IntPtr, ByVal lMsg As Integer, ByVal lInstanceData As IntPtr) As Integer Implements IMediaEventEx.SetNotifyWindow
        NotifyWindow = hwnd
        NotifyMessage = lMsg
        NotifyData = lInstanceData
        Return 0
    End Function

    Public Function GetEventHandle(ByRef hEvent As IntPtr) As Integer Implements IMediaEventEx.GetEventHandle
        hEvent = IntPtr.Zero
        ' No event handle exists here, so callers cannot wait on one as DirectShow allows. Only
        ' SetNotifyWindow or polling GetEvent report events.
        Return E_NOTIMPL
    End Function

    Public Function WaitForCompletion(ByVal msTimeout As Integer, ByRef pEvCode As EventCode) As Integer Implements IMediaEventEx.WaitForCompletion
        ' Returns E_ABORT at once instead of waiting for the graph to complete as DirectShow does.
        Return E_ABORT
    End Function

    Public Function CancelDefaultHandling(ByVal lEvCode As EventCode) As Integer Implements IMediaEventEx.CancelDefaultHandling
        Return 0
    End Function

    Public Function RestoreDefaultHandling(ByVal lEvCode As EventCode) As Integer Implements IMediaEventEx.RestoreDefaultHandling
        Return 0
    End Function
#End Region

#Region " IVideoWindow "
    Private Function Renderer() As VideoRendererFilter
        For Each Filter As StreamFilter In Filters
            If TypeOf Filter Is VideoRendererFilter Then Return CType(Filter, VideoRendererFilter)
        Next
        Return Nothing
    End Function

    Public Function put_Owner(ByVal owner As IntPtr) As Integer Implements IVideoWindow.put_Owner
        If Renderer() Is Nothing Then Return E_NOINTERFACE
        Renderer().SetOwner(owner)
        Return 0
    End Function

    Public Function put_Visible(ByVal visible As OABool) As Integer Implements IVideoWindow.put_Visible
        If Renderer() Is Nothing Then Return E_NOINTERFACE
        Renderer().SetVisible(visible <> OABool.False)
        Return 0
    End Function

    Public Function SetWindowPosition(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Integer Implements IVideoWindow.SetWindowPosition
        If Renderer() Is Nothing Then Return E_NOINTERFACE
        Renderer().SetPosition(left, top, width, height)
        Return 0
    End Function

    Public Function put_WindowStyle(ByVal windowStyle As WindowStyle) As Integer Implements IVideoWindow.put_WindowStyle
        ' The call only checks that a renderer exists and otherwise ignores the style, which
        ' DirectShow applies to the video window.
        Return If(Renderer() Is Nothing, E_NOINTERFACE, 0)
    End Function

    Public Function NotifyOwnerMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer Implements IVideoWindow.NotifyOwnerMessage
        Return If(Renderer() Is Nothing, E_NOINTERFACE, 0)
    End Function

    Public Function put_Caption(ByVal caption As String) As Integer Implements IVideoWindow.put_Caption
        ' This and every IVideoWindow member below return E_NOTIMPL, though DirectShow's video
        ' window supports them.
        Return E_NOTIMPL
    End Function

    Public Function get_Caption(ByRef caption As String) As Integer Implements IVideoWindow.get_Caption
        Return E_NOTIMPL
    End Function

    Public Function get_WindowStyle(ByRef windowStyle As WindowStyle) As Integer Implements IVideoWindow.get_WindowStyle
        Return E_NOTIMPL
    End Function

    Public Function put_WindowStyleEx(ByVal windowStyleEx As Integer) As Integer Implements IVideoWindow.put_WindowStyleEx
        Return E_NOTIMPL
    End Function

    Public Function get_WindowStyleEx(ByRef windowStyleEx As Integer) As Integer Implements IVideoWindow.get_WindowStyleEx
        Return E_NOTIMPL
    End Function

    Public Function put_AutoShow(ByVal autoShow As OABool) As Integer Implements IVideoWindow.put_AutoShow
        Return E_NOTIMPL
    End Function

    Public Function get_AutoShow(ByRef autoShow As OABool) As Integer Implements IVideoWindow.get_AutoShow
        Return E_NOTIMPL
    End Function

    Public Function put_WindowState(ByVal windowState As Integer) As Integer Implements IVideoWindow.put_WindowState
        Return E_NOTIMPL
    End Function

    Public Function get_WindowState(ByRef windowState As Integer) As Integer Implements IVideoWindow.get_WindowState
        Return E_NOTIMPL
    End Function

    Public Function put_BackgroundPalette(ByVal backgroundPalette As OABool) As Integer Implements IVideoWindow.put_BackgroundPalette
        Return E_NOTIMPL
    End Function

    Public Function get_BackgroundPalette(ByRef backgroundPalette As OABool) As Integer Implements IVideoWindow.get_BackgroundPalette
        Return E_NOTIMPL
    End Function

    Public Function get_Visible(ByRef visible As OABool) As Integer Implements IVideoWindow.get_Visible
        Return E_NOTIMPL
    End Function

    Public Function put_Left(ByVal left As Integer) As Integer Implements IVideoWindow.put_Left
        Return E_NOTIMPL
    End Function

    Public Function get_Left(ByRef left As Integer) As Integer Implements IVideoWindow.get_Left
        Return E_NOTIMPL
    End Function

    Public Function put_Width(ByVal width As Integer) As Integer Implements IVideoWindow.put_Width
        Return E_NOTIMPL
    End Function

    Public Function get_Width(ByRef width As Integer) As Integer Implements IVideoWindow.get_Width
        Return E_NOTIMPL
    End Function

    Public Function put_Top(ByVal top As Integer) As Integer Implements IVideoWindow.put_Top
        Return E_NOTIMPL
    End Function

    Public Function get_Top(ByRef top As Integer) As Integer Implements IVideoWindow.get_Top
        Return E_NOTIMPL
    End Function

    Public Function put_Height(ByVal height As Integer) As Integer Implements IVideoWindow.put_Height
        Return E_NOTIMPL
    End Function

    Public Function get_Height(ByRef height As Integer) As Integer Implements IVideoWindow.get_Height
        Return E_NOTIMPL
    End Function

    Public Function get_Owner(ByRef owner As IntPtr) As Integer Implements IVideoWindow.get_Owner
        Return E_NOTIMPL
    End Function

    Public Function put_MessageDrain(ByVal drain As IntPtr) As Integer Implements IVideoWindow.put_MessageDrain
        Return E_NOTIMPL
    End Function

    Public Function get_MessageDrain(ByRef drain As IntPtr) As Integer Implements IVideoWindow.get_MessageDrain
        Return E_NOTIMPL
    End Function

    Public Function get_BorderColor(ByRef color As Integer) As Integer Implements IVideoWindow.get_BorderColor
        Return E_NOTIMPL
    End Function

    Public Function put_BorderColor(ByVal color As Integer) As Integer Implements IVideoWindow.put_BorderColor
        Return E_NOTIMPL
    End Function

    Public Function get_FullScreenMode(ByRef fullScreenMode As OABool) As Integer Implements IVideoWindow.get_FullScreenMode
        Return E_NOTIMPL
    End Function

    Public Function put_FullScreenMode(ByVal fullScreenMode As OABool) As Integer Implements IVideoWindow.put_FullScreenMode
        Return E_NOTIMPL
    End Function

    Public Function SetWindowForeground(ByVal focus As OABool) As Integer Implements IVideoWindow.SetWindowForeground
        Return E_NOTIMPL
    End Function
#End Region
End Class

''' <summary>
''' The capture graph builder: finds pins and connects source, optional intermediate filter and sink.
''' </summary>
Public Class CaptureBuilder
    Implements ICaptureGraphBuilder2

    Private Graph As GraphManager

    Public Function SetFiltergraph(ByVal pfg As IGraphBuilder) As Integer Implements ICaptureGraphBuilder2.SetFiltergraph
        Graph = TryCast(ComClasses.TakeIn(pfg), GraphManager)
        Return If(Graph Is Nothing, GraphManager.E_POINTER, 0)
    End Function

    Public Function GetFiltergraph(ByRef ppfg As IGraphBuilder) As Integer Implements ICaptureGraphBuilder2.GetFiltergraph
        ppfg = CType(ComClasses.HandOut(Graph), IGraphBuilder)
        Return If(Graph Is Nothing, GraphManager.E_POINTER, 0)
    End Function

    ''' <summary>
    ''' The num-th pin of a filter in that direction, of that category and major type when given.
    ''' </summary>
    Private Shared Function Find(ByVal source As Object, ByVal direction As PinDirection, ByVal category As DsGuid, ByVal type As DsGuid, ByVal unconnected As Boolean, ByVal num As Integer) As StreamPin
        Dim Target As Object = ComClasses.TakeIn(source)
        If TypeOf Target Is StreamPin Then Return CType(Target, StreamPin)
        Dim Filter As StreamFilter = TryCast(Target, StreamFilter)
        If Filter Is Nothing Then Return Nothing
        For Each Pin As StreamPin In Filter.Pins
            If Pin.Direction <> direction Then Continue For
            If category IsNot Nothing AndAlso Pin.Category <> category.ToGuid() Then Continue For
            If type IsNot Nothing AndAlso Pin.Major <> type.ToGuid() Then Continue For
            If unconnected AndAlso Pin.Peer IsNot Nothing Then Continue For
            If num = 0 Then Return Pin
            num -= 1
        Next
        Return Nothing
    End Function

    Public Function FindPin(ByVal pSource As Object, ByVal pindir As PinDirection, ByVal pCategory As DsGuid, ByVal pType As DsGuid, ByVal fUnconnected As Boolean, ByVal num As Integer, ByRef ppPin As IPin) As Integer Implements ICaptureGraphBuilder2.FindPin
        Dim Pin As StreamPin = Find(pSource, pindir, pCategory, pType, fUnconnected, num)
        ppPin = CType(ComClasses.HandOut(Pin), IPin)
        Return If(Pin Is Nothing, GraphManager.VFW_E_NOT_FOUND, 0)
    End Function

    ''' <summary>
    ''' Connects the source's unconnected output pin (of that category and type) through the
    ''' intermediate filter to the sink; with no sink, to a new default renderer.
    ''' </summary>
    Public Function RenderStream(ByVal pCategory As DsGuid, ByVal pType As DsGuid, ByVal pSource As Object, ByVal pfCompressor As IBaseFilter, ByVal pfRenderer As IBaseFilter) As Integer Implements ICaptureGraphBuilder2.RenderStream
        If Graph Is Nothing Then Return GraphManager.E_POINTER
        Dim Output As StreamPin = Find(pSource, PinDirection.Output, pCategory, pType, True, 0)
        If Output Is Nothing Then Return GraphManager.VFW_E_NOT_FOUND
        Dim Hr As Integer
        If pfCompressor IsNot Nothing Then
            Dim Compressor As StreamFilter = CType(ComClasses.TakeIn(pfCompressor), StreamFilter)
            ' DirectShow's RenderStream may add intermediate filters between source and sink. Here
            ' the pins are linked directly and must match.
            Hr = Graph.Link(Output, Find(Compressor, PinDirection.Input, Nothing, Nothing, True, 0))
            If Hr < 0 Then Return Hr
            Output = Find(Compressor, PinDirection.Output, Nothing, Nothing, True, 0)
        End If
        Dim Sink As StreamFilter
        If pfRenderer Is Nothing Then
            Sink = Graph.DefaultRenderer(Output.Major)
        Else
            Sink = CType(ComClasses.TakeIn(pfRenderer), StreamFilter)
        End If
        Return Graph.Link(Output, Find(Sink, PinDirection.Input, Nothing, Nothing, True, 0))
    End Function

    Public Function SetOutputFileName(ByRef pType As Guid, ByVal lpstrFile As String, ByRef ppf As IBaseFilter, ByRef ppSink As IFileSinkFilter) As Integer Implements ICaptureGraphBuilder2.SetOutputFileName
        Return GraphManager.E_NOTIMPL
    End Function

    Public Function FindInterface(ByVal pCategory As DsGuid, ByVal pType As DsGuid, ByVal pf As IBaseFilter, ByRef riid As Guid, ByRef ppint As Object) As Integer Implements ICaptureGraphBuilder2.FindInterface
        ' DirectShow searches the filters for the interface, but this stub finds nothing.
        Return GraphManager.E_NOTIMPL
    End Function

    Public Function ControlStream(ByVal pCategory As DsGuid, ByVal pType As DsGuid, ByVal pFilter As IBaseFilter, ByVal pstart As IntPtr, ByVal pstop As IntPtr, ByVal wStartCookie As Short, ByVal wStopCookie As Short) As Integer Implements ICaptureGraphBuilder2.ControlStream
        Return GraphManager.E_NOTIMPL
    End Function

    Public Function AllocCapFile(ByVal lpstr As String, ByVal dwlSize As Long) As Integer Implements ICaptureGraphBuilder2.AllocCapFile
        Return GraphManager.E_NOTIMPL
    End Function

    Public Function CopyCaptureFile(ByVal lpwstrOld As String, ByVal lpwstrNew As String, ByVal fAllowEscAbort As Integer, ByVal pCallback As IntPtr) As Integer Implements ICaptureGraphBuilder2.CopyCaptureFile
        Return GraphManager.E_NOTIMPL
    End Function
End Class
