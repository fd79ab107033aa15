' Stand-in for the Windows device notifications (user32 RegisterDeviceNotification): a poll compares
' the present device interfaces with the last seen and sends WM_DEVICECHANGE to the registered
' windows.
Imports System.Reflection
Imports System.Threading

Public NotInheritable Class DeviceNotifications
#Region "Constants"
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Integer = 4
    Private Const POLL_INTERVAL As Integer = 300
#End Region

#Region "Types"
    Private Class Registration
        Public Recipient As IntPtr
        Public ClassGuid As Guid
        Public Flags As Integer
    End Class
#End Region

#Region "Variables"
    Private Shared Registrations As New Dictionary(Of IntPtr, Registration)
    Private Shared NextRegistration As Integer = &H2000
    Private Shared Poller As Thread
    Private Shared LastSeen As Dictionary(Of String, Guid)
    Private Shared ReadOnly WndProcMethod As MethodInfo =
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
#End Region

    ''' <summary>
    ''' Keeps the window, the interface class of the DEV_BROADCAST_DEVICEINTERFACE filter (at offset
    ''' 12) and the flags. The first registration starts the poll.
    ''' </summary>
    Public Shared Function Register(ByVal recipient As IntPtr, ByVal notificationFilter As IntPtr, ByVal flags As Integer) As IntPtr
        SyncLock Registrations
            NextRegistration += 1
            Registrations.Add(New IntPtr(NextRegistration), New Registration With {
                .Recipient = recipient, .ClassGuid = Shim.ReadGuid(notificationFilter + 12), .Flags = flags})
            If Poller Is Nothing Then
                LastSeen = HidClassDriver.PresentInterfaces()
                Poller = New Thread(AddressOf Poll) With {.IsBackground = True}
                Poller.Start()
            End If
            Return New IntPtr(NextRegistration)
        End SyncLock
    End Function

    Public Shared Function Unregister(ByVal handle As IntPtr) As Boolean
        SyncLock Registrations
            If Registrations.Remove(handle) Then Return True
        End SyncLock
        Shim.SetError(Shim.ERROR_INVALID_HANDLE)
        Return False
    End Function

    Private Shared Sub Poll()
        Do
            Thread.Sleep(POLL_INTERVAL)
            Try
                Dim Present As Dictionary(Of String, Guid) = HidClassDriver.PresentInterfaces()
                For Each Item As KeyValuePair(Of String, Guid) In LastSeen
                    If Not Present.ContainsKey(Item.Key) Then Broadcast(DBT_DEVICEREMOVECOMPLETE, Item.Key, Item.Value)
                Next
                For Each Item As KeyValuePair(Of String, Guid) In Present
                    If Not LastSeen.ContainsKey(Item.Key) Then Broadcast(DBT_DEVICEARRIVAL, Item.Key, Item.Value)
                Next
                LastSeen = Present
            Catch ex As Exception
                ' A board file caught half written is read again at the next poll.
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Posts the event to the UI thread of each window registered for the interface class.
    ''' </summary>
    Private Shared Sub Broadcast(ByVal eventType As Integer, ByVal path As String, ByVal classGuid As Guid)
        SyncLock Registrations
            For Each Item As Registration In Registrations.Values
                If Item.ClassGuid <> classGuid AndAlso (Item.Flags And DEVICE_NOTIFY_ALL_INTERFACE_CLASSES) = 0 Then Continue For
                Dim Window As Control = Control.FromHandle(Item.Recipient)
                If Window Is Nothing OrElse Not Window.IsHandleCreated Then Continue For
                Dim Recipient As IntPtr = Item.Recipient
                Window.BeginInvoke(New MethodInvoker(Sub() Send(Window, Recipient, eventType, path, classGuid)))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls the window's WndProc with WM_DEVICECHANGE and a DEV_BROADCAST_DEVICEINTERFACE (dbcc_size,
    ''' dbcc_devicetype, dbcc_reserved, dbcc_classguid, dbcc_name) in LParam.
    ''' </summary>
    Private Shared Sub Send(ByVal window As Control, ByVal recipient As IntPtr, ByVal eventType As Integer, ByVal path As String, ByVal classGuid As Guid)
        Dim Name() As Byte = Shim.AutoBytes(path)
        Dim Size As Integer = 28 + Name.Length
        Dim Header As IntPtr = Marshal.AllocHGlobal(Size)
        Try
            Marshal.WriteInt32(Header, 0, Size)
            Marshal.WriteInt32(Header, 4, DBT_DEVTYP_DEVICEINTERFACE)
            Marshal.WriteInt32(Header, 8, 0)
            Shim.WriteGuid(Header + 12, classGuid)
            Marshal.Copy(Name, 0, Header + 28, Name.Length)
            Dim Arguments() As Object = {Message.Create(recipient, WM_DEVICECHANGE, New IntPtr(eventType), Header)}
            WndProcMethod.Invoke(window, Arguments)
        Finally
            Marshal.FreeHGlobal(Header)
        End Try
    End Sub
End Class
