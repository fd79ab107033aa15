Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports CyUSB
Imports Microsoft.Win32.SafeHandles
Imports VBLibraries.Utils
Imports Debug = System.Diagnostics.Debug

Friend Class FrmMain
#Region "Constant"
    Private Const MAXIMUM_NUMBER_OF_LINE As ULong = 50000
    Private Const DISPLAY_DEBUG_ON_TEXT_BOX As Boolean = False

    Public ReadOnly ALLOWED_DEVICE As Guid = VideoInterfaceModule.CLSID_GENIE1080P  'currently only 1080p desing work
    Public Const SYRILIA_PNPID As String = "USB\VID_2997&PID_0001"
    Public Const SYRILIA_4K_PNPID As String = "USB\VID_2997&PID_0004"
#End Region

#Region "Variables"
    'When a boot loader is detected, behavior are slightly different. (Boot mode use the CYPress Devices set
    Private BootDetected As Boolean = False

    'Cypress related declarations
    Private usbDevices As USBDeviceList
    Private myDevice As CyUSBDevice
#End Region

#Region "Variables Generic Interface Tester"
    Private CyDeviceProgrammingInProgress As Boolean = False

    ' Dbt variables
    Private deviceNotificationHandle As IntPtr

    ' File I/O variables
    Private exclusiveAccess As Boolean

    ' FileStream variables
    Private fileStreamdevicedata As FileStream

    ' HID declarations
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private transferInProgress As Boolean = False
    Private writeHandle As SafeFileHandle

    Private MyDebugging As New Debugging
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid

    'Timer to manage the report reception
    Private Shared tmrReadTimeout As Timers.Timer
    Private Shared tmrContinuousDataCollect As Timers.Timer

    Friend FrmMy As FrmMain

    Private CommandBuilder As New HIDCommand
#End Region

#Region "Variables Specifics"
    Private EnableLog As Boolean = True

    Private ReadOnly US3VendorId As String = "2997"
    Private ReadOnly US3ProductId As String = "0001"
    Private ReadOnly US34KProductId As String = "0004"

    ''' <summary>
    ''' The IDs are parsed as hexadecimal, so "2997" becomes 0x2997 = 10647, which is compared
    ''' directly with the VendorID from HidD_GetAttributes.
    ''' </summary>
    Private ReadOnly myVendorID As Integer = Integer.Parse(US3VendorId, Globalization.NumberStyles.AllowHexSpecifier)
    Private ReadOnly myProductID As Integer = Integer.Parse(US3ProductId, Globalization.NumberStyles.AllowHexSpecifier)
    Private ReadOnly my4KProductID As Integer = Integer.Parse(US34KProductId, Globalization.NumberStyles.AllowHexSpecifier)
    'Flag to prevent debug output while the timers poll the device
    Private EnableDebugConsoleWrite As Boolean = True

#End Region

#Region "Types and Methode"

#Region "Types"
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)
    Private Delegate Sub AddStringToLog1Delegate(LineToLog As String, myTextColor As Color)

    Private Delegate Sub enableButtonDelegate(ByVal Button As Button, ByVal Enable As Boolean)
    Private Delegate Sub enableComboBOxDelegate(ByVal cbx As ComboBox, ByVal Enable As Boolean)

    Public Enum RequestType
        Read
        Write
        Unspecified
    End Enum
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        CommandBuilder = New HIDCommand
    End Sub

