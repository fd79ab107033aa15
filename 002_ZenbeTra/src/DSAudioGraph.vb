' Builds a DirectShow graph that takes a chosen audio input device and plays it through an audio
' renderer, and reports build results and play-state changes through events. The caller sets
' SelectedAudioDev, whose names can come from ListAudioCaptureDevice. BuildTheGraph then tears
' down any previous graph with closeinterfaces, creates fresh interfaces in GetInterfaces, adds
' the source and renderer filters and renders the capture stream between them. Play starts or
' stops the graph, and every state write goes through CurrentState so listeners are told. The host
' window must pass its messages to Notify so that graph events posted as WM_GRAPHNOTIFY are
' drained.
#Region "Imports"

Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

#End Region

Partial Public Class DSAudioGraph

#Region "Private member : Private"

    Public Const VIDEO_STREAM_CONFIG_CAPS As Integer = 128
    ''' <summary>
    ''' This is one above WM_APP (&amp;H8000), so 32769. GetInterfaces gives this id to
    ''' SetNotifyWindow, and Notify compares incoming messages against it, so both must see the same
    ''' value.
    ''' </summary>
    Public WM_GRAPHNOTIFY As Integer = &H8000 + 1
    ''' <summary>
    ''' Written through the CurrentState property everywhere except its own setter, so that
    ''' OnGraphStateChanged fires.
    ''' </summary>
    Dim _CurrentState As DSAudioGraph.PlayState = PlayState.Stopped
    Dim _SelectedAudioDev As String
    ''' <summary>
    ''' GetInterfaces fills these three fields by casting the single GraphBuilder object, so they
    ''' are interface views of one graph rather than separate graphs.
    ''' </summary>
    Dim VideoWindow As IVideoWindow = Nothing
    Dim MediaControl As IMediaControl = Nothing
    Dim MediaEventEx As IMediaEventEx = Nothing
    Protected GraphBuilder As IGraphBuilder = Nothing
    Protected CaptureGraphBuilder As ICaptureGraphBuilder2 = Nothing
    Protected ConfigStreamCaps As IAMStreamConfig = Nothing
    Dim MediaControlRecorder As IMediaControl = Nothing
    Dim FilterGraph As IFilterGraph2 = Nothing
    Protected AudioRendererFilter As IBaseFilter = Nothing
    Protected AudioSourceFilter As IBaseFilter
    ''' <summary>
    ''' The window handle that receives graph notifications in SeparatedWindow mode. It is set only
    ''' by the IntPtr constructor and otherwise stays IntPtr.Zero.
    ''' </summary>
    Dim Handle As IntPtr
    Protected _VideoSourceCLSID As Guid
    Protected _VideoSourceFilterName As String
    Protected _AudioInputCLSID As Guid
    Protected _AudioInputName As String
    ''' <summary>
    ''' Registers the running graph in the Running Object Table. Play and both teardown methods
    ''' dispose it before replacing or dropping it.
    ''' </summary>
    Private rot As DsROTEntry = Nothing
    Protected VideoInfoHeader As VideoInfoHeader
    Private _CapturePictureBox As PictureBox
    ''' <summary>
    ''' Decides which window handle GetInterfaces gives to SetNotifyWindow.
    ''' </summary>
    Dim _OutputType As WindowType

#End Region

