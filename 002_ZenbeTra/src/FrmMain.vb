' Hosts a capture window that lists DirectShow video and audio capture devices, builds preview,
' recording and audio graphs through DSVideoGraph and DSAudioGraph, and shows live format,
' timestamp and render statistics. Device arrival and removal messages reach the form through
' WndProc, which refreshes the device list and the capability menu. Choosing a device in cbxDevice
' rebuilds the video graph and refills cbxCaps, and choosing a capability refills cbxFrameRate.
' The graph1 and graphAudio fields are the shared state: they are created when a graph is first
' built, their state-change events switch the buttons, and Timer3 polls graph1 while it runs. HID
' helpers for device lookup and input reports use the Hid and DeviceManagement instances created
' with the form.
Option Strict Off
Option Explicit On

Imports VBLibraries.Utils.BaseUtility
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.IO

Imports VBLibraries.U3Helper.U3Control.USB3
Imports VBLibraries.U3Helper.U3Control.USB3.U3Common
Imports VBLibraries.Genie2Control.Globals.KITHelper
Imports VBLibraries.Utils.USBHIDCommunicationModule
Imports VBLibraries.GENIE2Control
Imports VolkanTR.Devices 'Needed to print broken USB devices
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Globalization
Imports VBLibraries.SYRILIAInterfaceModule
Imports ZenbeTra.GENIE1080P
Imports ZenbeTra.DirectShow
Imports DirectShowLib


