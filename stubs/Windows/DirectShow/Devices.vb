' Stand-in for DirectShow's system device enumerator (CLSID_SystemDeviceEnum): the board's video and
' audio capture devices, each a moniker with a property bag and a filter.
Imports System.Runtime.InteropServices.ComTypes
Imports DirectShowLib

''' <summary>
''' ICreateDevEnum: a category holds the board's device while the board is plugged in and not in
''' bootloader mode.
''' </summary>
Public Class DeviceEnumerator
    Implements ICreateDevEnum

    Public Const VideoDeviceName As String = "USB3 HDMI Capture"
    Public Const AudioDeviceName As String = "USB3 HDMI Capture Audio"
    Public Const CLSID_UVC_VIDEO_DEVICE As String = "{fb87a449-50ba-49b3-9b77-f6cdf6f96f72}"

    ''' <summary>
    ''' An empty category gives S_FALSE and no enumerator, as in Windows.
    ''' </summary>
    Public Function CreateClassEnumerator(ByRef pType As Guid, ByRef ppEnumMoniker As IEnumMoniker, ByVal dwFlags As Integer) As Integer Implements ICreateDevEnum.CreateClassEnumerator
        ppEnumMoniker = Nothing
        Dim Current As Board = Board.Current()
        If Current Is Nothing OrElse Current.Bootloader Then Return 1
        Dim List As New MonikerList
        If pType = FilterCategory.VideoInputDevice Then
            List.Items.Add(New DeviceMoniker(VideoDeviceName, False))
        ElseIf pType = FilterCategory.AudioInputDevice Then
            List.Items.Add(New DeviceMoniker(AudioDeviceName, True))
        Else
            Return 1
        End If
        ppEnumMoniker = ComClasses.HandOutEnumerator(List)
        Return 0
    End Function
End Class

''' <summary>
''' The monikers of one category, handed out one by one.
''' </summary>
Public Class MonikerList
    Implements IEnumMoniker

    Public Items As New List(Of DeviceMoniker)
    Private Position As Integer

    Public Function [Next](ByVal celt As Integer, ByVal rgelt() As IMoniker, ByVal pceltFetched As IntPtr) As Integer Implements IEnumMoniker.Next
        Dim Fetched As Integer = 0
        While Fetched < celt AndAlso Position < Items.Count
            rgelt(Fetched) = CType(ComClasses.HandOut(Items(Position)), IMoniker)
            Fetched += 1
            Position += 1
        End While
        If pceltFetched <> IntPtr.Zero Then Marshal.WriteInt32(pceltFetched, Fetched)
        Return If(Fetched = celt, 0, 1)
    End Function

    ''' <summary>
    ''' Skip answers S_FALSE whenever the position ends at the end of the list, even when all celt
    ''' monikers were skipped (one item, Skip(1) gives 1), unlike Windows, where S_OK means that all
    ''' celt were skipped.
    ''' </summary>
    Public Function Skip(ByVal celt As Integer) As Integer Implements IEnumMoniker.Skip
        Position = Math.Min(Items.Count, Position + celt)
        Return If(Position < Items.Count, 0, 1)
    End Function

    Public Sub Reset() Implements IEnumMoniker.Reset
        Position = 0
    End Sub

    Public Sub Clone(ByRef ppenum As IEnumMoniker) Implements IEnumMoniker.Clone
        Dim Copy As New MonikerList
        Copy.Items.AddRange(Items)
        Copy.Position = Position
        ppenum = ComClasses.HandOutEnumerator(Copy)
    End Sub
End Class

''' <summary>
''' A capture device of the board: BindToStorage gives its property bag, BindToObject a new filter.
''' </summary>
Public Class DeviceMoniker
    Implements IMoniker

    Public Name As String
    Public Audio As Boolean

    Public Sub New(ByVal name As String, ByVal audio As Boolean)
        Me.Name = name
        Me.Audio = audio
    End Sub

    ''' <summary>
    ''' riidResult is ignored: a new capture filter is always handed out, unlike Windows, where the
    ''' moniker gives the interface asked for.
    ''' </summary>
    Public Sub BindToObject(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef riidResult As Guid, ByRef ppvResult As Object) Implements IMoniker.BindToObject
        Dim Current As Board = Board.Current()
        If Current Is Nothing OrElse Current.Bootloader Then
            Throw New COMException("The device is not connected.", &H8007048F)
        End If
        If Audio Then
            ppvResult = ComClasses.HandOut(New AudioCaptureFilter)
        Else
            ppvResult = ComClasses.HandOut(New VideoCaptureFilter(Current.Formats))
        End If
    End Sub

    ''' <summary>
    ''' riid is ignored: the property bag is always given.
    ''' </summary>
    Public Sub BindToStorage(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef riid As Guid, ByRef ppvObj As Object) Implements IMoniker.BindToStorage
        ppvObj = ComClasses.HandOut(New DevicePropertyBag(Me))
    End Sub

    Public Sub GetDisplayName(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef ppszDisplayName As String) Implements IMoniker.GetDisplayName
        ppszDisplayName = "@device:pnp:\\?\usb#vid_2997#" & Name
    End Sub

#Region " Not used "
    Public Sub CommonPrefixWith(ByVal pmkOther As IMoniker, ByRef ppmkPrefix As IMoniker) Implements IMoniker.CommonPrefixWith
        Throw New NotImplementedException()
    End Sub

    Public Sub ComposeWith(ByVal pmkRight As IMoniker, ByVal fOnlyIfNotGeneric As Boolean, ByRef ppmkComposite As IMoniker) Implements IMoniker.ComposeWith
        Throw New NotImplementedException()
    End Sub

    Public Sub [Enum](ByVal fForward As Boolean, ByRef ppenumMoniker As IEnumMoniker) Implements IMoniker.Enum
        ppenumMoniker = Nothing
    End Sub

    Public Sub GetClassID(ByRef pClassID As Guid) Implements IMoniker.GetClassID
        Throw New NotImplementedException()
    End Sub

    Public Sub GetSizeMax(ByRef pcbSize As Long) Implements IMoniker.GetSizeMax
        Throw New NotImplementedException()
    End Sub

    Public Sub GetTimeOfLastChange(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef pFileTime As ComTypes.FILETIME) Implements IMoniker.GetTimeOfLastChange
        Throw New NotImplementedException()
    End Sub

    Public Sub Hash(ByRef pdwHash As Integer) Implements IMoniker.Hash
        pdwHash = Name.GetHashCode()
    End Sub

    Public Sub Inverse(ByRef ppmk As IMoniker) Implements IMoniker.Inverse
        Throw New NotImplementedException()
    End Sub

    Public Function IsDirty() As Integer Implements IMoniker.IsDirty
        Return 1
    End Function

    ''' <summary>
    ''' Always S_FALSE, even for the same moniker, unlike a Windows device moniker, which answers
    ''' S_OK when both name the same device.
    ''' </summary>
    Public Function IsEqual(ByVal pmkOtherMoniker As IMoniker) As Integer Implements IMoniker.IsEqual
        Return 1
    End Function

    Public Function IsRunning(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByVal pmkNewlyRunning As IMoniker) As Integer Implements IMoniker.IsRunning
        Return 1
    End Function

    Public Function IsSystemMoniker(ByRef pdwMksys As Integer) As Integer Implements IMoniker.IsSystemMoniker
        pdwMksys = 0
        Return 1
    End Function

    Public Sub Load(ByVal pStm As IStream) Implements IMoniker.Load
        Throw New NotImplementedException()
    End Sub

    Public Sub ParseDisplayName(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppmkOut As IMoniker) Implements IMoniker.ParseDisplayName
        Throw New NotImplementedException()
    End Sub

    Public Sub Reduce(ByVal pbc As IBindCtx, ByVal dwReduceHowFar As Integer, ByRef ppmkToLeft As IMoniker, ByRef ppmkReduced As IMoniker) Implements IMoniker.Reduce
        Throw New NotImplementedException()
    End Sub

    Public Sub RelativePathTo(ByVal pmkOther As IMoniker, ByRef ppmkRelPath As IMoniker) Implements IMoniker.RelativePathTo
        Throw New NotImplementedException()
    End Sub

    Public Sub Save(ByVal pStm As IStream, ByVal fClearDirty As Boolean) Implements IMoniker.Save
        Throw New NotImplementedException()
    End Sub
#End Region
End Class

''' <summary>
''' FriendlyName and CLSID of a device, as strings.
''' </summary>
Public Class DevicePropertyBag
    Implements IPropertyBag

    Private Device As DeviceMoniker

    Public Sub New(ByVal device As DeviceMoniker)
        Me.Device = device
    End Sub

    ''' <summary>
    ''' E_INVALIDARG for a property the device does not have.
    ''' </summary>
    Public Function Read(ByVal pszPropName As String, ByRef pVar As Object, ByVal pErrorLog As IntPtr) As Integer Implements IPropertyBag.Read
        ' Only FriendlyName and CLSID are known here, unlike the bag of a Windows USB capture
        ' device, which also holds DevicePath.
        Select Case pszPropName
            Case "FriendlyName"
                pVar = Device.Name
            Case "CLSID"
                pVar = DeviceEnumerator.CLSID_UVC_VIDEO_DEVICE
            Case Else
                Return &H80070057
        End Select
        Return 0
    End Function
End Class
