' Stand-in for the Windows device stack over the board: SetupDi enumeration of the present device
' interfaces, CreateFile on a device path, the HID class driver calls, and the FX3 firmware that
' answers the Output reports written to a device handle by HIDCommand's protocol.

Public NotInheritable Class HidClassDriver
#Region "Constants"
    Public Shared ReadOnly HidGuid As New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")
    Public Shared ReadOnly CyUsbGuid As New Guid("CDBF8987-75F1-468e-8217-97197F88F773")
    Public Const VENDOR_ID As Integer = &H2997
    Public Const REPORT_LENGTH As Integer = 65
    Public Const INPUT_BUFFERS As Integer = 32
    Public Const HIDP_STATUS_SUCCESS As Integer = &H110000
    Private Const SPINT_ACTIVE As Integer = 1

    ' FX3 commands and error codes (HIDCommand)
    Private Const HID_FX3_WRITE_CMD As Byte = 8
    Private Const HID_FX3_READ_CMD As Byte = 9
    Private Const HID_ACK As Byte = 0
    Private Const HID_BAD_CMD_NUM As Byte = 2
    Private Const HID_BAD_LENGTH As Byte = 3
    Private Const HID_BAD_ADDR As Byte = 4
    Private Const HID_NOT_SUPPORTED As Byte = 10
    Private Const HID_REG_ACCES_NOT_SUPPORTED As Byte = 11
    Private Const REG_SPI_TYPE As Byte = 2
    Private Const REG_RESET As Byte = 255
#End Region

#Region "Types"
    ''' <summary>
    ''' A handle given out by CreateFile: a file that Mono opened, so that the program's FileStream
    ''' accepts it. The program writes its Output reports into it.
    ''' </summary>
    Private Class DeviceHandle
        Public Path As String
        ''' <summary>Host side of the descriptor, kept so that it is never closed from here.</summary>
        Public Stream As FileStream
        ''' <summary>How much of the file has been answered.</summary>
        Public Answered As Long
    End Class
#End Region

#Region "Variables"
    Private Shared DeviceInfoSets As New Dictionary(Of IntPtr, List(Of KeyValuePair(Of String, Guid)))
    Private Shared NextDeviceInfoSet As Integer = &H1000
    Private Shared OpenHandles As New Dictionary(Of IntPtr, DeviceHandle)

    ''' <summary>
    ''' The firmware's Input report: the answer to the last request. Report ID 0 comes first.
    ''' </summary>
    Private Shared InputReport(REPORT_LENGTH - 1) As Byte
    ''' <summary>
    ''' Register 2, the one register 0-12 that the firmware lets the host write. A reboot clears it.
    ''' </summary>
    Private Shared SpiType As Byte
#End Region