Friend Class FrmMain
    Public Enum RequestType As Integer
        Read
        Write
        Unspecified
    End Enum
    ''' <summary>
    ''' Delegate types let enableButton and enableComboBox re-post themselves to the UI thread
    ''' through BeginInvoke when called from another thread.
    ''' </summary>
    Private Delegate Sub enableButtonDelegate(ByVal Button As System.Windows.Forms.Button, ByVal Enable As Boolean)
    Private Delegate Sub enableComboBOxDelegate(ByVal cbx As System.Windows.Forms.ComboBox, ByVal Enable As Boolean)
    ''' <summary>
    ''' WithEvents lets graph1_OnGraphStateChanged and the other graph1 handlers stay attached when
    ''' a new DSVideoGraph is assigned to this field, which BuildRecorderGraph does.
    ''' </summary>
    Private WithEvents graph1 As DSVideoGraph
    Private WithEvents graphAudio As DSAudioGraph
    ''' <summary>
    ''' Friendly name of the chosen video capture filter, copied from cbxDevice; an empty string
    ''' makes BuildGraph, updatecap and BuildRecorderGraph do nothing.
    ''' </summary>
    Dim SelectedFilterName As String = ""
    ''' <summary>
    ''' Friendly name of the chosen audio capture filter, copied from cbxDeviceAudio;
    ''' BuildAudioGraph skips building while it is empty.
    ''' </summary>
    Dim SelectedAudioFilterName As String = ""
    Const DISPLAY_DEBUG_ON_TEXT_BOX As Boolean = False
    Const MAXIMUM_NUMBER_OF_LINE As ULong = 50000

    ''' <summary>
    ''' Device GUID that VerifyForGENIE1080P compares against the GUID column of the video device
    ''' list.
    ''' </summary>
    Public ReadOnly ALLOWED_DEVICE As System.Guid = CLSID_UVC_VIDEO_DEVICE

    ''' <summary>
    ''' Substrings searched for in the PnP IDs of non-working devices by IsGenie1080PPresent.
    ''' </summary>
    Public Const SYRILIA_OLD_PNPID As String = "USB\VID_04B4&PID_00FA"
    Public Const SYRILIA_DEXTERA_PNPID As String = "USB\VID_2997&PID_0001"

    Private deviceNotificationHandle As IntPtr
    Private exclusiveAccess As Boolean
    Private fileStreamdevicedata As FileStream
    Private hidHandle As SafeFileHandle
    Private hidUsage As String
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private transferInProgress As Boolean = False
    Private writeHandle As SafeFileHandle
    'Instantiate Class modules
    Dim MyDebugging As New Debugging
    Dim MyDeviceManagement As New DeviceManagement
    Dim MyHid As New Hid
    ''' <summary>
    ''' Shared timer stopped by GetInputReportData once an asynchronous read has finished.
    ''' </summary>
    Private Shared tmrReadTimeout As System.Timers.Timer
    Private Shared tmrContinuousDataCollect As System.Timers.Timer
    ''' <summary>
    ''' Set to Me in frmMain_Load, so OnDeviceChange can reach the form instance through it only
    ''' after the form has loaded.
    ''' </summary>
    Friend FrmMy As FrmMain
    Private CommandBuilder As New HIDCommand
    Private EnableLog As Boolean = True
    ' vendor ID and Product ID as hex in order to be queried
    Dim US3VendorIdCypress As String = "04B4"
    Dim US3ProductIdCypress As String = "00FA"
    Dim US3VendorIdSyrilia As String = "2997"
    Dim US3ProductIdDextera As String = "0001"
    Dim US3ProductIdDalmevel As String = "0002"
    Dim US3ProductIdDextera4K As String = "0004"
    ''' <summary>
    ''' Each hex text above is parsed once when the form is constructed; with AllowHexSpecifier a
    ''' string such as "0010" gives 16. The results are compared with the HID attributes in
    ''' isDevicePresent.
    ''' </summary>
    Private VendorIDCypress As Integer = Integer.Parse(US3VendorIdCypress, NumberStyles.AllowHexSpecifier)
    Private ProductIDCypress As Integer = Integer.Parse(US3ProductIdCypress, NumberStyles.AllowHexSpecifier)
    Private VendorIDNIGENI As Integer = Integer.Parse(US3VendorIdSyrilia, NumberStyles.AllowHexSpecifier)
    Private ProductIDDextera As Integer = Integer.Parse(US3ProductIdDextera, NumberStyles.AllowHexSpecifier)
    Private ProductIDDalmevel As Integer = Integer.Parse(US3ProductIdDalmevel, NumberStyles.AllowHexSpecifier)
    Private ProductIDDextera4K As Integer = Integer.Parse(US3ProductIdDextera4K, NumberStyles.AllowHexSpecifier)
    Private EnableDebugConsoleWrite As Boolean = True
    Private DeviceIsDetected As Boolean = False
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the call to InitializeComponent()
        CommandBuilder = New HIDCommand()
    End Sub

    ''' <summary>
    ''' Sets Enabled directly on the UI thread; otherwise queues the same call on the control's
    ''' thread with BeginInvoke and returns without waiting. Any exception is shown in a message box
    ''' instead of being rethrown.
    ''' </summary>
    Private Sub enableButton(ByVal Button As System.Windows.Forms.Button, ByVal Enable As Boolean)
        Try
            If (Button Is Nothing OrElse Button.InvokeRequired) Then
                Button.BeginInvoke(New enableButtonDelegate(AddressOf enableButton), New Object() {Button, Enable})
            Else
                Button.Enabled = Enable
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same thread marshalling as enableButton, applied to a ComboBox; graph1_OnGraphStateChanged
    ''' uses it for cbxFrameRate.
    ''' </summary>
    Private Sub enableComboBox(ByVal cbx As System.Windows.Forms.ComboBox, ByVal Enable As Boolean)
        Try
            If (cbx Is Nothing OrElse cbx.InvokeRequired) Then
                cbx.BeginInvoke(New enableComboBOxDelegate(AddressOf enableComboBox), New Object() {cbx, Enable})
            Else
                cbx.Enabled = Enable
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub EnableControl(ByVal Enable As Boolean)

    End Sub

    ''' <summary>
    ''' The moniker list is two-dimensional, with devices along dimension 1 and each device's
    ''' display name in row 0. Selecting index 0 raises cbxDeviceAudio_SelectedIndexChanged, which
    ''' records the name for the next audio graph.
    ''' </summary>
    Private Sub ListAudioCaptureDeviceInCombobox()
        Dim lMonikerList(,) As String
        lMonikerList = DSAudioGraph.ListAudioCaptureDevice()

        cbxDeviceAudio.Items.Clear()
        For n As Integer = 0 To lMonikerList.GetUpperBound(1)
            cbxDeviceAudio.Items.Add(lMonikerList(0, n))
        Next
        If cbxDeviceAudio.Items.Count > 0 Then
            cbxDeviceAudio.SelectedIndex = 0
        Else
        End If
    End Sub

    ''' <summary>
    ''' Implementation of the WndProc function so we can process the OnDeviceChange event
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)
        ' The event type is in WParam. On arrival or removal, the video device list and the
        ' capability menu are rebuilt, so a combo selection can change as a result. The presence
        ' check's result is not used. Exceptions are shown and then rethrown to WndProc.
        Try
            Select Case m.WParam.ToInt32()
                Case DeviceManagement.DBT_DEVICEARRIVAL
                    DebugWriteLine("A device has been attached.")
                    If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                        DebugWriteLine("My device attached.")
                    Else
                        DebugWriteLine("A device has been attached.")
                    End If
                    IsGenie1080PPresent()
                    ListVideoCaptureDeviceInCombobox()
                    updatemenu()
                Case DeviceManagement.DBT_DEVICEREMOVECOMPLETE
                    DebugWriteLine("A device has been removed.")
                    If (MyDeviceManagement.DeviceNameMatch(m, myDevicePathName)) Then
                        DebugWriteLine("My device removed.")
                        ' Goes through FrmMy, which frmMain_Load sets to this form.
                        FrmMy.myDeviceDetected = False
                    End If
                    If Not IsGenie1080PPresent() Then
                    End If
                    ListVideoCaptureDeviceInCombobox()
                    updatemenu()
                Case DeviceManagement.DBT_DEVNODES_CHANGED
                    Console.WriteLine("A device has node changed.")
            End Select
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Find out if ur device is connected and enumerated according to the VID/PID
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Private Function isDevicePresent() As Boolean
        ' Enumerates HID interfaces and returns True at the first one whose vendor and product IDs
        ' equal one of the four pairs parsed from the hex fields. Each path is opened with access
        ' 0, which is enough for HidD_GetAttributes, and the handle of a non-matching device is
        ' closed before the next index.
        Dim deviceFound As Boolean
        Dim DeviceClass_GUID As System.Guid
        ' 128 slots; the loop below visits every index until it reaches the array length, not just
        ' the entries that were filled.
        Dim devicePathName(127) As String
        Dim mySafeHandle As Microsoft.Win32.SafeHandles.SafeFileHandle = Nothing
        Dim index As Integer
        Dim Result As Boolean
        Try
            'GetHidGuid: Obtain  the Globally Unique Identifier of the HID USB interface
            Hid.HidD_GetHidGuid(DeviceClass_GUID)
            DebugWriteLine(MyDebugging.ResultOfAPICall("GetHidGuid"))
            DebugWriteLine("  GUID for system HIDs: " & DeviceClass_GUID.ToString())
            'FindDeviceFromGUID: Obtain a list of all detected USB HID that are present
            deviceFound = MyDeviceManagement.FindDeviceFromGuid( _
                DeviceClass_GUID, _
                devicePathName)
            If deviceFound = True Then
                ' Find the index of the desired device among the detected devices.
                index = 0
                Do
                    ' Get a handle to the device.
                    mySafeHandle = FileIO.CreateFile(devicePathName(index), _
                        0, _
                        FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                        IntPtr.Zero, _
                        FileIO.OPEN_EXISTING, 0, 0)
                    If Not mySafeHandle.IsInvalid Then
                        ' The returned handle is valid, 'so find out if this is the device 
                        ' we're looking for.
                        ' Set the Size property of DeviceAttributes to the number of bytes in the 
                        ' structure.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        Result = Hid.HidD_GetAttributes(mySafeHandle, _
                            MyHid.DeviceAttributes)
                        If Result Then
                            ' Find out if the device matches the one we're looking for.
                            If (MyHid.DeviceAttributes.VendorID = VendorIDCypress And MyHid.DeviceAttributes.ProductID = ProductIDCypress OrElse MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDextera) Then
                                Return (True)
                            ElseIf (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDalmevel) Then
                                Return (True)
                            ElseIf (MyHid.DeviceAttributes.VendorID = VendorIDNIGENI And MyHid.DeviceAttributes.ProductID = ProductIDDextera4K) Then
                                Return (True)
                            Else
                                mySafeHandle.Close()
                            End If
                        Else
                            'Error in calling HidD_GetAttributes
                            mySafeHandle.Close()
                        End If
                    End If
                    ' Close the handle and try again.
                    index += 1
                Loop Until index = devicePathName.Length
            End If
            Return (False)
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        Finally
            ' Runs on every exit, so the handle that was open when a match returned True is closed
            ' here as well.
            If Not (mySafeHandle Is Nothing) Then
                mySafeHandle.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Perform necessary actions if the device is connected.
    '''  If it is, try to open a file with it for access.
    ''' </summary>
    ''' <remarks>Perform necessary actions if the di=evice is connected.
    '''  If it is, try to open a file with it for access.</remarks>
    Private Sub DeviceHasChanged()
        ' Stops device notifications only while a device is marked as detected, then clears the
        ' flag so a second call does not stop them again.
        Try
            If (myDeviceDetected) Then
                MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            End If
            myDeviceDetected = False
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' The Closed event calls Shutdown after FormClosing has already stopped the timers and graphs.
    ''' </summary>
    Private Sub frmMain_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed

        Try
            Shutdown()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Timers are stopped first so a Timer3 tick cannot query a graph that is being closed. Both
    ''' graphs are stopped before their interfaces are released.
    ''' </summary>
    Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Timer1.Enabled = False
        Timer3.Enabled = False
        If (Not graph1 Is Nothing) Then
            graph1.Play(False)
            graph1.closeinterfaces()
        End If
        If (Not graphAudio Is Nothing) Then
            graphAudio.Play(False)
            graphAudio.closeinterfaces()
        End If
        KillTheGraph()

    End Sub
    ''' <summary>
    ''' Startup runs before the device lists are filled, so MyHid and CommandBuilder already exist
    ''' when the combo events fire. The video list is filled twice, and the second pass again
    ''' selects index 0 and triggers the device-change handler.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Try

            FrmMy = Me

            ''Set the title of the form 
            Me.Text = "SYRILIA Sample Capture" + String.Format(" (Version {0}.{1}.{2})", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)

            Startup()

            ListVideoCaptureDeviceInCombobox()
            updatemenu()


            Timer1.Enabled = True
            Timer3.Enabled = True

            ListVideoCaptureDeviceInCombobox()
            ListAudioCaptureDeviceInCombobox()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Get the number of input buffers.
    ''' </summary>
    Private Sub GetInputReportBufferSize()

        Try
            Dim NumberOfInputBuffers As Integer

            ' The buffer count is returned by reference into a local that is not used after the
            ' call.
            MyHid.GetNumberOfInputBuffers(hidHandle, _
                NumberOfInputBuffers)
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Read an Input report (command response) via interrupt transfers.
    ''' </summary>
    ''' <param name="ar"></param>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)

        ' Completion callback of an asynchronous FileStream read. AsyncState carries the buffer
        ' that was passed to BeginRead. EndRead must run before the buffer is inspected, and
        ' stopping tmrReadTimeout keeps the timeout from firing for a read that has already
        ' finished.
        Try
            Dim Buffer As Byte() = Nothing
            Dim stringToLog As String
            Buffer = CType(ar.AsyncState, Byte())
            fileStreamdevicedata.EndRead(ar)
            tmrReadTimeout.Stop()
            If ar.IsCompleted Then
                DebugWriteLine("An Input report has been read.")
                DebugWriteLine(" Input Report ID: " & String.Format("{0:X2} ", Buffer(0)))
                ' Byte 0 is the report ID and is logged separately. The remaining bytes become
                ' two-digit hex text: for bytes 01 0A FF the result is "[RX]: 0A  FF ".
                stringToLog = "[RX]:"
                For i As Integer = 1 To UBound(Buffer)
                    Dim addString As String = String.Format("{0:X2} ", Buffer(i))
                    stringToLog += " " & addString
                Next
            Else
                DebugWriteLine("The attempt to read an Input report has failed.")
                Debug.Write("The attempt to read an Input report has failed")
            End If
            'The transfer is complete.
            transferInProgress = False
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Set up the data structures to display the device data.
    ''' </summary>
    Private Sub InitializeDisplay()

        Try
            If (Not MyHid.IsWindowsXpOrLater()) Then


            End If
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub Shutdown()

        Try
            '' Stop receiving notifications about device attachment
            MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
            ' Perform other clean-up.
            EnableControl(False)
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub Startup()
        Try
            ' Fresh Hid and HIDCommand instances replace the ones created with the form.
            MyHid = New Hid
            InitializeDisplay()
            CommandBuilder = New HIDCommand()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub txtProductID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Both text-change handlers only reset device detection through DeviceHasChanged;
            ' neither has a Handles clause, so they run only if wired elsewhere.
            DeviceHasChanged()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub txtVendorID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            DeviceHasChanged()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Device-change messages are dispatched before graph1 sees the message. Every message is then
    ''' passed to graph1.Notify while a graph exists, and finally to the base WndProc so normal
    ''' window handling continues.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            If m.Msg = DeviceManagement.WM_DEVICECHANGE Then
                ' WParam contains information about the type of event that occured.
                OnDeviceChange(m)
            End If

            If Not graph1 Is Nothing Then
                graph1.Notify(m)
            End If
            MyBase.WndProc(m)
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Shared so any code can report an exception with the module name and the name of the method
    ''' that threw, taken from TargetSite. It shows a modal box and also writes the text to the
    ''' debug output.
    ''' </summary>
    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        ' display an exception in a message box.
        Dim message As String
        Dim caption As String

        ' Create an error message.
        message = "Exception: " & e.Message & ControlChars.CrLf & "Module: " & moduleName & ControlChars.CrLf & "Method: " & e.TargetSite.Name
        caption = "Unexpected Exception"
        MessageBox.Show(message, caption, MessageBoxButtons.OK)
        Debug.Write(message)
    End Sub

    ''' <summary>
    ''' Strips spaces and upper-cases the input, returns the cleaned text through Cleanup, and
    ''' accepts only hex that fits in 0 to 255: "1f" gives 31 and passes, "100" gives 256 and fails.
    ''' Any conversion exception also returns False.
    ''' </summary>
    Private Function ValidateHexStringisByte(ByVal HexString As String, ByRef Cleanup As String) As Boolean
        'Try to Cleanup the HexSting in order that we can convert it into a number
        'Return a boolean and the converted string
        Try
            Dim Value As Double
            Cleanup = RemoveSpace(HexString.ToUpper())
            If Not IsHexadecimalString(Cleanup) Then Return (False)
            Value = CDbl("&H" & Cleanup)
            If Value < 0 OrElse Value > 255 Then Return (False)
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same cleanup and hex check as ValidateHexStringisByte, but the upper bound is the caller's
    ''' Max; with Max 4095, "FFF" passes and "1000" fails.
    ''' </summary>
    Private Function ValidateHexStringisUnsigned(ByVal HexString As String, ByRef Cleanup As String, ByVal Max As ULong) As Boolean
        'Try to Cleanup the HexSting in order that we can convert it into a number
        'Return a boolean and the converted string
        Try
            Dim Value As Double
            Cleanup = RemoveSpace(HexString.ToUpper())
            If Not IsHexadecimalString(Cleanup) Then Return (False)
            Value = CDbl("&H" & Cleanup)
            If Value < 0 OrElse Value > Max Then Return (False)
            Return (True)
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Stop is disabled whatever Enable says; only Play, Refresh and the three combos follow the
    ''' argument.
    ''' </summary>
    Public Sub EnableVideoButton(ByVal Enable As Boolean)
        'Then we enable button!
        enableButton(btnPlay, Enable)
        enableButton(btnRefresh, Enable)
        enableButton(btnStop, False)

        enableComboBox(cbxDevice, Enable)
        enableComboBox(cbxCaps, Enable)
        enableComboBox(cbxFrameRate, Enable)
    End Sub
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub

    ''' <summary>
    ''' Maps each HDMI receiver register map to its I2C address constant in HIDCommand. Any value
    ''' outside the eight cases throws.
    ''' </summary>
    Public Function GetHDMIRxMapAddress(ByVal map As HIDCommand.HDMIRxMap) As Byte

        Select Case (map)
            Case HIDCommand.HDMIRxMap.IO
                Return HIDCommand.AVD7612_I2C_ADDRESS_IO
            Case HIDCommand.HDMIRxMap.CEC
                Return HIDCommand.AVD7612_I2C_ADDRESS_CEC
            Case HIDCommand.HDMIRxMap.INFO
                Return HIDCommand.AVD7612_I2C_ADDRESS_INFO
            Case HIDCommand.HDMIRxMap.DPLL
                Return HIDCommand.AVD7612_I2C_ADDRESS_DPLL
            Case HIDCommand.HDMIRxMap.KSV
                Return HIDCommand.AVD7612_I2C_ADDRESS_KSV
            Case HIDCommand.HDMIRxMap.EDID
                Return HIDCommand.AVD7612_I2C_ADDRESS_EDID
            Case HIDCommand.HDMIRxMap.HDMI
                Return HIDCommand.AVD7612_I2C_ADDRESS_HDMI
            Case HIDCommand.HDMIRxMap.CP
                Return HIDCommand.AVD7612_I2C_ADDRESS_CP
            Case Else
                Throw (New Exception("GetGUISelectedHMDIRxMapAddress: cbxHDMIRxMap as an invalid index!:"))
        End Select

    End Function

    ''' <summary>
    ''' Output goes only to the debug listeners, and only while EnableDebugConsoleWrite is True.
    ''' </summary>
    Public Sub DebugWriteLine(ByVal message As String)
        If (EnableDebugConsoleWrite) Then
            Debug.WriteLine(message)
        End If
    End Sub
    ''' <summary>
    ''' Keeps the video window aligned with pbxCapture's position and size whenever the form
    ''' resizes.
    ''' </summary>
    Private Sub FrmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If (Not graph1 Is Nothing) Then
            graph1.VideoWindowResized(pbxCapture.Location.X, pbxCapture.Location.Y, pbxCapture.Width, pbxCapture.Height)
        End If
    End Sub

    ''' <summary>
    ''' Stops graph1 and releases its interfaces but leaves the object in the field.
    ''' </summary>
    Private Sub KillTheGraph()
        If Not graph1 Is Nothing Then
            graph1.Play(False)
            graph1.closeinterfaces()
        End If
    End Sub


    ''' <summary>
    ''' Same two-dimensional moniker layout as the audio list. Setting SelectedIndex to 0 raises
    ''' cbxDevice_SelectedIndexChanged, which rebuilds capabilities for the first device. Exceptions
    ''' are swallowed, which can leave the combo empty.
    ''' </summary>
    Private Sub ListVideoCaptureDeviceInCombobox()
        Try
            Dim lMonikerList(,) As String
            lMonikerList = DSVideoGraph.ListVideoCaptureDevice()

            cbxDevice.Items.Clear()
            For n As Integer = 0 To lMonikerList.GetUpperBound(1)
                cbxDevice.Items.Add(lMonikerList(0, n))
            Next
            If cbxDevice.Items.Count > 0 Then
                cbxDevice.SelectedIndex = 0
            Else
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Row 1 of the moniker list holds a GUID string for each device. The first device whose GUID
    ''' equals ALLOWED_DEVICE sets SelectedFilterName to its row 0 name and ends the search. A row 1
    ''' entry that is not a GUID makes the Guid constructor throw, and that exception is not caught
    ''' here.
    ''' </summary>
    Private Function VerifyForGENIE1080P() As Boolean
        Dim lMonikerList(,) As String
        lMonikerList = DSVideoGraph.ListVideoCaptureDevice()

        SelectedFilterName = ""

        For n As Integer = 0 To lMonikerList.GetUpperBound(1)
            Dim lDevGuid As New Guid(lMonikerList(1, n))
            If lDevGuid.ToString() = ALLOWED_DEVICE.ToString() Then
                SelectedFilterName = lMonikerList(0, n)
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Breaks the graph only if it has been built, so it is safe to call before any device is
    ''' chosen.
    ''' </summary>
    Private Sub BreakGraph()
        If Not graph1 Is Nothing Then
            If (graph1.isGraphBuilded) Then
                graph1.BreakTheGraph()
            End If
        End If
    End Sub
    Private Sub BreakAudioGraph()
        If Not graphAudio Is Nothing Then
            If (graphAudio.isGraphBuilded) Then
                graphAudio.BreakTheGraph()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any existing graph is broken before it is rebuilt, and graph1 is created only on first use.
    ''' The analyzer choice must be set before BuildTheGraph, which builds the graph for the
    ''' selected filter. getselectedformat then copies the capability chosen in cbxCaps into
    ''' graph1.SelectedCap.
    ''' </summary>
    Private Sub BuildGraph()
        If SelectedFilterName <> "" Then
            If Not graph1 Is Nothing Then
                graph1.BreakTheGraph()
            End If
            If graph1 Is Nothing Then
                graph1 = New DSVideoGraph("SYRILIA", pbxCapture)
            End If
            graph1.UseAnalyzerFilter = cbxUseanalyser.Checked
            graph1.BuildTheGraph(SelectedFilterName)
            getselectedformat()
        End If
    End Sub
    ''' <summary>
    ''' The audio graph is tied to this form's window handle. The device name is assigned just
    ''' before BuildTheGraph, which takes no filter argument.
    ''' </summary>
    Private Sub BuildAudioGraph()
        If SelectedAudioFilterName <> "" Then
            If Not graphAudio Is Nothing Then
                graphAudio.BreakTheGraph()
            End If
            If graphAudio Is Nothing Then
                graphAudio = New DSAudioGraph("SYRILIA Audio", Me.Handle)
            End If
            graphAudio.SelectedAudioDev = SelectedAudioFilterName
            graphAudio.BuildTheGraph()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds through graph1.updatecap instead of BuildTheGraph. cbxDevice_SelectedIndexChanged
    ''' uses it so that the new device's capabilities are available to the updatemenu call that
    ''' follows.
    ''' </summary>
    Private Sub updatecap()
        If SelectedFilterName <> "" Then
            If Not graph1 Is Nothing Then
                graph1.BreakTheGraph()
            End If
            If graph1 Is Nothing Then
                graph1 = New DSVideoGraph("SYRILIA", pbxCapture)
            End If
            graph1.updatecap(SelectedFilterName)
            getselectedformat()
        End If
    End Sub

    ''' <summary>
    ''' Unlike BuildGraph, this discards the existing DSVideoGraph and always starts from a new
    ''' instance before building the recorder graph for Filename. It returns False without building
    ''' when no device is selected.
    ''' </summary>
    Private Function BuildRecorderGraph(ByVal Filename As String) As Boolean
        If SelectedFilterName <> "" Then
            If Not graph1 Is Nothing Then
                graph1.BreakTheGraph()
                graph1 = Nothing
            End If
            If graph1 Is Nothing Then
                graph1 = New DSVideoGraph("SYRILIA", pbxCapture)
            End If
            graph1.UseAnalyzerFilter = cbxUseanalyser.Checked
            Return (graph1.BuildRecorderGraph(SelectedFilterName, Filename))
        Else
            Return (False)
        End If
    End Function
    ''' <summary>
    ''' Starting rebuilds the graph through BuildGraph and then runs it. Stopping only pauses
    ''' playback, leaving the graph built. Errors are shown in a message box and are not rethrown.
    ''' </summary>
    Private Sub Play(ByVal Running As Boolean)
        Try
            If (Running) Then
                BuildGraph()
                If Not graph1 Is Nothing Then
                    graph1.Play(True)
                End If
            Else
                If Not graph1 Is Nothing Then
                    graph1.Play(False)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub PlayAudio(ByVal Running As Boolean)
        Try
            If (Running) Then
                BuildAudioGraph()
                If Not graphAudio Is Nothing Then
                    graphAudio.Play(True)
                End If
            Else
                If Not graphAudio Is Nothing Then
                    graphAudio.Play(False)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starting builds a new recorder graph, ignores the Boolean result, and then begins recording
    ''' on whatever graph1 now holds.
    ''' </summary>
    Private Sub Record(ByVal Running As Boolean, ByVal Filename As String)
        Try
            If Running Then
                BuildRecorderGraph(Filename)
                If Not graph1 Is Nothing Then
                    graph1.Record(True)
                End If
            Else
                If Not graph1 Is Nothing Then
                    graph1.Record(False)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' BuildGraph runs here, and Play(True) calls it again before running the graph. The menu is
    ''' then refreshed from the new capabilities, and Form1 is shown if the default instance exists.
    ''' </summary>
    Private Sub Play()
        BuildGraph()
        Play(True)
        updatemenu()
        If My.Forms.Form1 IsNot Nothing Then My.Forms.Form1.Show()
    End Sub
    Private Sub PlayAudio()
        BuildAudioGraph()
        PlayAudio(True)
    End Sub

    ''' <summary>
    ''' Asks for a target file and leaves if the dialog is cancelled. Recording then continues while
    ''' the modal DlgWaitCapture is open; when it closes, playback stops and the graph is
    ''' disconnected.
    ''' </summary>
    Private Sub Record()
        Dim osaveFileDialog As New SaveFileDialog
        Dim Result As DialogResult
        osaveFileDialog.FileName = "capture.wmv"
        osaveFileDialog.Title = "Save video as..."
        osaveFileDialog.Filter = "Bitmap file (*.wmv)|*.wmv"
        osaveFileDialog.FilterIndex = 1
        If osaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        Record(True, osaveFileDialog.FileName)
        Result = DlgWaitCapture.ShowDialog()
        Play(False)
        If Not graph1 Is Nothing Then
            graph1.DisconnectTheGraph()
        End If
    End Sub

    Private Sub StopCapture()
        Play(False)
        If Not graph1 Is Nothing Then
            graph1.DisconnectTheGraph()
        End If
    End Sub
    Private Sub StopAudioCapture()
        PlayAudio(False)
        If Not graphAudio Is Nothing Then
            graphAudio.DisconnectTheGraph()
        End If
    End Sub

    ''' <summary>
    ''' The frame is captured before the save dialog opens, so the saved image is the one present
    ''' when the snapshot was requested. Both the dialog and the image are disposed on both the
    ''' cancel path and the save path.
    ''' </summary>
    Private Sub TakeASnapshot()
        Dim b As Image
        If Not graph1 Is Nothing Then
            b = graph1.TakeAPicture()
            Dim osaveFileDialog As New SaveFileDialog
            osaveFileDialog.FileName = "Snapshot.bmp"
            osaveFileDialog.Title = "Save Image as..."
            osaveFileDialog.Filter = "Bitmap file (*.bmp)|*.bmp"
            osaveFileDialog.FilterIndex = 1
            If osaveFileDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then
                osaveFileDialog.Dispose()
                If b IsNot Nothing Then b.Dispose()
                Exit Sub
            End If
            b.Save(osaveFileDialog.FileName, System.Drawing.Imaging.ImageFormat.Bmp)
            osaveFileDialog.Dispose()
            b.Dispose()
        End If
    End Sub

    Private Sub graph1_OnGraphBuilded(ByVal Sender As Object, ByVal GraphIsBuilded As Boolean) Handles graph1.OnGraphBuilded

    End Sub
    ''' <summary>
    ''' Running locks device, capability and frame-rate selection and leaves only Stop usable; any
    ''' other state reverses this. The buttons and combos are set directly, while cbxFrameRate goes
    ''' through enableComboBox.
    ''' </summary>
    Private Sub graph1_OnGraphStateChanged(ByVal Sender As Object, ByVal GraphState As DSVideoGraph.PlayState) Handles graph1.OnGraphStateChanged
        If GraphState = DSVideoGraph.PlayState.Running Then
            btnPlay.Enabled = False
            btnRefresh.Enabled = False
            btnStop.Enabled = True
            cbxDevice.Enabled = False
            cbxCaps.Enabled = False
            enableComboBox(cbxFrameRate, False)
        Else
            btnPlay.Enabled = True
            btnRefresh.Enabled = True
            btnStop.Enabled = False
            cbxDevice.Enabled = True
            cbxCaps.Enabled = True
            enableComboBox(cbxFrameRate, True)
        End If
    End Sub

    ''' <summary>
    ''' Raised by graph1 when it needs the video window placed; it reuses the pbxCapture geometry
    ''' that FrmMain_Resize uses.
    ''' </summary>
    Private Sub graph1_OnWindowSizeRequested(ByVal Sender As Object) Handles graph1.OnWindowSizeRequested
        If Not graph1 Is Nothing Then
            graph1.VideoWindowResized(pbxCapture.Location.X, pbxCapture.Location.Y, pbxCapture.Width, pbxCapture.Height)
        End If
    End Sub
    ''' <summary>
    ''' The graph is broken before updatecap rebuilds it for the new name. updatemenu then lists the
    ''' new device's capabilities.
    ''' </summary>
    Private Sub cbxDevice_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxDevice.SelectedIndexChanged
        SelectedFilterName = cbxDevice.Text
        BreakGraph()
        updatecap()
        updatemenu()

    End Sub
    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlay.Click
        Play()
    End Sub
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        StopCapture()
    End Sub

    ''' <summary>
    ''' Rebuilds cbxCaps from graph1.VideoCapabilities and remembers the index of the entry equal to
    ''' graph1.SelectedCap, or 0 if there is none. Setting SelectedIndex raises
    ''' cbxCaps_SelectedIndexChanged, which refills the frame rates. Errors while listing are
    ''' swallowed, so a partial list can still be selected.
    ''' </summary>
    Private Sub updatemenu()
        Dim SelectedId As Integer = 0
        Try
            Dim id As Integer

            cbxCaps.Items.Clear()
            cbxFrameRate.Items.Clear()
            cbxFrameRate.Text = ""
            If (graph1 IsNot Nothing AndAlso graph1.VideoCapabilities IsNot Nothing) Then
                For Each Cap As DSVideoGraph.VideoCapabilitiesDef In graph1.VideoCapabilities
                    ' This text format must stay identical to the ones in getselectedformat and
                    ' cbxFrameRate_SelectedIndexChanged, which find the capability again by
                    ' comparing combo text.
                    id = cbxCaps.Items.Add(String.Format("{0} {1}x{2} ({3}Hz-{4}Hz)", Cap.subTypeName, Cap.Width, Cap.Height, Cap.MinFrameRate, Cap.MaxFrameRate))
                    If (graph1.SelectedCap IsNot Nothing AndAlso graph1.SelectedCap.Compare(Cap)) Then
                        SelectedId = id
                    End If
                Next
            End If

        Catch
        End Try


        If cbxCaps.Items.Count <> 0 Then
            cbxCaps.SelectedIndex = SelectedId
        Else

        End If

    End Sub

    ''' <summary>
    ''' Applies the chosen capability to graph1 and then rebuilds the frame-rate list for it.
    ''' </summary>
    Private Sub cbxCaps_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxCaps.SelectedIndexChanged
        Dim Cap As DSVideoGraph.VideoCapabilitiesDef
        Cap = getselectedformat()
        UpdateFrameRateSelection(Cap)
    End Sub
    ''' <summary>
    ''' Finds the capability whose formatted text equals cbxCaps.Text and makes it
    ''' graph1.SelectedCap. If cbxFrameRate has text that isNumber accepts against the capability's
    ''' minimum and maximum, that value becomes AvgFrameRate. Returns Nothing if there is no graph
    ''' or no text matches.
    ''' </summary>
    Private Function getselectedformat() As DSVideoGraph.VideoCapabilitiesDef
        If (graph1 IsNot Nothing AndAlso graph1.VideoCapabilities IsNot Nothing) Then

            Dim selectedText As String = cbxCaps.Text
            For Each Cap As DSVideoGraph.VideoCapabilitiesDef In graph1.VideoCapabilities
                If selectedText = String.Format("{0} {1}x{2} ({3}Hz-{4}Hz)", Cap.subTypeName, Cap.Width, Cap.Height, Cap.MinFrameRate, Cap.MaxFrameRate) Then
                    'we found the resolution
                    graph1.SelectedCap = Cap
                    If cbxFrameRate.Text <> "" Then
                        Dim result As Boolean
                        With cbxFrameRate
                            result = (isNumber(.Text, Cap.MinFrameRate, Cap.MaxFrameRate))
                        End With
                        If result Then
                            graph1.SelectedCap.AvgFrameRate = CSng(cbxFrameRate.Text)
                        Else
                        End If
                    End If
                    Return (Cap)
                End If
            Next

        End If
        Return (Nothing)

    End Function

    ''' <summary>
    ''' Lists whole-number steps from the minimum up to the maximum, and appends the exact maximum
    ''' if it is not already listed. For a range of 7.5 to 29.97: 7.5, then 8.5 rounds to even as 8,
    ''' then 9 through 29, then 29.97. A Nothing capability throws inside the Try, and the empty
    ''' Catch leaves the list cleared.
    ''' </summary>
    Private Sub UpdateFrameRateSelection(ByVal Cap As DSVideoGraph.VideoCapabilitiesDef)
        Try
            cbxFrameRate.Items.Clear()
            If Cap.MinFrameRate = Cap.MaxFrameRate Then
                cbxFrameRate.Items.Add(Cap.MinFrameRate)
            Else
                Dim i As Single = Cap.MinFrameRate
                Do
                    cbxFrameRate.Items.Add(i)
                    i += 1
                    i = CSng(Math.Round(i))
                Loop While (i <= Cap.MaxFrameRate)
                If Not cbxFrameRate.Items.Contains(Cap.MaxFrameRate) Then
                    cbxFrameRate.Items.Add(Cap.MaxFrameRate)
                End If

            End If
            ' Shows the capability's current average rate as the combo text, which
            ' getselectedformat reads back later.
            cbxFrameRate.Text = CStr(Cap.AvgFrameRate)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Searches only the devices reported as not working, so True means a matching device is
    ''' present but in a failed state. An exception falls through the empty Catch and the function
    ''' returns the default False.
    ''' </summary>
    Public Shared Function IsGenie1080PPresent() As Boolean
        Try
            Dim returnedList As List(Of Device)
            returnedList = Device.GetNonWorkingDevices
            If returnedList IsNot Nothing Then
                For Each _device As Device In returnedList
                    If _device.PNPDeviceID.Contains(SYRILIA_OLD_PNPID) Then
                        '' This is our device
                        Return True
                    End If
                    If _device.PNPDeviceID.Contains(SYRILIA_DEXTERA_PNPID) Then
                        '' This is our device
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception 'disregard exception
        End Try
    End Function

    ''' <summary>
    ''' The first block runs only while the analyzer filter is working. -1 is used as the marker for
    ''' values the analyzer did not fill in, so the labels can tell full, partial and missing
    ''' formats apart.
    ''' </summary>
    Private Sub Timer3_Tick1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        Try
            If (Not graph1 Is Nothing AndAlso graph1.isGraphRunning AndAlso graph1.isSyriliaAnalyserWorking()) Then
                Dim myVideoFormat As New DSVideoGraph.VideoFormat
                myVideoFormat.FrameRate = -1.0F
                myVideoFormat.Height = -1
                myVideoFormat.Width = -1
                If (Not graph1 Is Nothing AndAlso graph1.isGraphRunning) Then
                    graph1.GetSyriliaAnalyzerResolution(myVideoFormat)
                End If

                If (myVideoFormat.Width > 0 AndAlso myVideoFormat.Height > 0 AndAlso myVideoFormat.FrameRate > 0) Then
                    Label24.Text = String.Format("{0}x{1}@{2} fps", myVideoFormat.Width, myVideoFormat.Height, myVideoFormat.FrameRate)
                ElseIf (myVideoFormat.Width > 0 AndAlso myVideoFormat.Height > 0) Then
                    Label24.Text = String.Format("{0}x{1}", myVideoFormat.Width, myVideoFormat.Height)
                Else
                    Label24.Text = "No Format Detected!"
                End If

                Dim lPresentationTime As Long = -1
                Dim lStoppingTime As Long = -1

                If (Not graph1 Is Nothing AndAlso graph1.isGraphRunning) Then
                    graph1.GetSyriliaAnalyzerPTS(lPresentationTime, lStoppingTime)
                End If

                If lPresentationTime >= 0 AndAlso lStoppingTime >= 0 Then
                    ' Times are divided by 10000 to turn 100-nanosecond units into milliseconds;
                    ' 1,234,567 shows as 123ms.
                    Label25.Text = String.Format("{0}ms --> {1}ms", Int(lPresentationTime / 10000), Int(lStoppingTime / 10000))
                    ' The duration is split into whole milliseconds and a four-digit remainder:
                    ' 333,667 units show as 33.3667ms.
                    Label27.Text = String.Format("{0}.{1:0000}ms", Int((lStoppingTime - lPresentationTime) / 10000), Int((lStoppingTime - lPresentationTime) Mod 10000))
                Else
                    Label25.Text = "No PTS Detected!"
                    Label27.Text = "No PTS Detected!"
                End If
            End If

        Catch

        End Try

        ' Kept in a separate Try so a failure in the analyzer block does not stop the render
        ' statistics from updating.
        Try
            If (Not graph1 Is Nothing AndAlso graph1.isGraphRunning) Then
                Dim RenderStats As DSVideoGraph.RendereringProp

                If (graph1.GetRenderStatistics(RenderStats)) Then
                    ' The raw average is divided by 100 before display, so 2997 shows as 29.97.
                    lblAverageFrameRate.Text = String.Format("{0:0.00}", RenderStats.AverageFrameRate / 100)
                    lblFrameDisplayed.Text = RenderStats.FramesDrawn.ToString()
                    lblFrameDropped.Text = RenderStats.FramesDropped.ToString()
                    lblJitter.Text = RenderStats.Jitter.ToString()
                    lblSyncOffset.Text = RenderStats.SyncOffset.ToString()
                    lblDevSyncOffset.Text = RenderStats.DevSyncOffset.ToString()

                Else
                    Dim ErrStr = "Error"
                    lblAverageFrameRate.Text = ErrStr
                    lblFrameDisplayed.Text = ErrStr
                    lblFrameDropped.Text = ErrStr
                    lblJitter.Text = ErrStr
                    lblSyncOffset.Text = ErrStr
                    lblDevSyncOffset.Text = ErrStr
                End If
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The analyzer choice only takes effect when a graph is built, so a running capture is stopped
    ''' first and the flag is stored for the next build.
    ''' </summary>
    Private Sub cbxUseanalyser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxUseanalyser.CheckedChanged
        If (Not graph1 Is Nothing) Then
            If graph1.isGraphRunning Then
                StopCapture()
            End If

            graph1.UseAnalyzerFilter = cbxUseanalyser.Checked
        End If
    End Sub

    ''' <summary>
    ''' Repeats the capability lookup from getselectedformat, so a newly picked rate is written into
    ''' graph1.SelectedCap.AvgFrameRate when isNumber accepts it.
    ''' </summary>
    Private Sub cbxFrameRate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxFrameRate.SelectedIndexChanged

        If (Not graph1 Is Nothing AndAlso graph1.VideoCapabilities IsNot Nothing) Then

            Dim selectedText As String = cbxCaps.Text
            For Each Cap As DSVideoGraph.VideoCapabilitiesDef In graph1.VideoCapabilities
                If selectedText = String.Format("{0} {1}x{2} ({3}Hz-{4}Hz)", Cap.subTypeName, Cap.Width, Cap.Height, Cap.MinFrameRate, Cap.MaxFrameRate) Then
                    'we found the resolution
                    graph1.SelectedCap = Cap
                    If cbxFrameRate.Text <> "" Then
                        Dim result As Boolean
                        With cbxFrameRate
                            result = (isNumber(.Text, Cap.MinFrameRate, Cap.MaxFrameRate))
                        End With
                        If result Then
                            graph1.SelectedCap.AvgFrameRate = CSng(cbxFrameRate.Text)
                        Else
                        End If
                    End If
                End If
            Next

        End If

    End Sub


    Private Sub cbxFrameRate_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxFrameRate.TextChanged

    End Sub

    ''' <summary>
    ''' Reloads the device list, which reselects the first device through its change event, and then
    ''' rebuilds the capability menu. Errors are ignored.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Try
            ListVideoCaptureDeviceInCombobox()
            updatemenu()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Audio counterpart of graph1_OnGraphStateChanged: while the audio graph runs, device
    ''' selection and refresh are locked and only Stop is enabled.
    ''' </summary>
    Private Sub graphAudio_OnGraphStateChanged(ByVal Sender As Object, ByVal GraphState As DSAudioGraph.PlayState) Handles graphAudio.OnGraphStateChanged
        If GraphState = DSAudioGraph.PlayState.Running Then
            btnPlayAudio.Enabled = False
            btnStopAudio.Enabled = True
            cbxDeviceAudio.Enabled = False
            btnRefreshAudioDevice.Enabled = False
        Else
            btnPlayAudio.Enabled = True
            btnStopAudio.Enabled = False
            cbxDeviceAudio.Enabled = True
            btnRefreshAudioDevice.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only the name is stored and the current graph is broken; the new device is built when
    ''' PlayAudio runs.
    ''' </summary>
    Private Sub cbxDeviceAudio_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxDeviceAudio.SelectedIndexChanged
        SelectedAudioFilterName = cbxDeviceAudio.Text
        BreakAudioGraph()
    End Sub

    Private Sub btnPlayAudio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlayAudio.Click
        PlayAudio()
    End Sub
    Private Sub btnStopAudio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopAudio.Click
        StopAudioCapture()
    End Sub
    Private Delegate Sub AddStringToLog1Delegate(ByVal LineToLog As String, ByVal myTextColor As System.Drawing.Color)
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)


    Private Sub btnRefreshAudioDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefreshAudioDevice.Click
        ListAudioCaptureDeviceInCombobox()
    End Sub


End Class
