''' <summary>
''' Describes a Plug and Play device as seven string properties and builds lists of them from WMI.
''' The two public shared functions differ only in the WQL query they pass to GetDevices. GetDevices
''' connects to the local root\cimv2 namespace, runs the query and copies each returned object's
''' fields into a new Device. All WMI access is late-bound, so member names such as ExecQuery and
''' ClassGuid are resolved only at run time.
''' </summary>
Public Class Device
    Private mName As String
    Public Property Name() As String
        Get
            Return Me.mName
        End Get
        Set(ByVal value As String)
            Me.mName = value
        End Set
    End Property

    Private mManufacturer As String

    Public Property Manufacturer() As String
        Get
            Return Me.mManufacturer
        End Get
        Set(ByVal value As String)
            Me.mManufacturer = value
        End Set
    End Property

    Private mDescription As String

    Public Property Description() As String
        Get
            Return Me.mDescription
        End Get
        Set(ByVal value As String)
            Me.mDescription = value
        End Set
    End Property

    Private mService As String

    Public Property Service() As String
        Get
            Return Me.mService
        End Get
        Set(ByVal value As String)
            Me.mService = value
        End Set
    End Property

    Private mDeviceID As String

    Public Property DeviceID() As String
        Get
            Return Me.mDeviceID
        End Get
        Set(ByVal value As String)
            Me.mDeviceID = value
        End Set
    End Property

    Private mPNPDeviceID As String

    Public Property PNPDeviceID() As String
        Get
            Return Me.mPNPDeviceID
        End Get
        Set(ByVal value As String)
            Me.mPNPDeviceID = value
        End Set
    End Property

    Private mClassGUID As String
    Public Property ClassGUID() As String
        Get
            Return Me.mClassGUID
        End Get
        Set(ByVal value As String)
            Me.mClassGUID = value
        End Set
    End Property

    Public Shared Function GetAllDevices() As List(Of Device)
        Return GetDevices("Select * from Win32_PnPEntity")
    End Function

    ''' <summary>
    ''' Lists the Win32_PnPEntity entries whose ConfigManagerErrorCode is not 0, the devices that
    ''' Windows reports as not working.
    ''' </summary>
    Public Shared Function GetNonWorkingDevices() As List(Of Device)
        Return GetDevices("Select * from Win32_PnPEntity Where ConfigManagerErrorCode <> 0")
    End Function

    ''' <summary>
    ''' Devices are added in the order WMI enumerates them, and a query that matches nothing returns
    ''' an empty list, not Nothing.
    ''' </summary>
    Private Shared Function GetDevices(ByVal query As String) As List(Of Device)

        Dim objWMI As Object
        Dim usbdevices As Object
        Dim usbdevice As Device
        Dim item
        Const strComputer = "."
        ' The "." names the local computer, and GetObject raises an exception if the WMI namespace
        ' cannot be bound, which this method does not catch.
        objWMI = GetObject("winmgmts:\\" & strComputer & "\root\cimv2")
        Dim list As New List(Of Device)
        usbdevices = objWMI.ExecQuery(query)
        For Each item In usbdevices
            usbdevice = New Device
            With usbdevice
                ' IIf evaluates both arguments before choosing, so the field is read either way.
                ' Its Object result is converted to String on assignment, so a DBNull field is
                ' stored as "0".
                .mClassGUID = IIf(IsDBNull(item.ClassGuid), 0, item.ClassGuid)
                .mDescription = IIf(IsDBNull(item.Description), 0, item.Description)
                .DeviceID = IIf(IsDBNull(item.DeviceID), 0, item.DeviceID)
                .Manufacturer = IIf(IsDBNull(item.Manufacturer), 0, item.Manufacturer)
                .Name = IIf(IsDBNull(item.Name), 0, item.Name)
                .PNPDeviceID = IIf(IsDBNull(item.PNPDeviceID), 0, item.PNPDeviceID)
                .Service = IIf(IsDBNull(item.Service), 0, item.Service)
            End With
            list.Add(usbdevice)
        Next
        Return list
    End Function

End Class
