' Stand-in for Cypress's CyUSB library (CyUSB.dll): only what USB3Debugger's frmMain calls, the list of
' present devices of the CyUSB driver's interface class and its attach and remove events.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The device class that USBDeviceList enumerates.
''' </summary>
Public NotInheritable Class CyConst
    Public Const DEVICES_CYUSB As Byte = 1

    Friend Shared ClassGuid As Guid

    ''' <summary>
    ''' Sets the interface class GUID of the CyUSB driver, as "{xxxxxxxx-...}".
    ''' </summary>
    Public Shared Sub SetClassGuid(ByVal guid As String)
        ClassGuid = New Guid(guid)
    End Sub
End Class

Public Class USBDevice
    ''' <summary>
    ''' The device interface path, which tells the devices apart.
    ''' </summary>
    Friend Path As String
End Class

Public Class CyUSBDevice
    Inherits USBDevice
End Class

''' <summary>
''' The present devices of the class that CyConst.SetClassGuid set. Create it on the UI thread: it
''' re-reads the devices on each WM_DEVICECHANGE arrival or removal and raises DeviceAttached or
''' DeviceRemoved for each device that came or went.
''' </summary>
Public Class USBDeviceList
    Implements IEnumerable(Of USBDevice)

    Public Event DeviceAttached As EventHandler
    Public Event DeviceRemoved As EventHandler

    Private Items As List(Of USBDevice)
    Private ReadOnly Notifier As NotifyControl

#Region "API"
    Private Const DIGCF_PRESENT As Int32 = 2
    Private Const DIGCF_DEVICEINTERFACE As Int32 = &H10
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5

    <StructLayout(LayoutKind.Sequential)> Private Structure SP_DEVICE_INTERFACE_DATA
        Friend cbSize As Int32
        Friend InterfaceClassGuid As Guid
        Friend Flags As Int32
        Friend Reserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        Friend dbcc_classguid As Guid
        Friend dbcc_name As Char
    End Structure

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByRef NotificationFilter As DEV_BROADCAST_DEVICEINTERFACE, ByVal Flags As Int32) As IntPtr
    End Function
#End Region

    ''' <summary>
    ''' Reads the present devices and asks for the class's WM_DEVICECHANGE messages.
    ''' </summary>
    ''' <param name="deviceMask">CyConst.DEVICES_CYUSB.</param>
    Public Sub New(ByVal deviceMask As Byte)
        Items = Enumerate()
        Notifier = New NotifyControl(Me)
        Notifier.CreateControl()
        Dim filter As New DEV_BROADCAST_DEVICEINTERFACE
        filter.dbcc_size = Marshal.SizeOf(filter)
        filter.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        filter.dbcc_classguid = CyConst.ClassGuid
        ' 0: DEVICE_NOTIFY_WINDOW_HANDLE.
        RegisterDeviceNotification(Notifier.Handle, filter, 0)
    End Sub

    Private Shared Function Enumerate() As List(Of USBDevice)
        Dim list As New List(Of USBDevice)
        Dim classGuid As Guid = CyConst.ClassGuid
        Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim bufferSize As Int32
        Dim detailData As IntPtr
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(classGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        interfaceData.cbSize = Marshal.SizeOf(interfaceData)
        Do While SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, classGuid, list.Count, interfaceData)
            bufferSize = 0
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
            detailData = Marshal.AllocHGlobal(bufferSize)
            ' cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA: 8 on 64 bits, the Int32 and one character on 32 bits.
            Marshal.WriteInt32(detailData, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
            Dim device As New CyUSBDevice
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailData, bufferSize, bufferSize, IntPtr.Zero) Then
                device.Path = Marshal.PtrToStringAuto(New IntPtr(detailData.ToInt64() + 4))
            End If
            Marshal.FreeHGlobal(detailData)
            list.Add(device)
        Loop
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        Return list
    End Function

    ''' <summary>
    ''' Re-reads the devices and raises an event for each one that came or went.
    ''' </summary>
    Private Sub DevicesChanged()
        Dim previous As List(Of USBDevice) = Items
        Items = Enumerate()
        For Each device As USBDevice In previous
            If Not Items.Exists(Function(d) d.Path = device.Path) Then RaiseEvent DeviceRemoved(Me, EventArgs.Empty)
        Next
        For Each device As USBDevice In Items
            If Not previous.Exists(Function(d) d.Path = device.Path) Then RaiseEvent DeviceAttached(Me, EventArgs.Empty)
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of USBDevice) Implements IEnumerable(Of USBDevice).GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

    ''' <summary>
    ''' The hidden window that receives the class's WM_DEVICECHANGE messages.
    ''' </summary>
    Private Class NotifyControl
        Inherits Control

        Private Const WM_DEVICECHANGE As Int32 = &H219
        Private Const DBT_DEVICEARRIVAL As Int32 = &H8000
        Private Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004

        Private ReadOnly Owner As USBDeviceList

        Friend Sub New(ByVal owner As USBDeviceList)
            Me.Owner = owner
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_DEVICECHANGE AndAlso (m.WParam.ToInt32() = DBT_DEVICEARRIVAL OrElse m.WParam.ToInt32() = DBT_DEVICEREMOVECOMPLETE) Then
                Owner.DevicesChanged()
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

End Class