#Region "Events"

    Public Event OnWindowSizeRequested(ByVal Sender As Object)
    ''' <summary>
    ''' Raised from the CurrentState setter only when the new state differs from the stored one.
    ''' </summary>
    Public Event OnGraphStateChanged(ByVal Sender As Object, ByVal GraphState As DSAudioGraph.PlayState)
    ''' <summary>
    ''' Raised with True only after RenderStream succeeds. closeinterfaces and DisconnectTheGraph
    ''' raise it with False at their start, so a rebuild raises False and then True.
    ''' </summary>
    Public Event OnGraphBuilded(ByVal Sender As Object, ByVal GraphIsBuilded As Boolean)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Handle keeps its default zero and CapturePictureBox stays Nothing. With PictureBox output,
    ''' CapturePictureBox must be assigned before BuildTheGraph, because GetInterfaces reads its
    ''' Handle.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal VideoOutput As WindowType)
        Me._OutputType = VideoOutput
        Me._SelectedAudioDev = ""
    End Sub

    ''' <summary>
    ''' The handle is passed to SetNotifyWindow at build time. It must belong to the window that
    ''' forwards its messages to Notify.
    ''' </summary>
    Public Sub New(ByVal name As String, ByRef outputForm As IntPtr)
        Me._OutputType = WindowType.SeparatedWindow
        Me.Handle = outputForm
        Me.CapturePictureBox = Nothing
        Me._SelectedAudioDev = ""
    End Sub

    ''' <summary>
    ''' The box's Handle is read only in GetInterfaces, so its window must exist by the time
    ''' BuildTheGraph runs.
    ''' </summary>
    Public Sub New(ByVal name As String, ByRef CaptureBox As PictureBox)
        Me._OutputType = WindowType.PictureBox
        Me.Handle = Nothing
        Me.CapturePictureBox = CaptureBox
        Me._SelectedAudioDev = ""
    End Sub

#End Region

#Region "Properties"

    Private Property CurrentState() As PlayState
        Get
            Return _CurrentState
        End Get
        Set(ByVal value As PlayState)
            ' The event fires before _CurrentState is assigned, so handlers that read
            ' isGraphRunning still see the old state.
            If value <> _CurrentState Then
                RaiseEvent OnGraphStateChanged(Me, value)
            End If
            _CurrentState = value
        End Set
    End Property

    Public Property SelectedAudioDev() As String
        Get
            Return _SelectedAudioDev
        End Get
        Set(ByVal value As String)
            _SelectedAudioDev = value
        End Set
    End Property

    Public ReadOnly Property VideoSourceFilterName() As String
        Get
            Return _VideoSourceFilterName
        End Get
    End Property

    Public ReadOnly Property SourceFilterCLSID() As Guid
        Get
            Return _VideoSourceCLSID
        End Get
    End Property
    Public ReadOnly Property AudioInputCLSID() As Guid
        Get
            Return _AudioInputCLSID
        End Get
    End Property
    Public ReadOnly Property AudioInputName() As String
        Get
            Return _AudioInputName
        End Get
    End Property
    Public ReadOnly Property isGraphBuilded() As Boolean
        Get
            ' Needs the four graph interfaces plus a non-empty VideoSourceFilterName. Both
            ' teardown methods clear that name, so after either one this reports False.
            If GraphBuilder Is Nothing OrElse CaptureGraphBuilder Is Nothing Then : Return False
            ElseIf VideoWindow Is Nothing Then : Return False
            ElseIf MediaControl Is Nothing Then : Return False
            ElseIf MediaEventEx Is Nothing Then : Return False
            ElseIf VideoSourceFilterName = "" Then : Return False
            Else : Return True
            End If
        End Get
    End Property

    Public ReadOnly Property isGraphRunning() As Boolean
        Get
            ' Paused and Init count as not running, just like Stopped.
            If Me._CurrentState = PlayState.Running Then : Return True
            Else : Return False
            End If
        End Get
    End Property

    Public Property CapturePictureBox() As PictureBox
        Get
            Return _CapturePictureBox
        End Get
        Set(ByVal value As PictureBox)
            _CapturePictureBox = value
        End Set
    End Property

    Public Property OutputType() As WindowType
        Get
            Return Me._OutputType
        End Get
        Set(ByVal value As WindowType)
            Me._OutputType = value
        End Set
    End Property

#End Region

#Region "Public Enumerations"

    ''' <summary>
    ''' Play, Record and ChangePreviewState assign only Running and Stopped.
    ''' </summary>
    Public Enum PlayState As Integer
        Stopped
        Paused
        Running
        Init
    End Enum

    Public Enum WindowType As Integer
        SeparatedWindow
        PictureBox
    End Enum

#End Region

