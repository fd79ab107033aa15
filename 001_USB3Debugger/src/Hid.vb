Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' The Win32 HID calls (hid.dll) and the data of the device they were last made on.
''' </summary>
Friend NotInheritable Class Hid

#Region "Structures"
    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDD_ATTRIBUTES
        Friend Size As Int32
        Friend VendorID As UInt16
        Friend ProductID As UInt16
        Friend VersionNumber As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)> Friend Structure HIDP_CAPS
        Friend Usage As UInt16
        Friend UsagePage As UInt16
        Friend InputReportByteLength As UInt16
        Friend OutputReportByteLength As UInt16
        Friend FeatureReportByteLength As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Friend Reserved() As UInt16
        Friend NumberLinkCollectionNodes As UInt16
        Friend NumberInputButtonCaps As UInt16
        Friend NumberInputValueCaps As UInt16
        Friend NumberInputDataIndices As UInt16
        Friend NumberOutputButtonCaps As UInt16
        Friend NumberOutputValueCaps As UInt16
        Friend NumberOutputDataIndices As UInt16
        Friend NumberFeatureButtonCaps As UInt16
        Friend NumberFeatureValueCaps As UInt16
        Friend NumberFeatureDataIndices As UInt16
    End Structure
#End Region

#Region "API"
    Friend Const HIDP_STATUS_SUCCESS As Int32 = &H110000

    ' The HidD functions return a one-byte BOOLEAN.
    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)

    End Sub

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function

    <DllImport("hid.dll", SetLastError:=True)> Friend Shared Function HidD_GetInputReport(ByVal HidDeviceObject As SafeFileHandle, ByVal ReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean

    End Function
#End Region

#Region "Variables"
    Friend DeviceAttributes As HIDD_ATTRIBUTES
    Friend Capabilities As HIDP_CAPS
    ''' <summary>
    ''' False silences this class's debug output, as the timers do while they poll the device.
    ''' </summary>
    Friend EnableLog As Boolean = True
#End Region

    Private Sub DebugWriteLine(ByVal message As String)
        If EnableLog Then Debug.WriteLine(message)
    End Sub

    ''' <summary>
    '''     Reads the device's capabilities (report lengths, usage) from its preparsed data.
    ''' </summary>
    ''' <param name="hidHandle"> a handle returned by CreateFile. </param>
    ''' <returns> the HIDP_CAPS structure, zero-filled when the data cannot be read. </returns>
    Friend Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr = IntPtr.Zero
        Dim myCapabilities As New HIDP_CAPS
        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            If HidP_GetCaps(preparsedData, myCapabilities) = HIDP_STATUS_SUCCESS Then
                DebugWriteLine("  Usage: " & Hex(myCapabilities.Usage))
                DebugWriteLine("  Usage Page: " & Hex(myCapabilities.UsagePage))
                DebugWriteLine("  Input Report Byte Length: " & myCapabilities.InputReportByteLength)
                DebugWriteLine("  Output Report Byte Length: " & myCapabilities.OutputReportByteLength)
                DebugWriteLine("  Feature Report Byte Length: " & myCapabilities.FeatureReportByteLength)
            End If
            HidD_FreePreparsedData(preparsedData)
        Else
            DebugWriteLine("  HidD_GetPreparsedData failed.")
        End If
        Return myCapabilities
    End Function

    ''' <summary>
    '''     Names the top-level usage, so a system mouse or keyboard can be told apart.
    ''' </summary>
    Friend Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        Dim usageDescription As String = ""
        ' Usage page 1 is Generic Desktop, where usage 2 is a mouse and 6 a keyboard.
        If MyCapabilities.UsagePage = 1 Then
            If MyCapabilities.Usage = 2 Then usageDescription = "mouse"
            If MyCapabilities.Usage = 6 Then usageDescription = "keyboard"
        End If
        DebugWriteLine("  Usage: " & usageDescription)
        Return usageDescription
    End Function

    ''' <summary>
    '''     Retrieves the number of Input reports the host can store for the device.
    ''' </summary>
    Friend Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Integer) As Boolean
        Dim success As Boolean = HidD_GetNumInputBuffers(hidDeviceObject, numberOfInputBuffers)
        DebugWriteLine("  Number of Input buffers: " & numberOfInputBuffers)
        Return success
    End Function

    ''' <summary>
    '''     Drops any Input reports waiting in the host's buffer.
    ''' </summary>
    Friend Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Dim success As Boolean = HidD_FlushQueue(hidHandle)
        DebugWriteLine("  HidD_FlushQueue = " & success)
        Return success
    End Function

    ''' <summary>
    '''     Reads one Input report by control transfer.
    ''' </summary>
    ''' <param name="hidHandle"> a handle returned by CreateFile. </param>
    ''' <param name="inputReportBuffer"> receives the report; byte 0 holds the report ID (0 here). </param>
    ''' <returns> True on success. </returns>
    Friend Function GetInputReportViaControlTransfer(ByVal hidHandle As SafeFileHandle, ByRef inputReportBuffer As Byte()) As Boolean
        inputReportBuffer(0) = 0
        Dim success As Boolean = HidD_GetInputReport(hidHandle, inputReportBuffer, inputReportBuffer.Length)
        DebugWriteLine("  HidD_GetInputReport = " & success)
        Return success
    End Function

    ''' <summary>
    '''     Windows XP is version 5.1.
    ''' </summary>
    Friend Function IsWindowsXpOrLater() As Boolean
        Return Environment.OSVersion.Version >= New Version(5, 1)
    End Function

End Class
