Imports System.Runtime.InteropServices

''' <summary>
''' Finds devices of a device interface class (setupapi.dll) and asks for their arrival and
''' removal messages (user32.dll).
''' </summary>
Friend NotInheritable Class DeviceManagement

#Region "Constants"
    Friend Const WM_DEVICECHANGE As Int32 = &H219
    Friend Const DBT_DEVICEARRIVAL As Int32 = &H8000
    Friend Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004
    Friend Const DBT_DEVNODES_CHANGED As Int32 = 7
    Friend Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    Friend Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    Friend Const DIGCF_PRESENT As Int32 = 2
    Friend Const DIGCF_DEVICEINTERFACE As Int32 = &H10
#End Region

#Region "Structures"
    <StructLayout(LayoutKind.Sequential)> Friend Structure SP_DEVICE_INTERFACE_DATA
        Friend cbSize As Int32
        Friend InterfaceClassGuid As Guid
        Friend Flags As Int32
        Friend Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' dbcc_name is the first character of the device path, which runs on to a null character.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Friend Structure DEV_BROADCAST_DEVICEINTERFACE
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        Friend dbcc_classguid As Guid
        Friend dbcc_name As Char
    End Structure
#End Region

#Region "API"
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr

    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> Friend Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean

    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean

    End Function

    <DllImport("setupapi.dll", SetLastError:=True)> Friend Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean

    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByRef NotificationFilter As DEV_BROADCAST_DEVICEINTERFACE, ByVal Flags As Int32) As IntPtr

    End Function

    <DllImport("user32.dll", SetLastError:=True)> Friend Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean

    End Function
#End Region

    ''' <summary>
    '''     Compares the device path named by a WM_DEVICECHANGE message with a device's path.
    ''' </summary>
    ''' <param name="m"> the message; its LParam points at a DEV_BROADCAST_DEVICEINTERFACE. </param>
    ''' <param name="mydevicePathName"> the device path from FindDeviceFromGuid. </param>
    ''' <returns> True if the names match, ignoring case. </returns>
    Friend Function DeviceNameMatch(ByVal m As Message, ByVal mydevicePathName As String) As Boolean
        ' dbch_devicetype is the second Int32 of the DEV_BROADCAST_HDR that every broadcast starts with.
        If Marshal.ReadInt32(m.LParam, 4) <> DBT_DEVTYP_DEVICEINTERFACE Then Return False
        Dim deviceNameString As String = Marshal.PtrToStringAuto(New IntPtr(m.LParam.ToInt64() + Marshal.OffsetOf(GetType(DEV_BROADCAST_DEVICEINTERFACE), "dbcc_name").ToInt64()))
        Return String.Compare(deviceNameString, mydevicePathName, True) = 0
    End Function

    ''' <summary>
    '''     Lists the device paths of the present devices of an interface class.
    ''' </summary>
    ''' <param name="myGuid"> the interface class GUID. </param>
    ''' <param name="devicePathName"> receives one device path per device, from index 0. </param>
    ''' <returns> True if any device is found. </returns>
    Friend Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim deviceFound As Boolean = False
        Dim memberIndex As Integer = 0
        Dim bufferSize As Int32
        Dim detailDataBuffer As IntPtr
        Dim MyDeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        MyDeviceInterfaceData.cbSize = Marshal.SizeOf(MyDeviceInterfaceData)
        Do While SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, MyDeviceInterfaceData)
            ' The first call only learns the size of SP_DEVICE_INTERFACE_DETAIL_DATA.
            bufferSize = 0
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, MyDeviceInterfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
            detailDataBuffer = Marshal.AllocHGlobal(bufferSize)
            ' cbSize is the size of the fixed part: 8 on 64 bits, the Int32 and one character on 32 bits.
            Marshal.WriteInt32(detailDataBuffer, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, MyDeviceInterfaceData, detailDataBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                ' DevicePath follows the Int32 cbSize.
                devicePathName(memberIndex) = Marshal.PtrToStringAuto(New IntPtr(detailDataBuffer.ToInt64() + 4))
                deviceFound = True
            End If
            Marshal.FreeHGlobal(detailDataBuffer)
            memberIndex += 1
        Loop
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        Return deviceFound
    End Function

    ''' <summary>
    '''     Asks for WM_DEVICECHANGE messages about the devices of an interface class.
    ''' </summary>
    ''' <param name="devicePathName"> the device's path (not used by the filter). </param>
    ''' <param name="formHandle"> the window that receives the messages. </param>
    ''' <param name="classGuid"> the interface class GUID. </param>
    ''' <param name="deviceNotificationHandle"> receives the handle for StopReceivingDeviceNotifications. </param>
    ''' <returns> True on success. </returns>
    Friend Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim devBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        devBroadcastDeviceInterface.dbcc_size = Marshal.SizeOf(devBroadcastDeviceInterface)
        devBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        devBroadcastDeviceInterface.dbcc_classguid = classGuid
        deviceNotificationHandle = RegisterDeviceNotification(formHandle, devBroadcastDeviceInterface, DEVICE_NOTIFY_WINDOW_HANDLE)
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    ''' <summary>
    '''     Stops the messages asked for by RegisterForDeviceNotifications.
    ''' </summary>
    Friend Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
        UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub

End Class