#Region "Public Methods"

    Public Function BuildTheGraph() As Boolean
        ' An empty device name returns False without touching a graph that is already built. Any
        ' other name triggers a full rebuild.
        If Me.SelectedAudioDev = "" Then : Return False
        Else : Return Me.CaptureAudio(Me.SelectedAudioDev)
        End If
    End Function

    Public Sub BreakTheGraph()
        Me.closeinterfaces()
    End Sub

    ''' <summary>
    ''' The order is fixed. The old graph is released first, then new interfaces are created, then
    ''' the graph is attached to the capture builder before filters are added. RenderStream builds
    ''' into whatever graph SetFiltergraph attached. Returns False when no device has that name. A
    ''' failing HRESULT is thrown, shown in a message box and also returns False, and whatever was
    ''' built stays in the fields until the next teardown.
    ''' </summary>
    Private Function CaptureAudio(ByVal FilterName As String) As Boolean
        Dim hr As Integer = 0
        Dim sourceFilter As IBaseFilter = Nothing
        Try
            Me.SelectedAudioDev = FilterName
            ' Releasing here keeps the fields from being overwritten while they still hold live
            ' COM references from an earlier build.
            Me.closeinterfaces()
            Me.GetInterfaces()
            hr = Me.CaptureGraphBuilder.SetFiltergraph(Me.GraphBuilder)
            Debug.WriteLine("Attach the filter graph to the capture graph : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            If Me.SelectedAudioDev <> "" Then
                ' Matches on the device's friendly name, and returns Nothing when no device
                ' matches, which leads to the False branch.
                Me.AudioSourceFilter = Me.FindAudioInput(Me.SelectedAudioDev)
                If Not Me.AudioSourceFilter Is Nothing Then
                    '*** 3. Adding the source to Syrilia graph
                    hr = Me.GraphBuilder.AddFilter(Me.AudioSourceFilter, "Audio input")
                    DsError.ThrowExceptionForHR(hr)

                    '*** 4.Adding the audio Renderer filter to the graph
                    Me.AudioRendererFilter = New AudioRender
                    ' RenderStream then connects the source's capture pin to this renderer. The
                    ' compressor argument is Nothing, so no compressor is inserted explicitly.
                    hr = Me.GraphBuilder.AddFilter(Me.AudioRendererFilter, "Audio Renderer")

                    '*** 5.Render the stream
                    hr = Me.CaptureGraphBuilder.RenderStream(PinCategory.Capture, MediaType.Audio, Me.AudioSourceFilter, Nothing, Me.AudioRendererFilter)
                    Debug.WriteLine("Render the preview pin on the video capture filter : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    ' Reached only when every checked HRESULT succeeded.
                    RaiseEvent OnGraphBuilded(Me, True)
                    Return True
                Else : Return False
                End If
            Else : Return False
            End If
        Catch ex As System.Exception
            MessageBox.Show("An unrecoverable error has occurred.With error : " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' BuildTheGraph must have succeeded first. Otherwise MediaControl is Nothing and the resulting
    ''' exception is shown in the message box. Starting only happens from a non-Running state, and
    ''' stopping only from a non-Stopped state, so Paused and Init also trigger Stop.
    ''' </summary>
    Public Sub Play(ByVal play As Boolean)
        Dim hr As Integer = 0
        Try
            If play = True Then
                ' Any earlier ROT entry is disposed so the graph is registered only once.
                If Me.CurrentState <> PlayState.Running Then : If Not Me.rot Is Nothing Then : Me.rot.Dispose() : Me.rot = Nothing : End If
                    '*** 6.Running the graph
                    Me.rot = New DsROTEntry(Me.GraphBuilder) ' lets us check the "Graph-Edit" menu if needed
                    Dim captureStarted As Boolean = False
                    ' The counter drops after each attempt and the loop ends at zero or on the
                    ' first success, so Run is tried at most 10 times. ThrowExceptionForHR throws
                    ' only for negative HRESULTs, so S_FALSE (1), meaning the graph is still
                    ' changing state, counts as started.
                    Dim i As Integer = 10
                    Do
                        Try
                            hr = Me.MediaControl.Run
                            Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                            DsError.ThrowExceptionForHR(hr)
                            captureStarted = True
                        Catch ex As System.Exception
                            Debug.WriteLine("Start capturing video data exception: " & ex.Message)
                            captureStarted = False
                        End Try
                        i = i - 1
                    Loop While i > 0 AndAlso captureStarted = False
                    ' When the last try fails too, its error is shown and the state stays.
                    DsError.ThrowExceptionForHR(hr)
                    ' Set only when the call above did not throw, so a final failed attempt leaves
                    ' the state as it was.
                    Me.CurrentState = PlayState.Running
                    Debug.WriteLine("The currentstate : " & (CurrentState.ToString))
                End If
            Else
                If Me.CurrentState <> PlayState.Stopped Then
                    hr = Me.MediaControl.Stop
                    Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    Me.CurrentState = PlayState.Stopped
                    Debug.WriteLine("The currentstate : " & (CurrentState.ToString))
                End If
            End If
        Catch ex As System.Exception
            MessageBox.Show("An unrecoverable error has occurred.With error : " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Works like Play but on MediaControlRecorder, with no ROT entry and no retry. It shares
    ''' CurrentState with Play, so after Play(True) the call Record(True) does nothing.
    ''' </summary>
    Public Sub Record(ByVal play As Boolean)
        Dim hr As Integer = 0
        Try
            If play = True Then
                If Me.CurrentState <> PlayState.Running Then
                    '*** 6.Running the graph
                    hr = Me.MediaControlRecorder.Run
                    Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    Me.CurrentState = PlayState.Running
                    Debug.WriteLine("The currentstate : " & (CurrentState.ToString))
                End If
            Else
                If Me.CurrentState <> PlayState.Stopped Then
                    hr = Me.MediaControlRecorder.Stop
                    Debug.WriteLine("Start capturing video data : " & DsError.GetErrorText(hr))
                    DsError.ThrowExceptionForHR(hr)
                    Me.CurrentState = PlayState.Stopped
                    Debug.WriteLine("The currentstate : " & (CurrentState.ToString))
                End If
            End If
        Catch ex As System.Exception
            MessageBox.Show("An unrecoverable error has occurred.With error : " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns a 2-by-n array: row 0 holds device names and row 1 holds each device's CLSID
    ''' property value. Returns Nothing when no device is found or on error.
    ''' </summary>
    Public Shared Function ListAudioCaptureDevice() As String(,)
        Dim mainFiltersArray(,) As String = Nothing
        Dim mylistcount As Integer = 0
        Dim devices As DsDevice()
        Dim filter As DsDevice
        Try
            devices = DsDevice.GetDevicesOfCat(FilterCategory.AudioInputDevice)
            If Not devices Is Nothing Then
                For Each filter In devices
                    If Not filter Is Nothing Then
                        If mylistcount = 0 Then
                            ' ReDim Preserve can resize only the last dimension, so devices run
                            ' along the second index. With three devices the array grows through
                            ' (1,0), (1,1) and (1,2), which gives 2 by 3.
                            ReDim mainFiltersArray(1, 0)
                        Else
                            ReDim Preserve mainFiltersArray(1, mylistcount)
                        End If
                        mainFiltersArray(0, mylistcount) = filter.Name
                        mainFiltersArray(1, mylistcount) = filter.GetPropBagValue("CLSID")
                        mylistcount = mylistcount + 1
                        ' Each DsDevice is disposed once its two values have been copied out.
                        filter.Dispose()
                    End If
                Next
            End If
            Return mainFiltersArray
        Catch ex As System.Exception
            MessageBox.Show("An unrecoverable error has occurred.With error : " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates the interfaces of the graph and sets the window that receives its notifications
    ''' </summary>
    Protected Sub GetInterfaces()
        ' CaptureAudio calls this right after closeinterfaces, so every field assigned here starts
        ' out as Nothing.
        Dim hr As Integer = 0
        Me.GraphBuilder = New FilterGraph
        Me.CaptureGraphBuilder = New CaptureGraphBuilder2
        ' These casts query the same FilterGraph object for other interfaces. Control, events and
        ' the video window therefore all act on GraphBuilder's graph.
        Me.MediaControl = Me.GraphBuilder
        Me.VideoWindow = Me.GraphBuilder
        Me.MediaEventEx = Me.GraphBuilder
        Me.FilterGraph = New FilterGraph
        ' The PictureBox branch needs a non-Nothing CapturePictureBox. If the output type matches
        ' neither branch, no notification window is set.
        If Me._OutputType = WindowType.PictureBox Then
            Dim t As Type = Type.GetTypeFromCLSID(DShowNET.Clsid.SampleGrabber)
            Dim obj As Object = Activator.CreateInstance(t)
            ' The graph will post WM_GRAPHNOTIFY to the box's window, with IntPtr.Zero as the
            ' instance value returned with each message.
            hr = Me.MediaEventEx.SetNotifyWindow(Me._CapturePictureBox.Handle, Me.WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
            Debug.WriteLine("I started Sub Get interfaces , the result is : " & DsError.GetErrorText(hr))
        ElseIf Me._OutputType = WindowType.SeparatedWindow Then
            hr = Me.MediaEventEx.SetNotifyWindow(Me.Handle, Me.WM_GRAPHNOTIFY, IntPtr.Zero)
            DsError.ThrowExceptionForHR(hr)
            Debug.WriteLine("I started Sub Get interfaces , the result is : " & DsError.GetErrorText(hr))
        End If
    End Sub

#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Enumerates video input devices by moniker, reads each FriendlyName from the device's
    ''' property bag and binds the first exact match to IBaseFilter. Returns Nothing when nothing
    ''' matches. Any exception is shown in a message box and also yields Nothing.
    ''' </summary>
    Public Shared Function FindCapDevice(ByVal FilterName As String) As IBaseFilter
        Try
            Debug.WriteLine("Start the Sub FindCaptureDevice")
            Dim hr As Integer = 0
            Dim devenum As IEnumMoniker = Nothing
            Dim dev As ICreateDevEnum
            ' A one-element array, because Next is asked for captureDeviceMonikers.Length, which
            ' is 1 moniker per call.
            Dim captureDeviceMonikers(0) As IMoniker
            Dim found As Boolean = False
            Dim FilterObj As Object = Nothing
            Dim bag As DirectShowLib.IPropertyBag
            ' Create the System device enumerator
            dev = New CreateDevEnum
            hr = dev.CreateClassEnumerator(FilterCategory.VideoInputDevice, devenum, 0)
            Debug.WriteLine("Create an enumerator for the video capture devices : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(dev)
            ' CreateClassEnumerator returns S_FALSE and no enumerator when the category has no
            ' devices, so this reports that case as an error.
            If devenum Is Nothing Then
                Throw New ApplicationException("No video capture device was detected." & vbCrLf & vbCrLf & "This sample requires a video capture device, such as a USB WebCam," & vbCrLf & "to be installed and working properly.  The sample will now close.")
            End If
            ' And evaluates both sides, so after a match Next still fetches one more moniker
            ' before the loop ends. The check after the loop releases that leftover.
            While (devenum.Next(captureDeviceMonikers.Length, captureDeviceMonikers, IntPtr.Zero) = 0) And (found = False)
                ' Did we get it?
                Dim filterIid As Guid = GetType(IBaseFilter).GUID
                Dim ptrBagObj As Object = Nothing
                bag = Nothing
                ' Ask for a property bag from the Moniker
                Dim iid As Guid = GetType(IPropertyBag).GUID
                captureDeviceMonikers(0).BindToStorage(Nothing, Nothing, iid, ptrBagObj)
                bag = CType(ptrBagObj, IPropertyBag)
                If Not (bag Is Nothing) Then
                    Dim curName As Object = ""
                    hr = bag.Read("FriendlyName", curName, Nothing)
                    If hr <> 0 Then : Debug.WriteLine("Error in getting filter name : " & DsError.GetErrorText(hr))
                    End If
                    ' CStr turns the name read from the bag into a string for an exact comparison
                    ' with FilterName.
                    If CStr(curName) = FilterName Then
                        Try
                            captureDeviceMonikers(0).BindToObject(Nothing, Nothing, filterIid, FilterObj)
                            found = True
                        Catch ex As System.Exception
                            Debug.WriteLine("Error in BindToObject : " & DsError.GetErrorText(hr))
                            found = False
                        End Try
                    End If
                End If
                bag = Nothing
                ' The property bag and the moniker are released on every pass, whether or not the
                ' device matched, before Next fetches another.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ptrBagObj)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(captureDeviceMonikers(0))
                captureDeviceMonikers(0) = Nothing
            End While
            ' Releases the moniker fetched by the final Next call, which the loop body never saw.
            If Not captureDeviceMonikers(0) Is Nothing Then : System.Runtime.InteropServices.Marshal.ReleaseComObject(captureDeviceMonikers(0))
            End If
            If Not devenum Is Nothing Then : System.Runtime.InteropServices.Marshal.ReleaseComObject(devenum)
            End If
            Return FilterObj
        Catch ex As System.Exception
            MessageBox.Show("An unrecoverable error has occurred.With error : " & ex.ToString())
            Return Nothing
        End Try
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns the first audio input device whose FriendlyName equals FilterName, or Nothing when
    ''' none matches.
    ''' </summary>
    Private Function FindAudioInput(ByVal FilterName As String) As IBaseFilter
        Dim FilterObj As Object = Nothing
        Dim filterIid As Guid = GetType(IBaseFilter).GUID
        For Each device As DsDevice In DsDevice.GetDevicesOfCat(FilterCategory.AudioInputDevice)
            If device.Name = FilterName Then
                ' Binds the device's moniker to IBaseFilter and returns at the first match, so
                ' later devices with the same name are never reached.
                device.Mon.BindToObject(Nothing, Nothing, filterIid, FilterObj)
                Return CType(FilterObj, IBaseFilter)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same stop-and-detach steps as closeinterfaces but keeps every interface alive, and
    ''' then disconnects the source's output pin. FindPin with no category or type and index 0 picks
    ''' the first output pin, whether connected or not. A failing FindPin throws out of this method,
    ''' because no Catch is present.
    ''' </summary>
    Public Overridable Sub DisconnectTheGraph()
        Dim hr As Integer = 0
        Dim InoInputPin As IPin
        Me._VideoSourceFilterName = ""
        RaiseEvent OnGraphBuilded(Me, False)
        ' StopWhenReady is called only when a graph exists. The state is still set to Stopped in
        ' every case.
        If Not Me.MediaControl Is Nothing Then : Me.MediaControl.StopWhenReady()
        End If
        Me.CurrentState = PlayState.Stopped
        If Not Me.MediaEventEx Is Nothing Then : Me.MediaEventEx.SetNotifyWindow(IntPtr.Zero, Me.WM_GRAPHNOTIFY, IntPtr.Zero)
        End If
        If Not Me.VideoWindow Is Nothing Then : Me.VideoWindow.put_Visible(OABool.False)
            Me.VideoWindow.put_Owner(IntPtr.Zero)
        End If
        If Not Me.rot Is Nothing Then
            Me.rot.Dispose()
            Me.rot = Nothing
        End If
        If (Not Me.AudioSourceFilter Is Nothing) AndAlso (Not Me.GraphBuilder Is Nothing) Then
            ' We need to have the filter that connect Syrilia pin with the source
            InoInputPin = Nothing
            hr = Me.CaptureGraphBuilder.FindPin(Me.AudioSourceFilter, PinDirection.Output, Nothing, Nothing, False, 0, InoInputPin)
            Debug.WriteLine("FindPin of Syrilia audio to our graph : " & DsError.GetErrorText(hr))
            DsError.ThrowExceptionForHR(hr)
            Me.GraphBuilder.Disconnect(InoInputPin)
        End If
    End Sub

    ''' <summary>
    ''' close all the interfaces and free them for the next graph
    ''' </summary>
    Public Overridable Sub closeinterfaces()
        ' Stops the graph and detaches its notification window and video owner while the
        ' interfaces are still alive, then releases each COM reference and sets it to Nothing.
        ' Because of that, a second call skips every release. Callers include BreakTheGraph and
        ' the start of every rebuild.
        Me._VideoSourceFilterName = ""
        RaiseEvent OnGraphBuilded(Me, False)
        If Not Me.MediaControl Is Nothing Then : Me.MediaControl.StopWhenReady()
        End If
        ' Raises OnGraphStateChanged only if the graph was not already Stopped.
        Me.CurrentState = PlayState.Stopped
        If Not Me.MediaEventEx Is Nothing Then : Me.MediaEventEx.SetNotifyWindow(IntPtr.Zero, Me.WM_GRAPHNOTIFY, IntPtr.Zero)
        End If
        If Not Me.VideoWindow Is Nothing Then : Me.VideoWindow.put_Visible(OABool.False)
            Me.VideoWindow.put_Owner(IntPtr.Zero)
        End If

        If Not Me.rot Is Nothing Then
            Me.rot.Dispose()
            Me.rot = Nothing
        End If
        ' Each release is guarded and followed by setting the field to Nothing, so GetInterfaces
        ' can refill the fields from scratch.
        If Not Me.FilterGraph Is Nothing Then
            Marshal.ReleaseComObject(Me.FilterGraph)
            Me.FilterGraph = Nothing
        End If
        If Not Me.MediaControl Is Nothing Then
            Marshal.ReleaseComObject(Me.MediaControl)
            Me.MediaControl = Nothing
        End If
        If Not Me.MediaEventEx Is Nothing Then
            Marshal.ReleaseComObject(Me.MediaEventEx)
            Me.MediaEventEx = Nothing
        End If
        If Not Me.VideoWindow Is Nothing Then
            Marshal.ReleaseComObject(Me.VideoWindow)
            Me.VideoWindow = Nothing
        End If
        If Not Me.GraphBuilder Is Nothing Then
            Marshal.ReleaseComObject(Me.GraphBuilder)
            Me.GraphBuilder = Nothing
        End If
        If Not Me.CaptureGraphBuilder Is Nothing Then
            Marshal.ReleaseComObject(Me.CaptureGraphBuilder)
            Me.CaptureGraphBuilder = Nothing
        End If
        If Not Me.ConfigStreamCaps Is Nothing Then
            Marshal.ReleaseComObject(Me.ConfigStreamCaps)
            Me.ConfigStreamCaps = Nothing
        End If
        If Not Me.MediaControlRecorder Is Nothing Then
            Marshal.ReleaseComObject(Me.MediaControlRecorder)
            Me.MediaControlRecorder = Nothing
        End If
        If Not Me.AudioRendererFilter Is Nothing Then
            Marshal.ReleaseComObject(Me.AudioRendererFilter)
            Me.AudioRendererFilter = Nothing
        End If
        If Not Me.AudioSourceFilter Is Nothing Then
            Marshal.ReleaseComObject(Me.AudioSourceFilter)
            Me.AudioSourceFilter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Without a graph this only writes a debug line. Showing starts the graph only when it is not
    ''' Running. Hiding always calls StopWhenReady and sets Stopped, and the returned HRESULT is not
    ''' checked, so this path never throws.
    ''' </summary>
    Public Sub ChangePreviewState(ByVal showVideo As Boolean)
        Dim hr As Integer = 0
        If Me.MediaControl Is Nothing Then
            Debug.WriteLine("MediaControl is nothing")
        Else
            If showVideo Then
                If Me.CurrentState <> PlayState.Running Then
                    Debug.WriteLine("Start previewing video data")
                    hr = Me.MediaControl.Run()
                    DsError.ThrowExceptionForHR(hr)
                    Me.CurrentState = PlayState.Running
                End If
            Else
                Debug.WriteLine("Stop previewing video data")
                hr = Me.MediaControl.StopWhenReady()
                Me.CurrentState = PlayState.Stopped
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drains every queued graph event. A zero timeout makes GetEvent return a nonzero code as soon
    ''' as the queue is empty, which ends the loop. Events are read only to free their parameters.
    ''' </summary>
    Private Sub HandleGraphEvent()
        Dim hr As Integer = 0
        Dim evCode As EventCode
        Dim p1, p2 As Integer
        If Me.MediaEventEx Is Nothing Then : Exit Sub
        End If
        While Me.MediaEventEx.GetEvent(evCode, p1, p2, 0) = 0
            ' The two Integer parameters are widened to IntPtr because FreeEventParams takes
            ' pointer-sized values.
            hr = Me.MediaEventEx.FreeEventParams(evCode, CType(p1, IntPtr), CType(p2, IntPtr))
            DsError.ThrowExceptionForHR(hr)
        End While
    End Sub

    ''' <summary>
    ''' The host's window procedure must pass every message here. The graph-notify message drains
    ''' the event queue, and every message is also forwarded to the video window, if one exists,
    ''' through NotifyOwnerMessage.
    ''' </summary>
    Public Sub Notify(ByRef m As Message)
        If m.Msg = Me.WM_GRAPHNOTIFY Then : Me.HandleGraphEvent()
        End If
        If Not Me.VideoWindow Is Nothing Then
            Me.VideoWindow.NotifyOwnerMessage(m.HWnd, m.Msg, m.WParam, m.LParam)
        End If
    End Sub

#End Region

End Class