#Region "Device interfaces"
    ''' <summary>
    ''' The device interfaces present now, path and interface class: the board's HID interface in
    ''' application mode, its CyUSB interface in bootloader mode.
    ''' </summary>
    Public Shared Function PresentInterfaces() As Dictionary(Of String, Guid)
        Dim Result As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
        Dim Current As Board = Board.Current()
        If Current Is Nothing Then Return Result
        If Current.Bootloader Then
            Result.Add("\\?\usb#vid_04b4&pid_00f3#5&1f2e3d4c&0&2#{" & CyUsbGuid.ToString() & "}", CyUsbGuid)
        Else
            Result.Add(String.Format("\\?\hid#vid_2997&pid_{0:x4}#6&2b4e7f3a&0&0000#{{{1}}}", Current.ProductId, HidGuid), HidGuid)
        End If
        Return Result
    End Function

    Public Shared Function GetClassDevs(ByVal classGuid As IntPtr) As IntPtr
        Dim ClassFilter As Guid = Shim.ReadGuid(classGuid)
        Dim List As New List(Of KeyValuePair(Of String, Guid))
        For Each Item As KeyValuePair(Of String, Guid) In PresentInterfaces()
            If Item.Value = ClassFilter Then List.Add(Item)
        Next
        NextDeviceInfoSet += 1
        DeviceInfoSets.Add(New IntPtr(NextDeviceInfoSet), List)
        Return New IntPtr(NextDeviceInfoSet)
    End Function

    ''' <summary>
    ''' Fills SP_DEVICE_INTERFACE_DATA (cbSize, InterfaceClassGuid at 4, Flags at 20, Reserved at
    ''' 24); Reserved keeps the member index for GetDeviceInterfaceDetail.
    ''' </summary>
    Public Shared Function EnumDeviceInterfaces(ByVal deviceInfoSet As IntPtr, ByVal interfaceClassGuid As IntPtr, ByVal memberIndex As Integer, ByVal deviceInterfaceData As IntPtr) As Boolean
        If Not DeviceInfoSets.ContainsKey(deviceInfoSet) Then
            Shim.SetError(Shim.ERROR_INVALID_HANDLE)
            Return False
        End If
        Dim List As List(Of KeyValuePair(Of String, Guid)) = DeviceInfoSets(deviceInfoSet)
        If memberIndex < 0 OrElse memberIndex >= List.Count OrElse List(memberIndex).Value <> Shim.ReadGuid(interfaceClassGuid) Then
            Shim.SetError(Shim.ERROR_NO_MORE_ITEMS)
            Return False
        End If
        Shim.WriteGuid(deviceInterfaceData + 4, List(memberIndex).Value)
        Marshal.WriteInt32(deviceInterfaceData, 20, SPINT_ACTIVE)
        Marshal.WriteIntPtr(deviceInterfaceData, 24, New IntPtr(memberIndex + 1))
        Return True
    End Function

    ''' <summary>
    ''' Fills SP_DEVICE_INTERFACE_DETAIL_DATA: the device path from offset 4. Without room for it,
    ''' only the required size is given, with ERROR_INSUFFICIENT_BUFFER.
    ''' </summary>
    Public Shared Function GetDeviceInterfaceDetail(ByVal deviceInfoSet As IntPtr, ByVal deviceInterfaceData As IntPtr, ByVal detailData As IntPtr, ByVal detailDataSize As Integer, ByVal requiredSize As IntPtr) As Boolean
        If Not DeviceInfoSets.ContainsKey(deviceInfoSet) Then
            Shim.SetError(Shim.ERROR_INVALID_HANDLE)
            Return False
        End If
        Dim Index As Integer = Marshal.ReadIntPtr(deviceInterfaceData, 24).ToInt32() - 1
        Dim Path() As Byte = Shim.AutoBytes(DeviceInfoSets(deviceInfoSet)(Index).Key)
        If requiredSize <> IntPtr.Zero Then Marshal.WriteInt32(requiredSize, 4 + Path.Length)
        If detailData = IntPtr.Zero OrElse detailDataSize < 4 + Path.Length Then
            Shim.SetError(Shim.ERROR_INSUFFICIENT_BUFFER)
            Return False
        End If
        Marshal.Copy(Path, 0, detailData + 4, Path.Length)
        Return True
    End Function

    Public Shared Function DestroyDeviceInfoList(ByVal deviceInfoSet As IntPtr) As Boolean
        If Not DeviceInfoSets.Remove(deviceInfoSet) Then
            Shim.SetError(Shim.ERROR_INVALID_HANDLE)
            Return False
        End If
        Return True
    End Function
#End Region

#Region "OpenHandles"
    ''' <summary>
    ''' CreateFile on a present device path: a new file, opened by Mono and unlinked at once, whose
    ''' descriptor is the handle.
    ''' </summary>
    Public Shared Function Open(ByVal path As String) As IntPtr
        If path Is Nothing OrElse Not PresentInterfaces().ContainsKey(path) Then
            Shim.SetError(Shim.ERROR_FILE_NOT_FOUND)
            Return New IntPtr(-1)
        End If
        Dim FileName As String = IO.Path.GetTempFileName()
        Dim Stream As New FileStream(FileName, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        File.Delete(FileName)
        Dim Handle As IntPtr = Stream.SafeFileHandle.DangerousGetHandle()
        ' The program owns the descriptor from now on: its FileStream or SafeFileHandle closes it.
        GC.SuppressFinalize(Stream)
        Stream.SafeFileHandle.SetHandleAsInvalid()
        ' A descriptor number comes back only after the program has closed the earlier one.
        OpenHandles(Handle) = New DeviceHandle With {.Path = path, .Stream = Stream}
        Return Handle
    End Function

    ''' <summary>
    ''' The board behind a HID handle, or Nothing (with the last error set) when the handle is not a
    ''' device handle or its device is gone.
    ''' </summary>
    Public Shared Function Device(ByVal handle As IntPtr) As Board
        If Not OpenHandles.ContainsKey(handle) Then
            Shim.SetError(Shim.ERROR_INVALID_HANDLE)
            Return Nothing
        End If
        Dim Interfaces As Dictionary(Of String, Guid) = PresentInterfaces()
        If Not Interfaces.ContainsKey(OpenHandles(handle).Path) Then
            Shim.SetError(Shim.ERROR_DEVICE_NOT_CONNECTED)
            Return Nothing
        End If
        If Interfaces(OpenHandles(handle).Path) <> HidGuid Then
            Shim.SetError(Shim.ERROR_INVALID_FUNCTION)
            Return Nothing
        End If
        Return Board.Current()
    End Function
#End Region

#Region "HID class"
    ''' <summary>
    ''' HIDD_ATTRIBUTES: Size, VendorID at 4, ProductID at 6, VersionNumber at 8.
    ''' </summary>
    Public Shared Function GetAttributes(ByVal handle As IntPtr, ByVal attributes As IntPtr) As Boolean
        Dim Current As Board = Device(handle)
        If Current Is Nothing Then Return False
        Marshal.WriteInt16(attributes, 4, CShort(VENDOR_ID))
        Marshal.WriteInt16(attributes, 6, CShort(Current.ProductId))
        Marshal.WriteInt16(attributes, 8, CShort((Current.FirmwareMajor << 8) Or Current.FirmwareMinor))
        Return True
    End Function

    ''' <summary>
    ''' HIDP_CAPS of the board's vendor-defined collection: 65-byte Input and Output reports.
    ''' </summary>
    Public Shared Sub GetCaps(ByVal capabilities As IntPtr)
        Marshal.Copy(New Byte(63) {}, 0, capabilities, 64)
        Marshal.WriteInt16(capabilities, 0, 1)                      ' Usage
        Marshal.WriteInt16(capabilities, 2, CShort(-256))           ' UsagePage FF00
        Marshal.WriteInt16(capabilities, 4, REPORT_LENGTH)          ' InputReportByteLength
        Marshal.WriteInt16(capabilities, 6, REPORT_LENGTH)          ' OutputReportByteLength
        Marshal.WriteInt16(capabilities, 44, 1)                     ' NumberLinkCollectionNodes
    End Sub

    ''' <summary>
    ''' The firmware answers the Output reports written to the handle since the last call, then the
    ''' last answer is returned as the Input report.
    ''' </summary>
    Public Shared Function GetInputReport(ByVal handle As IntPtr, ByVal reportBuffer As IntPtr, ByVal reportBufferLength As Integer) As Boolean
        Dim Current As Board = Device(handle)
        If Current Is Nothing Then Return False
        Dim Opened As DeviceHandle = OpenHandles(handle)
        Using Reader As New FileStream("/proc/self/fd/" & handle.ToString(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim Report(REPORT_LENGTH - 1) As Byte
            Reader.Position = Opened.Answered
            Do While Reader.Length - Opened.Answered >= REPORT_LENGTH
                Reader.Read(Report, 0, REPORT_LENGTH)
                Opened.Answered += REPORT_LENGTH
                Answer(Current, Report)
            Loop
        End Using
        Marshal.Copy(InputReport, 0, reportBuffer, Math.Min(reportBufferLength, REPORT_LENGTH))
        Return True
    End Function
#End Region

#Region "FX3 firmware"
    ''' <summary>
    ''' Answers one request: report ID, message ID, command, count of the bytes after it, register
    ''' [, value]. The answer is message ID, command, count (1 + data bytes), error code, data.
    ''' </summary>
    Private Shared Sub Answer(ByVal current As Board, ByVal report() As Byte)
        Dim Command As Byte = report(2)
        Dim Count As Byte = report(3)
        Dim Register As Byte = report(4)
        Dim Value As Byte = 0
        Dim Code As Byte
        Select Case Command
            Case HID_FX3_READ_CMD
                Code = If(Count = 1, ReadRegister(current, Register, Value), HID_BAD_LENGTH)
            Case HID_FX3_WRITE_CMD
                Code = If(Count = 2, WriteRegister(Register, report(5)), HID_BAD_LENGTH)
            Case Else
                Code = HID_BAD_CMD_NUM
        End Select
        Array.Clear(InputReport, 0, REPORT_LENGTH)
        InputReport(1) = report(1)
        InputReport(2) = Command
        InputReport(3) = 1
        InputReport(4) = Code
        If Command = HID_FX3_READ_CMD AndAlso Code = HID_ACK Then
            InputReport(3) = 2
            InputReport(5) = Value
        End If
    End Sub

    Private Shared Function ReadRegister(ByVal current As Board, ByVal register As Byte, ByRef value As Byte) As Byte
        If register >= 5 AndAlso register <= 11 AndAlso Not current.HdmiReceiver Then Return HID_NOT_SUPPORTED
        Select Case register
            Case 0 : value = CByte(current.FirmwareMajor And &HFF)
            Case 1 : value = CByte(current.FirmwareMinor And &HFF)
            Case REG_SPI_TYPE : value = SpiType
            Case 3 : value = CByte(current.Fpga And &HFF)
            Case 4 : value = CByte(current.Status And &HFF)
            Case 5 : value = CByte((current.Width >> 8) And &HFF)
            Case 6 : value = CByte(current.Width And &HFF)
            Case 7 : value = CByte((current.Height >> 8) And &HFF)
            Case 8 : value = CByte(current.Height And &HFF)
            Case 9 : value = CByte((current.FrameRate >> 8) And &HFF)
            Case 10 : value = CByte(current.FrameRate And &HFF)
            Case 11 : value = CByte(If(current.Locked, 1, 0))
            Case 12 : value = CByte(current.Edid And &HFF)
            Case REG_RESET : Return HID_REG_ACCES_NOT_SUPPORTED
            Case Else : Return HID_BAD_ADDR
        End Select
        Return HID_ACK
    End Function

    ''' <summary>
    ''' Register 2 takes the value; the other registers 0-12 are read-only. Writing 1 to register
    ''' 255 restarts the board.
    ''' </summary>
    Private Shared Function WriteRegister(ByVal register As Byte, ByVal value As Byte) As Byte
        Select Case register
            Case REG_SPI_TYPE
                SpiType = value
            Case 0 To 12
                Return HID_REG_ACCES_NOT_SUPPORTED
            Case REG_RESET
                If value = 1 Then
                    SpiType = 0
                    Board.Reboot()
                End If
            Case Else
                Return HID_BAD_ADDR
        End Select
        Return HID_ACK
    End Function
#End Region
End Class
