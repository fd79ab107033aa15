' Stand-in for the Windows API calls of hid.dll, setupapi.dll, kernel32.dll, user32.dll and ole32.dll:
' the entry points that the native shim (shim.c) calls, one Shared Function per export, all
' arguments and the result as IntPtr.

Public NotInheritable Class Shim
#Region "Constants"
    Public Const ERROR_SUCCESS As Integer = 0
    Public Const ERROR_INVALID_FUNCTION As Integer = 1
    Public Const ERROR_FILE_NOT_FOUND As Integer = 2
    Public Const ERROR_INVALID_HANDLE As Integer = 6
    Public Const ERROR_INSUFFICIENT_BUFFER As Integer = 122
    Public Const ERROR_NO_MORE_ITEMS As Integer = 259
    Public Const ERROR_MR_MID_NOT_FOUND As Integer = 317
    Public Const ERROR_DEVICE_NOT_CONNECTED As Integer = 1167
    Public Const REGDB_E_CLASSNOTREG As Integer = &H80040154
#End Region

#Region "Last error"
    ''' <summary>
    ''' The Win32 last error of the calling thread; the shim copies it into errno after each call.
    ''' </summary>
    <ThreadStatic> Private Shared LastErrorCode As Integer

    ''' <summary>
    ''' Serialises the device calls, which come from the UI thread and from pollers.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object

    Public Shared Function LastError() As IntPtr
        Return New IntPtr(LastErrorCode)
    End Function

    Friend Shared Sub SetError(ByVal code As Integer)
        LastErrorCode = code
    End Sub

    Private Shared Function Bool(ByVal value As Boolean) As IntPtr
        Return New IntPtr(If(value, 1, 0))
    End Function
#End Region

#Region "Helpers"
    Friend Shared Function ReadGuid(ByVal ptr As IntPtr) As Guid
        Dim Bytes(15) As Byte
        Marshal.Copy(ptr, Bytes, 0, 16)
        Return New Guid(Bytes)
    End Function

    Friend Shared Sub WriteGuid(ByVal ptr As IntPtr, ByVal value As Guid)
        Marshal.Copy(value.ToByteArray(), 0, ptr, 16)
    End Sub

    ''' <summary>
    ''' A string as CharSet.Auto lays it out here (1-byte UTF-8 under Mono on Linux), with its null.
    ''' </summary>
    Friend Shared Function AutoBytes(ByVal value As String) As Byte()
        If Marshal.SystemDefaultCharSize = 1 Then Return Text.Encoding.UTF8.GetBytes(value & ChrW(0))
        Return Text.Encoding.Unicode.GetBytes(value & ChrW(0))
    End Function
#End Region