#Region "Methods Generic Interface"
    Private Sub AddStringToLog1(Line As String, Color As Color)

        Try
            If EnableLog Then
                If Not RichTextBox1.InvokeRequired Then
                    With RichTextBox1
                        ' The limit is checked against the character count of the text, not a line
                        ' count. Past 50000 characters, the whole log is cleared before the new
                        ' entry is added.
                        If Len(.Text) > MAXIMUM_NUMBER_OF_LINE Then .Text = ""
                        ' Each part is formatted once inserted: Mono's RichTextBox ignores a format
                        ' set at the caret.
                        Dim Start As Integer = Len(.Text)
                        .SelectionStart = Len(.Text)
                        .SelectedText = BaseUtility.Time.DisplayComputerTime(True, ":"c) & ": "
                        .Select(Start, Len(.Text) - Start)
                        .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
                        ' The timestamp is always bold black, whatever colour the caller passed;
                        ' that colour applies only to the line text.
                        .SelectionColor = Color.Black
                        Start = Len(.Text)
                        .SelectionStart = Len(.Text)
                        .SelectedText = Line & ControlChars.CrLf
                        .Select(Start, Len(.Text) - Start)
                        .SelectionColor = Color
                        .SelectionFont = New Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
                        .SelectionStart = Len(.Text)
                        .ScrollToCaret()
                    End With
                Else
                    ' From another thread, the call reposts itself to the UI thread with
                    ' BeginInvoke and returns at once. Entries posted this way keep their order,
                    ' but they may appear after the caller has moved on.
                    RichTextBox1.BeginInvoke(New AddStringToLog1Delegate(AddressOf AddStringToLog1), Line, Color)
                End If
            End If
        Catch e As Exception
            MsgBox(e.ToString)
        End Try
    End Sub

    Private Sub enableButton(ByVal Button As Button, ByVal Enable As Boolean)
        Try
            ' Off the UI thread, the call reposts itself through BeginInvoke, so the change takes
            ' effect later.
            If Not (Button Is Nothing) AndAlso Not Button.InvokeRequired Then
                Button.Enabled = Enable
            Else
                Button.BeginInvoke(New enableButtonDelegate(AddressOf enableButton), Button, Enable)
            End If
        Catch e As Exception
            MsgBox(e.ToString)
        End Try
    End Sub
    Private Sub enableComboBox(ByVal cbx As ComboBox, ByVal Enable As Boolean)
        Try
            If Not (cbx Is Nothing) AndAlso Not cbx.InvokeRequired Then
                cbx.Enabled = Enable
            Else
                cbx.BeginInvoke(New enableComboBOxDelegate(AddressOf enableComboBox), cbx, Enable)
            End If
        Catch e As Exception
            MsgBox(e.ToString)
        End Try
    End Sub

    ''' <summary>
    '''     Handler for the read timer elapsed event.
    ''' </summary>

    Private Sub OnReadTimeout(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        ' This runs on the UI thread because Startup sets SynchronizingObject. A timeout closes
        ' the stream and the handle, so the next transfer has to find the device again.
        AddStringToLog1("The attempt to read a report timed out.", Color.Black)
        CloseCommunications()
        tmrReadTimeout.Stop()
    End Sub


    ''' <summary>
    '''     Enable or disable command buttons.
    ''' </summary>
    ''' <param name="Enable"> True to enable, False to disable. </param>

    Private Sub EnableControl(ByVal Enable As Boolean)
        enableButton(btnSend, Enable)
        enableButton(btnReceive, Enable)
        enableButton(btnGetFX3Register, Enable)
        enableButton(btnSetFX3Register, Enable)

    End Sub

    Friend Sub OnDeviceChange(ByVal m As Message)
        Try

            ' The WParam value identifies what is occurring.
            Select Case True
                ' Select Case True takes the first case whose test is true. The three WParam
                ' values are distinct, so the order of the cases does not matter.
                Case m.WParam.ToInt32 = DeviceManagement.DBT_DEVICEARRIVAL ' 0x8000
                    DebugWriteLine("A device has been attached.")
                    If MyDeviceManagement.DeviceNameMatch(m, myDevicePathName) Then _
                    AddStringToLog1("My device attached.", Color.Black)
                    IsSYRILIAPresent() 'reset the Windows Device list
                Case m.WParam.ToInt32 = DeviceManagement.DBT_DEVICEREMOVECOMPLETE ' 0x8004

                    ' If WParam contains DBT_DEVICEREMOVECOMPLETE, 
                    ' a device has been removed.

                    DebugWriteLine("A device has been removed.")

                    ' Find out if it's the device we're communicating with.
                    If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                        AddStringToLog1("My device removed.", Color.Black)
                        ' FrmMy is this form once Load has run, so this clears the same flag that
                        ' FindTheHid sets.
                        FrmMy.myDeviceDetected = False
                    End If

                    If Not IsSYRILIAPresent() Then

                    End If


                Case m.WParam.ToInt32 = DeviceManagement.DBT_DEVNODES_CHANGED ' 7

                    ' If WParam contains DBT_DEVNODES_CHANGED, 
                    ' a device has been attached or removed.

                    Console.WriteLine("A device has node changed.")

            End Select
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    '''     Use SetupDi API functions to retrieve the device path name of an
    '''     attached device that belongs to a device interface class.
    ''' </summary>
    ''' <param name="logOndiscoveryOnly">Set to true to skip logging when no device is found</param>
    ''' <returns> True if a device is found. False if not. </returns>

    Private Function FindTheHid(Optional ByVal logOndiscoveryOnly As Boolean = False) As Boolean

        Dim Result As Boolean
        Dim DevicePathName(127) As String
        Dim HidGuid As Guid
        Dim InputReportBuffer As Byte() = Nothing
        Dim OutputReportBuffer As Byte() = Nothing


        Try
            ' The stream and handle of an earlier connection are closed, controls are disabled and
            ' the detected flag is cleared first, so every path that finds nothing leaves the form
            ' in the disconnected state.
            CloseCommunications()

            ' ***
            ' API function: 'HidD_GetHidGuid

            ' Purpose: Retrieves the interface class GUID for the HID class.

            ' Accepts: 'A System.Guid object for storing the GUID.

            ' Returns: Nothing

            ' ***

            Hid.HidD_GetHidGuid(HidGuid)

            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & HidGuid.ToString())

            ' ***
            ' API function

            ' summary: Retrieves a list of all DevicePathNames for HIDs 

            ' Accepts: 
            '             a System.Guid object containing the GUID, an 
            '             array to hold the DevicePathNames, and the array's length. 

            ' Returns: True if any devices are found. False if not. 
            ' ***

            Result = MyDeviceManagement.FindDeviceFromGuid(HidGuid, DevicePathName)

            ' Find out if the device is connected.
            If (Result) Then
                ' The loop examines entries in order and stops at the first match, or after all
                ' 128 slots of DevicePathName. On a match, hidHandle stays open without read or
                ' write access until it is reopened below.
                Dim Count As Integer = 0 'Will hold the device number of the device that belong to my GUID device class
                'check each device to see if it's our device.

                Do
                    ' ***
                    ' API function:

                    ' CreateFile

                    ' Purpose: 
                    '  Retrieves a handle to a device.

                    ' Accepts:
                    ' A device path name returned by SetupDiGetDeviceInterfaceDetail 
                    ' the type of access requested (read/write). 
                    ' FILE_SHARE options
                    ' lpSecurityAttributes
                    ' disposition options
                    ' file attributes
                    ' handle to a template file

                    ' Returns: a handle without read or write access. 
                    ' This enables obtaining information about all HIDs, 
                    ' even system keyboards and mice. 
                    ' Separate handles are used for reading and writing.
                    ' ***

                    hidHandle = FileIO.CreateFile(
                     DevicePathName(Count),
                     0,
                     FileIO.FileShare.FILE_SHARE_READ Or
                     FileIO.FileShare.FILE_SHARE_WRITE,
                     IntPtr.Zero,
                     FileIO.CreationDisposition.OPEN_EXISTING, 0, 0)

                    DebugWriteLine(MyDebugging.ResultOfAPICall("CreateFile"))
                    DebugWriteLine("  Returned handle: " & hidHandle.ToString())

                    If Not hidHandle.IsInvalid Then
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        ' ***
                        ' API function
                        ' 'HidD_GetAttributes'

                        ' Purpose: retrieves a 'HidD_ATTRIBUTES structure containing the Vendor ID, 
                        '   Product ID, and Product Version Number for a device. 

                        ' Accepts: A handle returned by CreateFile and a 'HidD_ATTRIBUTES structure. 

                        ' Returns: True on success, False on failure.
                        ' ***

                        Result = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                        ' Product IDs 0001 and 0004 under vendor 2997 are both accepted;
                        ' isDevicePresent applies the same test.
                        If (Result) Then
                            DebugWriteLine("  HIDD_ATTRIBUTES structure filled without error.")
                            DebugWriteLine("  Structure size: " & MyHid.DeviceAttributes.Size)
                            DebugWriteLine("  Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                            DebugWriteLine("  Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                            DebugWriteLine("  Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))

                            ' Find out if the device matches the one we're looking for.

                            If (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = myProductID) _
                                Or (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = my4KProductID) Then
                                DebugWriteLine("  My device detected")

                                ' Display the information in form's log box.
                                ' *
                                AddStringToLog1("Device detected:", Color.Black)
                                AddStringToLog1("  Vendor ID = " & Hex(MyHid.DeviceAttributes.VendorID), Color.Black)
                                AddStringToLog1("  Product ID = " & Hex(MyHid.DeviceAttributes.ProductID), Color.Black)

                                myDeviceDetected = True
                                ' Save the DevicePathName for OnDeviceChange().
                                myDevicePathName = DevicePathName(Count)
                                EnableControl(True)
                                Timer2.Enabled = True
                            Else

                                ' It's not a match, so close the handle.

                                myDeviceDetected = False
                                hidHandle.Close()
                                ' Each non-matching device stops Timer2; a later match in the same
                                ' scan starts it again.
                                Timer2.Enabled = False
                            End If
                        Else

                            ' There was a problem in retrieving the information.

                            DebugWriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                            myDeviceDetected = False
                            hidHandle.Close()

                        End If
                    End If
                    ' Keep looking until we find the device or there are no devices left to examine.
                    Count += 1

                Loop Until myDeviceDetected Or (Count = DevicePathName.Length)

            End If

            If myDeviceDetected Then
                ' Register for notifications about the device, in place of an earlier registration.
                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
                Result = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, FrmMy.Handle, HidGuid, deviceNotificationHandle)
                DebugWriteLine("RegisterForDeviceNotifications = " & Result)

                ' Learn the capabilities of the device.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                ' Result now holds the registration outcome. The read/write reopen, the FileStream
                ' and the flush happen only when registration succeeded.
                If Result Then
                    AddStringToLog1("MyHid.Capabilities.OutputReportByteLength = " & CStr(MyHid.Capabilities.OutputReportByteLength), Color.Black)

                    ' Get the Usage and Usage Page for Windows 2000/XP.
                    hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                    ' Get the input report buffer size.
                    GetInputReportBufferSize()

                    ' Close the handle and reopen it with read/write access.
                    hidHandle.Close()
                    hidHandle = FileIO.CreateFile(
                                                    myDevicePathName,
                                                    FileIO.GenericRights.GENERIC_READ Or FileIO.GenericRights.GENERIC_WRITE,
                                                    FileIO.FileShare.FILE_SHARE_READ Or FileIO.FileShare.FILE_SHARE_WRITE,
                                                    IntPtr.Zero,
                                                    FileIO.CreationDisposition.OPEN_EXISTING, 0, 0)

                    ' A failed read/write open leaves only Feature report access. exclusiveAccess
                    ' records that, and no FileStream is created.
                    If hidHandle.IsInvalid Then
                        exclusiveAccess = True
                        AddStringToLog1("The device is a system " & hidUsage & ".", Color.Black)
                        AddStringToLog1(
                                "Windows 2000 and Windows XP obtain exclusive access to Input and Output reports for this devices.",
                                Color.Black)
                        AddStringToLog1("Applications can access Feature reports only.", Color.Black)
                    Else
                        If MyHid.Capabilities.InputReportByteLength > 0 Then
                            ' The stream is created only when the device has Input reports, and
                            ' its buffer is sized to one report. It wraps hidHandle, so closing
                            ' the stream also closes the handle.
                            Array.Resize(InputReportBuffer, CInt(MyHid.Capabilities.InputReportByteLength))

                            ' Open a FileStream to the device to receive reports.

                            fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, InputReportBuffer.Length,
                                                                  False)
                        End If
                        If MyHid.Capabilities.OutputReportByteLength > 0 Then
                            Array.Resize(OutputReportBuffer, CInt(MyHid.Capabilities.OutputReportByteLength))
                        End If
                        ' Flush any waiting reports in the input buffer. (optional)
                        MyHid.FlushQueue(hidHandle)
                        Timer2.Enabled = True
                    End If
                End If
                ' Without a FileStream on its handle no report can be written or read, so the
                ' device is closed again and the function returns False.
                If Not hidHandle.IsInvalid AndAlso (fileStreamdevicedata Is Nothing OrElse Not fileStreamdevicedata.CanWrite) Then
                    CloseCommunications()
                    Timer2.Enabled = False
                End If
            Else
                ' The device wasn't detected.
                If Not logOndiscoveryOnly Then AddStringToLog1("Device not found.", Color.Black)
                DebugWriteLine(" Device not found.")

            End If

            Return myDeviceDetected

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function

    ''' <summary>
    '''     Check whether a matching HID device is currently attached.
    ''' </summary>
    ''' <returns> True if a device is found. False if not. </returns>

    Private Function isDevicePresent() As Boolean

        Dim Result As Boolean
        Dim DevicePathName(127) As String
        Dim HidGuid As Guid
        Dim DeviceHandle As SafeFileHandle = Nothing
        Dim Count As Integer
        Dim AttributesRead As Boolean

        Try
            Hid.HidD_GetHidGuid(HidGuid)

            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & HidGuid.ToString())

            Result = MyDeviceManagement.FindDeviceFromGuid(HidGuid, DevicePathName)

            If Result Then
                Count = 0

                Do
                    DeviceHandle = FileIO.CreateFile(
                     DevicePathName(Count),
                     0,
                     FileIO.FileShare.FILE_SHARE_READ Or
                     FileIO.FileShare.FILE_SHARE_WRITE,
                     IntPtr.Zero,
                     FileIO.CreationDisposition.OPEN_EXISTING, 0, 0)

                    If Not DeviceHandle.IsInvalid Then
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)
                        AttributesRead = Hid.HidD_GetAttributes(DeviceHandle, MyHid.DeviceAttributes)

                        If AttributesRead Then
                            If (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = myProductID) _
                                Or (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = my4KProductID) Then
                                Return True
                            End If
                            DeviceHandle.Close()
                        Else
                            DeviceHandle.Close()
                        End If
                    End If
                    Count += 1

                Loop Until Count = DevicePathName.Length
            End If

            Return False

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        Finally
            ' The Finally also runs after Return True, so the handle used for the match is always
            ' closed and this function never leaves a handle open. MyHid.DeviceAttributes keeps
            ' the attributes of the last device examined, and callers format those into the device
            ' label.
            If DeviceHandle IsNot Nothing Then DeviceHandle.Close()
        End Try

    End Function

    Private Sub cmdFindDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
        Try
            FindTheHid()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        Finally
            If Not myDeviceDetected Then
            End If

        End Try
    End Sub
    ''' <summary>
    '''     Close the HID device, FileStreams and pending Async transfers.
    ''' </summary>

    Private Sub CloseCommunications()

        ' The stream wraps hidHandle, so it is closed first. A second Close on a SafeHandle that
        ' is already closed has no effect.
        If fileStreamdevicedata IsNot Nothing Then fileStreamdevicedata.Close()
        If hidHandle IsNot Nothing AndAlso Not hidHandle.IsInvalid Then hidHandle.Close()
        EnableControl(False)

        myDeviceDetected = False

    End Sub

    Private Sub DeviceHasChanged()
        Try
            If myDeviceDetected Then
                ' The device is still connected, 
                ' so unregister to receive notifications
                ' about any other devices ending.
                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            End If

            myDeviceDetected = False

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    '''     Send an Output report.
    ''' </summary>

    Private Sub SendReports()

        Dim HexString As String
        Dim Index As Integer
        Dim OutputReportBuffer As Byte() = Nothing
        Dim Result As Boolean

        Dim Outputtext As String
        Try
            Result = False

            ' Don't attempt to send an Output report if the HID has no Output report.
            ' *
            If hidHandle.IsInvalid = False Then
                If MyHid.Capabilities.OutputReportByteLength > 0 Then

                    ' Set the size of the Output report buffer.

                    Array.Resize(OutputReportBuffer, CInt(MyHid.Capabilities.OutputReportByteLength))

                    ' Store the Report ID.

                    ' The first byte of the buffer must contain the Report ID. For devices
                    ' that don't use multiple report IDs, set the buffer's first byte to 0.

                    OutputReportBuffer(0) = &H0

                    ' Store the received text in the Output report buffer.

                    Dim TempStr As String = BaseUtility.RemoveSpace(txtSendBytes.Text)

                    If Not BaseUtility.IsHexadecimalString(TempStr.ToUpper()) Then
                        MsgBox("Invalid hexadecimal string")
                        Exit Sub
                    End If

                    Dim dataBytes As Byte() = BaseUtility.Convert.StringOfHexToByteArray(TempStr.ToUpper)
                    ' Data goes after the report ID byte and is cut to fit. With a 65-byte report,
                    ' at most 64 bytes are copied, and shorter input leaves the remaining bytes at
                    ' zero, so a full-length report is always written.
                    Dim dataBytesMaxByte = OutputReportBuffer.Length - 1
                    If dataBytes.Length < dataBytesMaxByte Then dataBytesMaxByte = dataBytes.Length

                    Array.Copy(dataBytes, 0, OutputReportBuffer, 1, dataBytesMaxByte)

                    ' Write a report.
                    ' *
                    ' Use a FileStream to write a report.
                    ' Uses a FileStream created on an output file handle.

                    ' ***
                    ' API function: 'FileStream.Write
                    ' 'Purpose: write an Output report to a USB device.
                    ' 'Accepts: an array containing the report without the report ID and a 
                    ' 'System.Int32 representing the offset from the beginning of the buffer where writing begins.
                    ' 'The buffer contains the report ID, the report data, and any required 
                    ' 'padding up to the Output report length. The offset is always zero.
                    ' 'Notes: 
                    ' 'This method writes 'OutputReportByteLength bytes from buffer to this stream.
                    ' 'OutputReportByteLength is the Windows API's Capabilities structure that contains
                    ' 'a device's input and output report byte lengths. For an exclusive access device, 
                    ' 'OutputReportByteLength includes one byte for the report ID. For a non-exclusive access device, 
                    ' 'OutputReportByteLenght doesn't include a byte for the report ID.  

                    ' *
                    ' A IOException is thrown if an I/O error has occurred, such as the device is no longer connected
                    ' *
                    If fileStreamdevicedata.CanWrite Then
                        fileStreamdevicedata.Write(OutputReportBuffer, 0, OutputReportBuffer.Length)

                        Result = True

                    Else

                        AddStringToLog1("The attempt to read an Input report has failed.", Color.Black)

                    End If
                    If Result Then

                        ' Reports successfully transferred.
                        ' *
                        If DISPLAY_DEBUG_ON_TEXT_BOX Then
                            AddStringToLog1("An Output report has been written.", Color.Black)
                            AddStringToLog1(" Output Report ID: " & String.Format("{0:X2} ", OutputReportBuffer(0)), Color.Black)
                            AddStringToLog1("An Output report has been written.", Color.Black)
                        End If

                        ' Display the buffer's contents.

                        Outputtext = "[TX]:"
                        ' Index starts at 1 so that the report ID byte is left out of the [TX]
                        ' line; the zero padding is still shown.
                        For Index = 1 To UBound(OutputReportBuffer)
                            HexString = String.Format("{0:X2}", OutputReportBuffer(Index))
                            Outputtext &= " " & HexString
                        Next
                        AddStringToLog1(Outputtext, Color.Red)


                    Else

                        AddStringToLog1("The attempt to write an Output report failed.", Color.Black)

                    End If
                Else

                    AddStringToLog1("The HID doesn't have an Output report.", Color.Black)

                End If

                Result = False

            Else

                AddStringToLog1("Invalid handle. The device is probably a system mouse or keyboard.", Color.Black)

                AddStringToLog1("No attempt to write an Output report or read an Input report was made.", Color.Black)

            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Reads one Input report by control transfer on hidHandle, without using the FileStream or the
    ''' read-timeout timer. Byte 0 is the report ID and is left out of the [RX] line.
    ''' </summary>
    Private Sub ReceivedReports()

        Dim HexString As String
        Dim Index As Integer
        Dim InputReportBuffer As Byte() = Nothing
        Dim OutputReportBuffer As Byte() = Nothing
        Dim Outputtext As String = ""
        Dim Result As Boolean
        Try
            Result = False

            ' Don't attempt to read a report if there's no device connected. 
            ' *

            If hidHandle.IsInvalid = False Then
                Result = False

                ' Don't attempt to receive Input reports if the HID has no Input Report.
                ' *
                If MyHid.Capabilities.InputReportByteLength > 0 Then

                    ' Set the size of the Input report buffer.

                    Array.Resize(InputReportBuffer, CInt(MyHid.Capabilities.InputReportByteLength))

                    ' Read a report from the device and display it in the log.
                    ' 
                    ' using GetInputReportViaControlTransfer which is more resource efficient than interrup
                    ' using general FILE.READ will require reading of blocksize unit for larger transfer
                    Result = MyHid.GetInputReportViaControlTransfer(hidHandle, InputReportBuffer)

                    If Result Then

                        ' A report has been returned. Display the report's data.

                        If DISPLAY_DEBUG_ON_TEXT_BOX Then
                            AddStringToLog1("An Input report has been read.", Color.Black)
                            AddStringToLog1(" Input Report ID: " & String.Format("{0:X2} ", InputReportBuffer(0)), Color.Black)
                            AddStringToLog1(" Input Report Data:", Color.Black)
                        End If

                        Outputtext = "[RX]:"
                        For Index = 1 To UBound(InputReportBuffer)
                            HexString = String.Format("{0:X2} ", InputReportBuffer(Index))
                            Outputtext &= " " & HexString
                        Next
                        AddStringToLog1(Outputtext, Color.Blue)


                    Else

                        AddStringToLog1("The attempt to read an Input report has failed.", Color.Black)

                    End If

                Else

                    AddStringToLog1("No attempt to read an Input report was made.", Color.Black)

                    AddStringToLog1("The HID doesn't have an Input report.", Color.Black)

                End If

            Else

                AddStringToLog1("Invalid handle. The device is probably a system mouse or keyboard.", Color.Black)

                AddStringToLog1("No attempt to write an Output report or read an Input report was made.", Color.Black)

            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' FormClosed event.
    ''' </summary>

    Private Sub frmMain_Closed(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Closed
        Try
            Shutdown()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    Private Sub usbDevices_DeviceRemoved(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        RefreshCyUSBDeviceList()
    End Sub

    Private Sub usbDevices_DeviceAdded(ByVal Sender As System.Object, ByVal e As System.EventArgs)
        RefreshCyUSBDeviceList()
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The timers are stopped here, before the Closed handler calls Shutdown, so no tick runs
        ' against closed handles.
        Timer1.Enabled = False
        Timer2.Enabled = False

    End Sub

    Private Sub frmMain_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        Try
            ' FrmMy must be set before anything that can call FindTheHid.
            FrmMy = Me

            Me.Text = My.Application.Info.AssemblyName & String.Format(" (Version {0}.{1}.{2})", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

            Startup()
            ' Timer1 is a Windows Forms timer, so its first tick cannot run until Load returns. By
            ' then usbDevices, which Timer1_Tick reaches through RefreshCyUSBDeviceList, has been
            ' created below.
            Timer1.Enabled = True

            ' The class GUID is set before the USBDeviceList is built, so that the list enumerates
            ' devices under it.
            CyConst.SetClassGuid("{CDBF8987-75F1-468e-8217-97197F88F773}")
            usbDevices = New USBDeviceList(CyConst.DEVICES_CYUSB)
            AddHandler usbDevices.DeviceAttached, AddressOf usbDevices_DeviceAdded
            AddHandler usbDevices.DeviceRemoved, AddressOf usbDevices_DeviceRemoved

            ' The attach and remove events only report later changes, so the list is read once
            ' here to cover devices that are already plugged in.
            RefreshCyUSBDeviceList()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    '''     Retrieve the input report buffer size.
    ''' </summary>

    Private Sub GetInputReportBufferSize()
        Dim numberOfInputBuffers As Integer
        Try

            ' ***
            ' API function
            ' HidD_GetNumInputBuffers

            ' Purpose: retrieves the number of input reports the host can store before the application reads them. 

            ' Accepts: a handle to a device and the Integer that will return the value.

            ' Returns: True on success, False on failure.
            ' ***

            MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    '''     Retrieve the Input report from the ReadIntFile callback if using interrupt transfers,
    '''  or from the FileStream if using control transfers.
    ''' </summary>
    ''' <param name="ar"> an object containing the Input report. </param>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)

        ' Callback for an asynchronous read. AsyncState must be the byte array passed to
        ' BeginRead, and EndRead completes the read before the buffer is used. Index 0 holds the
        ' report ID.
        Dim HexString As String
        Dim Index As Integer
        Dim InputReportBuffer As Byte() = Nothing

        Dim Outputtext As String
        Try
            ' A report has been returned from ReadAsync or ReadIntFile.

            ' Retrieve the Input report from the asynchronous call.
            ' *
            InputReportBuffer = CType(ar.AsyncState, Byte())
            ' Complete reading the report.
            '*
            fileStreamdevicedata.EndRead(ar)

            ' Stop the timeout timer.
            tmrReadTimeout.Stop()

            If (ar.IsCompleted) Then

                ' The attempt to read the report was successful.

                ' Display the report data.

                AddStringToLog1("An Input report has been read.", Color.Black)
                AddStringToLog1(" Input Report ID: " & String.Format("{0:X2} ", InputReportBuffer(0)), Color.Black)
                Outputtext = "[RX]:"
                For Index = 1 To UBound(InputReportBuffer)
                    HexString = String.Format("{0:X2} ", InputReportBuffer(Index))
                    Outputtext &= " " & HexString
                Next
                AddStringToLog1(Outputtext, Color.Blue)

            Else

                ' The attempt to read the report was unsuccessful.

                AddStringToLog1("The attempt to read an Input report has failed.", Color.Black)
                System.Diagnostics.Debug.Write("The attempt to read an Input report has failed")
            End If

            ' The flag is cleared only after the read has been logged; if an exception is raised
            ' it stays as it was.
            transferInProgress = False

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ' ********************************************************************************************
    '  Routine Description: Set up the controls and labels on the form.
    ' *******************************************************************************************/
    Private Sub InitializeDisplay()
        Try

            If Not MyHid.IsWindowsXpOrLater() Then
                AddStringToLog1("OOops We cannot force input and output reports", Color.Black)
            End If
            AddStringToLog1("***************************************************************************************", Color.Black)
            AddStringToLog1("For a more detailed event log, view debug statements in Visual Studio's Output window:",
                            Color.Black)
            AddStringToLog1("Click Build > Configuration Manager > Active Solution Configuration > Debug > Close.",
                            Color.Black)
            AddStringToLog1("Then click View > Output.", Color.Black)
            AddStringToLog1("***************************************************************************************", Color.Black)

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    Private Sub WriteToDevice()
        DebugWriteLine("")
        DebugWriteLine("***** HID Test Report *****")
        DebugWriteLine(CStr(Today) & ": " & CStr(TimeOfDay))


        Try
            'find the device if required
            If Not myDeviceDetected Then
                ' This connects on demand, so TX works without pressing Connect first.
                myDeviceDetected = FindTheHid()
            End If

            If myDeviceDetected Then
                SendReports()
            End If



        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    Private Sub ReadFromDevice()
        DebugWriteLine("")
        DebugWriteLine("***** HID Test Report *****")
        DebugWriteLine(CStr(Today) & ": " & CStr(TimeOfDay))


        Try
            'find the device if required
            If Not myDeviceDetected Then
                myDeviceDetected = FindTheHid()
            End If

            If myDeviceDetected Then
                ReceivedReports()
            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Close down the connection to the device. Used when the form is closed.
    ''' </summary>

    Private Sub Shutdown()
        Try
            CloseCommunications()

            ' Unregistering follows the close. Shutdown runs both on Disconnect and when the form
            ' closes.
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            EnableControl(False)

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub


    ''' <summary>
    '''     Make the form a plug-and-play recipient. Create a Timeout timer.
    ''' </summary>

    Private Sub Startup()
        Try
            ' A new Hid replaces the one from the field initializer. The read-timeout timer
            ' created below is Shared, so each Startup replaces the single instance used by the
            ' process.
            MyHid = New Hid()
            InitializeDisplay()

            ' Create the Timeout timer.
            tmrReadTimeout = New Timers.Timer(5000)

            ' Add an event handler.
            AddHandler tmrReadTimeout.Elapsed, AddressOf OnReadTimeout

            'This form's visual controls are on the UI thread.
            'Timer events are on a worker thread and can't access 
            'the form's controls directly. 
            'This property causes the timer to use the UI thread to run the timer event.
            tmrReadTimeout.SynchronizingObject = Me

            ' Do not automatically reset the timer.
            tmrReadTimeout.Stop()

            CommandBuilder = New HIDCommand

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    '''     Intercept Windows calls. 
    ''' </summary>
    ''' <param name="m"> the structure that contains information. </param>

    Protected Overrides Sub WndProc(ByRef m As Message)

        Try

            ' The system calls WndProc when it receives a Windows message.
            ' *

            Select Case m.Msg
                ' Device-change messages are handled here first and are still passed to the base
                ' WndProc afterwards, so default processing is kept.
                Case DeviceManagement.WM_DEVICECHANGE

                    ' Call OnDeviceChange to handle the WM_DEVICECHANGE message.

                    OnDeviceChange(m)
            End Select

            ' Let the base form's WndProc handle the message.

            MyBase.WndProc(m)

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    '''     Display exception information.
    ''' </summary>
    ''' <param name="moduleName"> the module where the exception occurred. </param>
    ''' <param name="e"> the exception </param>

    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)

        Dim errorMessage, caption As String
        errorMessage = "Exception: " & e.Message & ControlChars.CrLf &
            "Module: " & moduleName & ControlChars.CrLf &
            "Method: " & e.TargetSite.Name

        caption = "Unexpected Exception"

        ' Display information.
        ' *
        MessageBox.Show(errorMessage, caption, MessageBoxButtons.OK)

        ' Also log the exception to the Trace listeners.
        ' *
        Debug.Write(errorMessage)

    End Sub

#End Region

#Region "Methodes"

    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        Try

            EnableControl(False)
            WriteToDevice()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw

        Finally
            ' The buttons are re-enabled whatever the outcome, including when no device was found.
            EnableControl(True)
        End Try
    End Sub

    Private Sub btnReceive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReceive.Click
        Try
            EnableControl(False)
            ReadFromDevice()
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        Finally
            EnableControl(True)
        End Try
    End Sub

    Private Sub btnDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDisconnect.Click
        Try
            ' Timer2 is stopped before the handles close, so no poll runs against a closed stream.
            Timer2.Enabled = False

            Shutdown()

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    '''     Send an Output report.
    ''' </summary>
    ''' <param name="ReportByte">The data to be sent</param>
    ''' <returns>True if the Transfer is a success</returns>
    Private Function SendReports(ByVal ReportByte As Byte()) As Boolean
        Dim HexString As String
        Dim Index As Integer
        Dim OutputReportBuffer As Byte() = Nothing
        Dim Result As Boolean
        Dim Message As String
        Try
            Result = False

            ' Don't attempt to send an Output report if the HID has no Output report.
            ' *
            If ReportByte Is Nothing OrElse ReportByte.Length < 1 Then
                ' A missing or empty command is refused before the handle is touched.
                Return False
            End If
            If hidHandle.IsInvalid = False Then
                If MyHid.Capabilities.OutputReportByteLength > 0 Then

                    ' Set the size of the Output report buffer.

                    Array.Resize(OutputReportBuffer, CInt(MyHid.Capabilities.OutputReportByteLength))

                    ' Store the Report ID.

                    ' The first byte of the buffer must contain the Report ID. For devices
                    ' that don't use multiple report IDs, set the buffer's first byte to 0.

                    OutputReportBuffer(0) = &H0

                    ' Store the data in the Output report buffer.

                    Dim dataBytesMaxByte = OutputReportBuffer.Length - 1
                    ' Same fitting rule as the text version: at most OutputReportByteLength − 1
                    ' bytes are copied and the rest stay zero.
                    If ReportByte.Length < dataBytesMaxByte Then dataBytesMaxByte = ReportByte.Length
                    Array.Copy(ReportByte, 0, OutputReportBuffer, 1, dataBytesMaxByte)

                    ' Write a report.
                    ' *
                    ' Use a FileStream to write a report.
                    ' Uses a FileStream created on an output file handle.

                    ' ***
                    ' API function: 'FileStream.Write
                    ' 'Purpose: write an Output report to a USB device.
                    ' 'Accepts: an array containing the report without the report ID and a 
                    ' 'System.Int32 representing the offset from the beginning of the buffer where writing begins.
                    ' 'The buffer contains the report ID, the report data, and any required 
                    ' 'padding up to the Output report length. The offset is always zero.
                    ' 'Notes: 
                    ' 'This method writes 'OutputReportByteLength bytes from buffer to this stream.
                    ' 'OutputReportByteLength is the Windows API's Capabilities structure that contains
                    ' 'a device's input and output report byte lengths. For an exclusive access device, 
                    ' 'OutputReportByteLength includes one byte for the report ID. For a non-exclusive access device, 
                    ' 'OutputReportByteLenght doesn't include a byte for the report ID.  

                    ' *
                    ' A IOException is thrown if an I/O error has occurred, such as the device is no longer connected
                    ' *
                    If fileStreamdevicedata.CanWrite Then

                        Try
                            fileStreamdevicedata.Write(OutputReportBuffer, 0, OutputReportBuffer.Length)
                            Result = True

                        Catch ex As Exception
                            Result = False
                        End Try
                    Else
                        CloseCommunications()
                        AddStringToLog1("The attempt to read an Input report has failed.", Color.Black)

                    End If
                    If Result Then

                        ' Reports successfully transferred.
                        ' *
                        AddStringToLog1("An Output report has been written.", Color.Black)
                        AddStringToLog1(" Output Report ID: " & String.Format("{0:X2} ", OutputReportBuffer(0)), Color.Black)
                        AddStringToLog1("An Output report has been written.", Color.Black)

                        ' Display the buffer's contents.

                        Message = "[TX]:"
                        For Index = 1 To UBound(OutputReportBuffer)
                            HexString = String.Format("{0:X2}", OutputReportBuffer(Index))
                            Message &= " " & HexString
                        Next
                        AddStringToLog1(Message, Color.Red)
                        Return True

                    Else

                        AddStringToLog1("The attempt to write an Output report failed.", Color.Black)

                    End If
                Else

                    AddStringToLog1("The HID doesn't have an Output report.", Color.Black)

                End If
                Result = False

            Else

                AddStringToLog1("Invalid handle. The device is probably a system mouse or keyboard.", Color.Black)

                AddStringToLog1("No attempt to write an Output report or read an Input report was made.", Color.Black)

            End If
            Return False
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function

    ''' <summary>
    '''     Read an Input report from the device, finding the device first if required.
    ''' </summary>
    ''' <param name="Answer">The data received from HID endpoint</param>
    ''' <returns> True if a report was read. False if not. </returns>

    Private Function ReadFromDevice(ByRef Answer As Byte()) As Boolean
        DebugWriteLine("")
        DebugWriteLine("***** HID Test Report *****")
        DebugWriteLine(CStr(Today) & ": " & CStr(TimeOfDay))
        ' Answer is cleared first, so the caller sees Nothing on every failure path.
        Answer = Nothing

        Try

            'find the device if required
            If Not myDeviceDetected Then
                myDeviceDetected = FindTheHid()
            End If

            If myDeviceDetected Then
                Return ReceivedReports(Answer)
            End If
            Return False
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same read as ReceivedReports, but it also returns the report data without the ID byte.
    ''' </summary>
    Private Function ReceivedReports(ByRef Answer As Byte()) As Boolean

        Dim HexString As String
        Dim Index As Integer
        Dim InputReportBuffer As Byte() = Nothing
        Dim Result As Boolean
        Dim ReceivedData As String
        Dim Length As Integer
        Try
            Result = False
            Answer = Nothing
            ' Don't attempt to read a report if there's no device connected. 
            ' *

            If hidHandle.IsInvalid = False Then
                Result = False

                ' Don't attempt to receive Input reports if the HID has no Input Report.
                ' *
                If MyHid.Capabilities.InputReportByteLength > 0 Then

                    ' Set the size of the Input report buffer.

                    Array.Resize(InputReportBuffer, CInt(MyHid.Capabilities.InputReportByteLength))

                    ' Read a report from the device and display it in the log.
                    ' 
                    ' using GetInputReportViaControlTransfer which is more resource efficient than interrup
                    ' using general FILE.READ will require reading of blocksize unit for larger transfer
                    Result = MyHid.GetInputReportViaControlTransfer(hidHandle, InputReportBuffer)

                    If Result Then

                        ' A report has been returned. Display the report's data.

                        If DISPLAY_DEBUG_ON_TEXT_BOX Then
                            AddStringToLog1("An Input report has been read.", Color.Black)
                            AddStringToLog1(" Input Report ID: " & String.Format("{0:X2} ", InputReportBuffer(0)), Color.Black)
                            AddStringToLog1(" Input Report Data:", Color.Black)
                        End If

                        ReceivedData = "[RX]:"
                        For Index = 1 To UBound(InputReportBuffer)
                            HexString = String.Format("{0:X2} ", InputReportBuffer(Index))
                            ReceivedData &= " " & HexString
                        Next
                        AddStringToLog1(ReceivedData, Color.Blue)

                        ' Answer drops the report ID, so a 65-byte Input report gives a 64-byte
                        ' Answer. A 1-byte report gives a Length of 0, and ReDim Answer(-1) yields
                        ' an empty array.
                        Length = InputReportBuffer.Length - 1
                        ReDim Answer(Length - 1)
                        Array.Copy(InputReportBuffer, 1, Answer, 0, Length)
                        Return True

                    Else

                        AddStringToLog1("The attempt to read an Input report has failed.", Color.Black)

                    End If

                Else

                    AddStringToLog1("No attempt to read an Input report was made.", Color.Black)

                    AddStringToLog1("The HID doesn't have an Input report.", Color.Black)

                End If

            Else

                AddStringToLog1("Invalid handle. The device is probably a system mouse or keyboard.", Color.Black)

                AddStringToLog1("No attempt to write an Output report or read an Input report was made.", Color.Black)

            End If
            Return False
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sends the command, then reads the reply by control transfer. If sending fails, the Try ends
    ''' without a Return and the function yields False, leaving Answer as the caller passed it. An
    ''' exception from either step ends here as a message box and False.
    ''' </summary>
    Private Function ExchangeReport(ByVal Command As Byte(), ByRef Answer As Byte()) As Boolean
        Try
            If SendReports(Command) Then
                Return ReadFromDevice(Answer)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    Private Function ValidateHexStringisByte(ByVal HexString As String, ByRef Cleanup As String) As Boolean
        Try
            Dim TmpNumber As Double
            Cleanup = BaseUtility.RemoveSpace(HexString.ToUpper())
            If Not BaseUtility.IsHexadecimalString(Cleanup) Then
                Return False
            End If
            ' Any text that fails to convert, including overflow, falls to the Catch and counts as
            ' invalid. Values above 0xFF are rejected, so "100" fails while "FF" passes.
            TmpNumber = CDbl("&H" & Cleanup)
            If TmpNumber < 0 OrElse TmpNumber > &HFF Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like ValidateHexStringisByte but takes the upper bound from the caller; the comparison
    ''' is made in Double.
    ''' </summary>
    Private Function ValidateHexStringisUnsigned(ByVal HexString As String, ByRef Cleanup As String, ByVal Max As ULong) _
        As Boolean
        Try
            Dim TmpNumber As Double
            Cleanup = BaseUtility.RemoveSpace(HexString.ToUpper())
            If Not BaseUtility.IsHexadecimalString(Cleanup) Then
                Return False
            End If
            TmpNumber = CDbl("&H" & Cleanup)
            If TmpNumber < 0 OrElse TmpNumber > Max Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    '''     Display the human usable interpretation of the report error.
    ''' </summary>
    ''' <param name="code">the HIDCommand.ErrorCode returned by the device.</param>
    Private Sub MessageBoxHIDErrorCode(ByVal code As HIDCommand.ErrorCode, Optional AccessType As RequestType = RequestType.Unspecified)
        Dim Message As String = "USB3 device return: "
        Select Case code
            Case HIDCommand.ErrorCode.HID_ACK
                Message &= "Acknoledge."
            Case HIDCommand.ErrorCode.HID_BAD_ADDR
                Message &= "Bad Address"
            Case HIDCommand.ErrorCode.HID_BAD_CMD_NUM
                Message &= "Invalid commnad number"
            Case HIDCommand.ErrorCode.HID_BAD_LENGTH
                Message &= "Invalid Primitive Length"
            Case HIDCommand.ErrorCode.HID_BUSY
                Message &= "Busy"
            Case HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
                ' Errors raised on the PC side replace the "USB3 device return:" prefix instead of
                ' appending to it, so their text is not attributed to the device.
                Message = "No response receive from HID device or answer is invalid!"
            Case HIDCommand.ErrorCode.HID_PC_EXCEPTION
                Message = "Application has encounter an unknown error"
            Case HIDCommand.ErrorCode.HID_TOO_BAD
                Message &= "Too Bad"
            Case HIDCommand.ErrorCode.HID_BAD_DATA_LENGTH
                Message &= "Bad Data request Length!"
            Case HIDCommand.ErrorCode.HID_SPI_FAIL
                Message &= "SPI communication has failed!"
            Case HIDCommand.ErrorCode.HID_I2C_NO_ANSWER
                Message &= "No answer received from target I2C device!"
            Case HIDCommand.ErrorCode.HID_I2C_COMM_FAILED
                Message &= "I2C communication has failed!"
            Case HIDCommand.ErrorCode.HID_NOT_SUPPORTED
                Message &= "This feature is currently not supported!"
            Case HIDCommand.ErrorCode.HID_REG_ACCES_NOT_SUPPORTED
                ' AccessType changes only the wording of the access-denied case.
                If AccessType = RequestType.Read Then
                    Message &= "This register cannot be read!"
                ElseIf AccessType = RequestType.Write Then
                    Message &= "This register cannot be written."
                Else
                    Message &= "This request access type is not supported."
                End If
            Case HIDCommand.ErrorCode.HID_FPGA_NOT_CONFIGURED
                Message &= "The FPGA does not appear to be configured!"
            Case Else
                Message = "Application has encounter an unknown error"

        End Select
        MsgBox(Message)
    End Sub

    ''' <summary>
    '''     Retrieve a register value embedded on FX3.
    ''' </summary>
    ''' <param name="Register">The register to be read</param>
    ''' <param name="RegisterValue">The Read Register</param>
    ''' <returns>The error Code or success</returns>
    Public Function GetFX3Register(ByVal Register As Byte, ByRef RegisterValue As Byte) As HIDCommand.ErrorCode
        Try
            Dim Packet As Byte() = CommandBuilder.BuildGetFX3Register(Register)
            Dim Answer As Byte() = Nothing
            If ExchangeReport(Packet, Answer) Then
                Dim Data As Byte() = Nothing
                Dim RetVal As HIDCommand.ErrorCode = CommandBuilder.ParseDeviceAnswer(Answer, Data)
                ' RegisterValue is written only on ACK. On any other code it keeps the caller's
                ' value, so callers must check the returned code before using it.
                If RetVal = HIDCommand.ErrorCode.HID_ACK Then
                    RegisterValue = Data(0)
                End If
                Return RetVal
            End If
            ' This covers both a failed send and a failed read; the device's own error code is
            ' available only when a reply arrived.
            Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    ''' <summary>
    '''     Write an fx3 register
    ''' </summary>
    ''' <param name="Register">The requested register</param>
    ''' <param name="Value">The value to be written</param>
    ''' <returns>The status of the command initiation</returns>
    ''' <remarks>Set.  Used to configure FX3 or FPGA Register.</remarks>
    Public Function SetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As HIDCommand.ErrorCode
        Try
            Dim Packet As Byte() = CommandBuilder.BuildSetFX3Register(Register, Value)
            Dim Answer As Byte() = Nothing
            If ExchangeReport(Packet, Answer) Then
                Return CommandBuilder.ParseDeviceAnswer(Answer)
            End If
            Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return HIDCommand.ErrorCode.HID_PC_EXCEPTION
        End Try
    End Function

    Public Function GetFrameRateFX3(ByRef frameRate As UShort) As Boolean
        Try
            frameRate = 0
            Dim Value As Byte
            Dim Code As HIDCommand.ErrorCode = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_MSB, Value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                frameRate = CUShort(Value) << 8
            Else
                Return False
            End If

            Code = GetFX3Register(HIDCommand.FX3Register.REG_FRAME_RATE_LSB, Value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                frameRate += CUShort(Value)
                Return True
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

#End Region

#Region "Events"

    Private Sub btnSetFX3Register_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnSetFX3Register.Click
        Try
            Dim RegisterText As String = ""
            Dim ValueText As String = ""
            Dim Register As Byte = 0
            Dim RegisterValue As Byte = 0

            If Not ValidateHexStringisByte(txtFX3Register.Text, RegisterText) Then
                MsgBox(
                    "Error The register must be a valid hexadecimal string from 0x00 to 0xFF")
                Return
            End If

            ' The text was validated as 0x00 to 0xFF just above, so CByte cannot overflow here.
            Register = CByte("&H" & RegisterText)
            If Not ValidateHexStringisByte(txtFX3RegisterValue.Text, ValueText) Then
                MsgBox(
                    "Error The register must be a valid hexadecimal string from 0x00 to 0xFF")
                Return
            End If

            RegisterValue = CByte("&H" & ValueText)

            Dim Code As HIDCommand.ErrorCode = SetFX3Register(Register, RegisterValue)

            If Code = HIDCommand.ErrorCode.HID_ACK Then
                'REGISTER WRITE OK
            Else
                MessageBoxHIDErrorCode(Code, RequestType.Write)
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub btnGetFX3Register_Click(ByVal sender As Object, ByVal e As EventArgs) _
        Handles btnGetFX3Register.Click
        Try
            txtFX3RegisterValue.Text = ""
            Dim RegisterText As String = ""
            Dim regValue As Byte = 0
            Dim Register As Byte = 0

            If Not ValidateHexStringisByte(txtFX3Register.Text, RegisterText) Then
                MsgBox(
                    "Error The register must be a valid hexadecimal string from 0x00 to 0xFF")
                Return
            End If

            Register = CByte("&H" & RegisterText)
            Dim Code As HIDCommand.ErrorCode = GetFX3Register(Register, regValue)

            If Code = HIDCommand.ErrorCode.HID_ACK Then
                ' The value is shown as two hex digits, the same form the Set button parses back.
                txtFX3RegisterValue.Text = String.Format("{0:X2}", regValue)
            Else
                MessageBoxHIDErrorCode(Code, RequestType.Read)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)

        End Try
    End Sub


    ''' <summary>
    ''' Polls every 500 ms for the device and drives the Connect and Disconnect buttons and Timer2.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick

        ' The previous flag values are captured before being cleared so the Finally can restore
        ' them. The empty Catch keeps an exception from escaping the tick handler.
        Dim PreviousDebugConsoleWrite As Boolean = EnableDebugConsoleWrite
        Dim PreviousHIDEnableLog As Boolean = False
        Try
            'disable the logging for evry tick timer.
            If MyHid IsNot Nothing Then
                PreviousHIDEnableLog = MyHid.EnableLog
                MyHid.EnableLog = False
            End If
            EnableDebugConsoleWrite = False
            If isDevicePresent() Then
                enableButton(btnConnect, True)
                enableButton(btnDisconnect, True)
                RefreshCyUSBDeviceList()
                ' RefreshCyUSBDeviceList may just have written "Bootloader Mode". This line
                ' overwrites it, so while the HID device answers, the label always ends up showing
                ' the IDs. The IDs come from MyHid.DeviceAttributes, which isDevicePresent has
                ' just filled from the matching device. With VendorID 0x2997 and ProductID 4 the
                ' text reads "2997-04".
                lblDeviceState.Text = String.Format("{0:X4}-{1:X2}", MyHid.DeviceAttributes.VendorID, MyHid.DeviceAttributes.ProductID)
                If myDeviceDetected Then
                    ' Timer2 follows the connection state: it runs only while FindTheHid has a
                    ' device open, even if the device is attached.
                    If Not Timer2.Enabled Then Timer2.Enabled = True
                Else
                    If Timer2.Enabled Then Timer2.Enabled = False
                End If
            Else
                If Not BootDetected Then
                End If
                ' When the device vanishes, the CyUSB list is re-read so the label can switch to
                ' "Bootloader Mode" or "Device Not Detected".
                RefreshCyUSBDeviceList()
                Timer2.Enabled = False
                EnableControl(False)
                enableButton(btnConnect, False)
                enableButton(btnDisconnect, False)
            End If
        Catch
        Finally
            EnableDebugConsoleWrite = PreviousDebugConsoleWrite
            If MyHid IsNot Nothing Then MyHid.EnableLog = PreviousHIDEnableLog
        End Try
    End Sub

    ''' <summary>
    '''     Find all attached devices that belong to myDevice's device interface class.
    ''' </summary>

    Private Sub RefreshCyUSBDeviceList()
        myDevice = Nothing
        ' Any USB Device
        BootDetected = False

        For Each cyDevice As USBDevice In usbDevices
            ' Any entry in the CyUSB list counts as bootloader mode and takes precedence over the
            ' HID check below.
            If cyDevice IsNot Nothing Then BootDetected = True
        Next

        If BootDetected Then
            lblDeviceState.Text = "Bootloader Mode"
        Else
            ' isDevicePresent also refreshes MyHid.DeviceAttributes, which the next line formats.
            If isDevicePresent() Then
                lblDeviceState.Text = String.Format("{0:X4}-{1:X2}", MyHid.DeviceAttributes.VendorID, MyHid.DeviceAttributes.ProductID)
            Else
                lblDeviceState.Text = "Device Not Detected"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every 1000 ms while a device is open and refreshes the four info labels. Each section
    ''' starts from its own default text, so a failed read shows that default rather than the old
    ''' value, except where a busy answer keeps the label unchanged.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer2.Tick
        Dim PreviousEnableLog As Boolean = EnableLog
        Dim PreviousDebugConsoleWrite As Boolean = EnableDebugConsoleWrite
        Dim PreviousHIDEnableLog As Boolean = False
        Try
            If MyHid IsNot Nothing Then
                PreviousHIDEnableLog = MyHid.EnableLog
                MyHid.EnableLog = False
            End If

            Dim major As Byte = 0
            Dim minor As Byte = 0
            Dim statusText As String = "FX3 Not Detected"
            Dim value As Byte = 0
            Dim VideoProperties As HIDCommand.VideoFormat
            ' Turning EnableLog off suppresses every terminal entry produced by the register reads
            ' during this poll. The Finally restores all three flags even when a read throws.
            EnableLog = False
            'disable the logging for every tick timer.
            EnableDebugConsoleWrite = False
            Dim Code As HIDCommand.ErrorCode = HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
            'process the firmware version check
            If isDevicePresent() Then
                Code = GetFX3Register(HIDCommand.FX3Register.VersionMajor, major)
                If Code = HIDCommand.ErrorCode.HID_ACK Then
                    Code = GetFX3Register(HIDCommand.FX3Register.VersionMinor, minor)
                    If Code = HIDCommand.ErrorCode.HID_ACK Then
                        ' The version is shown as decimal "major.minor", so registers 0 and 1
                        ' reading 1 and 12 give "1.12".
                        statusText = String.Format("{0}.{1}", major, minor)
                    End If
                End If
                Code = GetFX3Register(HIDCommand.FX3Register.GeneralRegister, value)
                If Code = HIDCommand.ErrorCode.HID_ACK Then
                    ' When bit 1 of register 4 (mask 2) is clear, the device is shown as not
                    ' initialised. For example, a value of 0x01 appends " (Device not
                    ' initialised)" to the version text.
                    If (value And 2) = 0 Then
                        If statusText = "FX3 Not Detected" Then
                            statusText = "Device not initialised"
                        Else
                            statusText &= " (Device not initialised)"
                        End If
                    End If
                End If
            End If
            ' if HID_BUSY => FX3 program application busy, we cannot read the register no change in the data to be processed.
            If Code <> HIDCommand.ErrorCode.HID_BUSY Then
                ' Code holds the result of the last read above (register 4), or the initial
                ' no-response value when the device is absent. Only a busy answer on that read
                ' keeps the previous label text.
                lblFX3Version.Text = statusText
            End If

            statusText = "FPGA Not Detected"
            Code = GetFX3Register(HIDCommand.FX3Register.FPGAVersion, value)
            ' A value of 255 is treated as no FPGA. Any other value is split into its high and low
            ' nibbles, so 0x23 shows as "2.3".
            If Code = HIDCommand.ErrorCode.HID_ACK AndAlso Not (value = 255) Then
                statusText = String.Format("{0}.{1}", (value And &HF0) >> 4, (value And &HF))
            End If
            lblFPGAVersion.Text = statusText

            statusText = "Device Not Detected"
            If isDevicePresent() Then
                Code = GetVideoInputFX3(VideoProperties)
                If Code = HIDCommand.ErrorCode.HID_ACK Then
                    If VideoProperties.Locked <> 0 Then
                        statusText = String.Format("{0}x{1}", VideoProperties.ActivesPixel, VideoProperties.ActiveLinesF0)
                    Else
                        statusText = "No Input"
                    End If
                ElseIf Code = HIDCommand.ErrorCode.HID_NOT_SUPPORTED Then
                    ' HID_NOT_SUPPORTED is reported as a missing HDMI receiver; any other non-ACK
                    ' code leaves the default text.
                    statusText = "HDMI Receiver not Detected!"
                End If
            End If
            ' if HID_BUSY => FX3 program application busy, we cannot read the register no change in the data to be processed.
            If Not Code = HIDCommand.ErrorCode.HID_BUSY Then
                Dim FrameRate As UShort = 0
                ' AndAlso leaves registers 9 and 10 unread unless the input is locked, and a rate
                ' of zero adds no suffix.
                If VideoProperties.Locked <> 0 AndAlso GetFrameRateFX3(FrameRate) AndAlso FrameRate > 0 Then 'make sure we dont get frame rate from an uninitalized device.
                    ' The "#.##" format drops trailing zeros and uses the current culture's
                    ' decimal separator, so 6000 shows as "@60" and 2997 as "@29.97".
                    statusText &= String.Format("@{0:#.##}", (CDbl(FrameRate) / 100))
                End If
                lblVideoInputDetection.Text = statusText
            End If

            statusText = "Device Not Detected"
            If isDevicePresent() Then
                Code = GetFX3Register(HIDCommand.FX3Register.EDID_VERSION, value)
                If Code = HIDCommand.ErrorCode.HID_ACK Then
                    ' Register 12 values below 4 are shown as "Unknown" rather than as a version
                    ' number.
                    If value >= 4 Then
                        statusText = String.Format("{0}", value)
                    Else
                        statusText = "Unknown"
                    End If
                End If
            End If
            lblEDIDVersion.Text = statusText

        Catch
        Finally
            EnableLog = PreviousEnableLog
            EnableDebugConsoleWrite = PreviousDebugConsoleWrite
            If MyHid IsNot Nothing Then MyHid.EnableLog = PreviousHIDEnableLog

        End Try
    End Sub


    ''' <summary>
    ''' Reads the width from registers 5 and 6 and the height from registers 7 and 8, high byte
    ''' first, then the lock flag from bit 0 of register 11. The fields are zeroed up front and the
    ''' first non-ACK code is returned at once, so a failed read leaves the later fields at zero.
    ''' Example: 0x07,0x80 and 0x04,0x38 give 1920x1080.
    ''' </summary>
    Public Function GetVideoInputFX3(ByRef VideoInput As HIDCommand.VideoFormat) As HIDCommand.ErrorCode
        Try
            VideoInput.ActiveLinesF0 = 0
            VideoInput.ActivesPixel = 0
            VideoInput.Locked = 0
            Dim value As Byte
            Dim Code As HIDCommand.ErrorCode = GetFX3Register(HIDCommand.FX3Register.REG_WIDTH_MSB, value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActivesPixel = CUShort(value) << 8
            Else
                Return Code
            End If
            Code = GetFX3Register(HIDCommand.FX3Register.REG_WIDTH_LSB, value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActivesPixel = VideoInput.ActivesPixel + value
            Else
                Return Code
            End If

            Code = GetFX3Register(HIDCommand.FX3Register.REG_HEIGHT_MSB, value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = CUShort(value) << 8
            Else
                Return Code
            End If
            Code = GetFX3Register(HIDCommand.FX3Register.REG_HEIGHT_LSB, value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                VideoInput.ActiveLinesF0 = VideoInput.ActiveLinesF0 + value
            Else
                Return Code
            End If

            Code = GetFX3Register(HIDCommand.FX3Register.REG_VIDEO_GENERAL, value)
            If Code = HIDCommand.ErrorCode.HID_ACK Then
                If ((value And &H1) <> 0) Then
                    VideoInput.Locked = 1
                Else
                    VideoInput.Locked = 0
                End If
            Else
                Return Code
            End If
            Return Code
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Output is gated by EnableDebugConsoleWrite, which the timer handlers clear during each poll.
    ''' </summary>
    Public Sub DebugWriteLine(ByVal message As String)
        If EnableDebugConsoleWrite Then Debug.WriteLine(message)
    End Sub

    Public Shared Function IsSYRILIAPresent() As Boolean
        Try

            Dim Devices As List(Of Device) = Device.GetAllDevices
            If Devices IsNot Nothing Then
                For Each d As Device In Devices
                    ' Matching uses a substring of the PnP device ID for either product. An
                    ' exception falls to the empty Catch, and the function then returns False, the
                    ' Boolean default.
                    If d.PNPDeviceID.Contains(SYRILIA_PNPID) Or d.PNPDeviceID.Contains(SYRILIA_4K_PNPID) Then
                        Return True
                    End If

                Next
            End If
            Return False
        Catch
        End Try
    End Function

    Public Sub ResetFX3()
        Try
            Dim deadline As ULong
            Dim found As Boolean
            ' The returned code is ignored, because the device reboots on this write and may not
            ' answer.
            SetFX3Register(255, 1)

            BaseUtility.Time.Wait(2000)
            'the device need to reboot make sure card an be found.

            deadline = BaseUtility.Time.GetTickCount() + 10000
            found = False
            ' After the fixed wait, presence is polled every 50 until the tick count passes the
            ' deadline set 10000 ahead. Only then is the reboot reported as failed.
            Do While Not found AndAlso BaseUtility.Time.GetTickCount() < deadline
                found = isDevicePresent() 'reboot succes

                BaseUtility.Time.Wait(50)
            Loop
            If Not found Then
                MsgBox("Device Failed to reboot!")
                Return
            End If
            'reset succes
            Try
                ' FindTheHid opens fresh handles and registers notifications again for the
                ' rebooted device.
                FindTheHid()
            Catch ex As Exception
                DisplayException(Me.Name, ex)
                Return
            Finally
                If Not myDeviceDetected Then
                End If
            End Try
        Catch
        End Try
    End Sub


    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        ResetFX3()
    End Sub

#End Region

#End Region

End Class