#Region "hid.dll"
    Public Shared Function HidD_GetHidGuid(ByVal guid As IntPtr) As IntPtr
        SetError(ERROR_SUCCESS)
        WriteGuid(guid, HidClassDriver.HidGuid)
        Return IntPtr.Zero
    End Function

    Public Shared Function HidD_GetAttributes(ByVal handle As IntPtr, ByVal attributes As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(HidClassDriver.GetAttributes(handle, attributes))
        End SyncLock
    End Function

    Public Shared Function HidD_GetPreparsedData(ByVal handle As IntPtr, ByVal preparsedData As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            If HidClassDriver.Device(handle) Is Nothing Then Return Bool(False)
            Marshal.WriteIntPtr(preparsedData, Marshal.AllocHGlobal(64))
            Return Bool(True)
        End SyncLock
    End Function

    Public Shared Function HidD_FreePreparsedData(ByVal preparsedData As IntPtr) As IntPtr
        SetError(ERROR_SUCCESS)
        Marshal.FreeHGlobal(preparsedData)
        Return Bool(True)
    End Function

    Public Shared Function HidP_GetCaps(ByVal preparsedData As IntPtr, ByVal capabilities As IntPtr) As IntPtr
        SetError(ERROR_SUCCESS)
        ' The preparsedData argument is ignored and the capabilities are always filled. Windows
        ' reads them from the preparsed data and returns HIDP_STATUS_INVALID_PREPARSED_DATA when
        ' that data is not valid.
        HidClassDriver.GetCaps(capabilities)
        Return New IntPtr(HidClassDriver.HIDP_STATUS_SUCCESS)
    End Function

    Public Shared Function HidD_GetNumInputBuffers(ByVal handle As IntPtr, ByVal numberBuffers As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            If HidClassDriver.Device(handle) Is Nothing Then Return Bool(False)
            Marshal.WriteInt32(numberBuffers, HidClassDriver.INPUT_BUFFERS)
            Return Bool(True)
        End SyncLock
    End Function

    Public Shared Function HidD_FlushQueue(ByVal handle As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            ' Only the handle is checked and nothing is discarded, whereas in Windows this call
            ' drops the input reports already queued for the handle.
            Return Bool(HidClassDriver.Device(handle) IsNot Nothing)
        End SyncLock
    End Function

    Public Shared Function HidD_GetInputReport(ByVal handle As IntPtr, ByVal reportBuffer As IntPtr, ByVal reportBufferLength As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(HidClassDriver.GetInputReport(handle, reportBuffer, reportBufferLength.ToInt32()))
        End SyncLock
    End Function
#End Region

#Region "setupapi.dll"
    Public Shared Function SetupDiGetClassDevs(ByVal classGuid As IntPtr, ByVal enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal flags As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            ' The enumerator, window and flags arguments are ignored, so the set always holds just
            ' the present interfaces of the requested class, whatever DIGCF flags are passed.
            Return HidClassDriver.GetClassDevs(classGuid)
        End SyncLock
    End Function

    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal deviceInfoSet As IntPtr, ByVal deviceInfoData As IntPtr, ByVal interfaceClassGuid As IntPtr, ByVal memberIndex As IntPtr, ByVal deviceInterfaceData As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(HidClassDriver.EnumDeviceInterfaces(deviceInfoSet, interfaceClassGuid, memberIndex.ToInt32(), deviceInterfaceData))
        End SyncLock
    End Function

    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal deviceInfoSet As IntPtr, ByVal deviceInterfaceData As IntPtr, ByVal deviceInterfaceDetailData As IntPtr, ByVal deviceInterfaceDetailDataSize As IntPtr, ByVal requiredSize As IntPtr, ByVal deviceInfoData As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(HidClassDriver.GetDeviceInterfaceDetail(deviceInfoSet, deviceInterfaceData, deviceInterfaceDetailData, deviceInterfaceDetailDataSize.ToInt32(), requiredSize))
        End SyncLock
    End Function

    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal deviceInfoSet As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(HidClassDriver.DestroyDeviceInfoList(deviceInfoSet))
        End SyncLock
    End Function
#End Region

#Region "kernel32.dll"
    Public Shared Function CreateFile(ByVal fileName As IntPtr, ByVal desiredAccess As IntPtr, ByVal shareMode As IntPtr, ByVal securityAttributes As IntPtr, ByVal creationDisposition As IntPtr, ByVal flagsAndAttributes As IntPtr, ByVal templateFile As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return HidClassDriver.Open(Marshal.PtrToStringAuto(fileName))
        End SyncLock
    End Function

    ''' <summary>
    ''' FORMAT_MESSAGE_FROM_SYSTEM into the caller's buffer, for the error codes that this host sets.
    ''' </summary>
    Public Shared Function FormatMessage(ByVal flags As IntPtr, ByVal source As IntPtr, ByVal messageId As IntPtr, ByVal languageId As IntPtr, ByVal buffer As IntPtr, ByVal size As IntPtr, ByVal arguments As IntPtr) As IntPtr
        SetError(ERROR_SUCCESS)
        Dim Message As String
        ' Only the seven codes below get a text, and any other id fails with
        ' ERROR_MR_MID_NOT_FOUND, while Windows has texts for the whole system table. The flags
        ' are ignored as well, so FORMAT_MESSAGE_ALLOCATE_BUFFER does not allocate a buffer here.
        Select Case messageId.ToInt32()
            Case ERROR_SUCCESS : Message = "The operation completed successfully."
            Case ERROR_INVALID_FUNCTION : Message = "Incorrect function."
            Case ERROR_FILE_NOT_FOUND : Message = "The system cannot find the file specified."
            Case ERROR_INVALID_HANDLE : Message = "The handle is invalid."
            Case ERROR_INSUFFICIENT_BUFFER : Message = "The data area passed to a system call is too small."
            Case ERROR_NO_MORE_ITEMS : Message = "No more data is available."
            Case ERROR_DEVICE_NOT_CONNECTED : Message = "The device is not connected."
            Case Else
                SetError(ERROR_MR_MID_NOT_FOUND)
                Return IntPtr.Zero
        End Select
        Message &= vbCrLf
        Dim Bytes() As Byte = AutoBytes(Message)
        If Message.Length + 1 > size.ToInt32() Then
            SetError(ERROR_INSUFFICIENT_BUFFER)
            Return IntPtr.Zero
        End If
        Marshal.Copy(Bytes, 0, buffer, Bytes.Length)
        Return New IntPtr(Message.Length)
    End Function
#End Region

#Region "user32.dll"
    Public Shared Function RegisterDeviceNotification(ByVal recipient As IntPtr, ByVal notificationFilter As IntPtr, ByVal flags As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return DeviceNotifications.Register(recipient, notificationFilter, flags.ToInt32())
        End SyncLock
    End Function

    Public Shared Function UnregisterDeviceNotification(ByVal handle As IntPtr) As IntPtr
        SyncLock Gate
            SetError(ERROR_SUCCESS)
            Return Bool(DeviceNotifications.Unregister(handle))
        End SyncLock
    End Function
#End Region

#Region "ole32.dll"
    ''' <summary>
    ''' Creates the managed stand-in of a COM class and hands out the interface asked for.
    ''' </summary>
    Public Shared Function CoCreateInstance(ByVal clsid As IntPtr, ByVal outer As IntPtr, ByVal context As IntPtr, ByVal iid As IntPtr, ByVal ppv As IntPtr) As IntPtr
        SetError(ERROR_SUCCESS)
        Marshal.WriteIntPtr(ppv, IntPtr.Zero)
        Dim Instance As Object = ComClasses.Create(ReadGuid(clsid))
        If Instance Is Nothing Then Return New IntPtr(REGDB_E_CLASSNOTREG)
        Dim Unknown As IntPtr = Marshal.GetIUnknownForObject(Instance)
        Dim Result As IntPtr = IntPtr.Zero
        Dim HResult As Integer = Marshal.QueryInterface(Unknown, ReadGuid(iid), Result)
        Marshal.Release(Unknown)
        Marshal.WriteIntPtr(ppv, Result)
        Return New IntPtr(HResult)
    End Function
#End Region
End Class
