' Stand-in for the COM class registry of Windows: the DirectShow classes that the programs create,
' and the way host objects are handed to the programs as COM objects.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.ComTypes
Imports DirectShowLib

Public Class ComClasses
    Public Shared ReadOnly CLSID_Renderer As New Guid("FC580330-A3AA-11D0-81FE-00AA006B832E")
    Public Shared ReadOnly CLSID_RendererVMR9 As New Guid("608D0225-3B7B-4C75-AE8D-9B5703DD6FC6")
    Public Shared ReadOnly CLSID_SYRILIAFilterAnalyzer As New Guid("AF321E8C-BCE7-47CC-9F12-8D9B6E0D8C42")

    ''' <summary>
    ''' A new object of the class, or Nothing for a class that is not registered (Mono aborts when
    ''' Activator.CreateInstance gets that answer, so every class made that way must be here).
    ''' </summary>
    Public Shared Function Create(ByVal clsid As Guid) As Object
        If clsid = GetType(FilterGraph).GUID Then Return New GraphManager
        If clsid = GetType(CaptureGraphBuilder2).GUID Then Return New CaptureBuilder
        If clsid = GetType(CreateDevEnum).GUID Then Return New DeviceEnumerator
        If clsid = GetType(AVIDec).GUID Then Return New PassThroughFilter("AVI Decompressor")
        If clsid = GetType(Colour).GUID Then Return New PassThroughFilter("Color Space Converter")
        If clsid = GetType(AudioRender).GUID Then Return New AudioRendererFilter
        If clsid = CLSID_Renderer OrElse clsid = CLSID_RendererVMR9 Then Return New VideoRendererFilter
        If clsid = CLSID_SYRILIAFilterAnalyzer Then Return New AnalyzerFilter
        Return Nothing
    End Function

#Region " Objects handed out "
    <DllImport("ole32.dll")> _
    Private Shared Function DsProxyWrap(ByVal unk As IntPtr) As IntPtr
    End Function

    <DllImport("ole32.dll")> _
    Private Shared Function DsProxyInner(ByVal unk As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' A COM object of Mono for a host object that leaves through an out parameter: Mono would hand
    ''' the plain object on, which Marshal.ReleaseComObject refuses, so it gets a native proxy of it.
    ''' </summary>
    Public Shared Function HandOut(ByVal obj As Object) As Object
        If obj Is Nothing Then Return Nothing
        Dim Unknown As IntPtr = Marshal.GetIUnknownForObject(obj)
        Dim Proxy As IntPtr = DsProxyWrap(Unknown)
        Marshal.Release(Unknown)
        Dim Result As Object = Marshal.GetObjectForIUnknown(Proxy)
        Marshal.Release(Proxy)
        Return Result
    End Function

    ''' <summary>
    ''' The host object behind an argument: a proxy made by HandOut comes back as a COM object.
    ''' </summary>
    Public Shared Function TakeIn(ByVal obj As Object) As Object
        If obj Is Nothing OrElse Not Marshal.IsComObject(obj) Then Return obj
        Dim Unknown As IntPtr = Marshal.GetIUnknownForObject(obj)
        Dim Result As Object = Marshal.GetObjectForIUnknown(DsProxyInner(Unknown))
        Marshal.Release(Unknown)
        Return Result
    End Function

    ''' <summary>
    ''' A COM object of Mono whose IEnumMoniker calls run in managed code: Mono cannot marshal the
    ''' moniker array of IEnumMoniker.Next through COM, and the programs release the enumerator with
    ''' Marshal.ReleaseComObject.
    ''' </summary>
    Public Shared Function HandOutEnumerator(ByVal list As MonikerList) As IEnumMoniker
        Dim Unknown As IntPtr = Marshal.GetIUnknownForObject(list)
        Dim Proxy As IntPtr = DsProxyWrap(Unknown)
        Marshal.Release(Unknown)
        Dim Result As MonikerEnumerator = CType(Marshal.GetTypedObjectForIUnknown(Proxy, GetType(MonikerEnumerator)), MonikerEnumerator)
        Marshal.Release(Proxy)
        Result.Attach(list)
        Return Result
    End Function
#End Region
End Class

''' <summary>
''' A COM class of the host that is never created with New; its subclasses become COM objects of
''' Mono whose own methods run in managed code.
''' </summary>
<ComImport(), Guid("6d0c1a52-3f3e-4d8e-9c55-2b1f3e0f7a11")> _
Public Class HostComObject
End Class

''' <summary>
''' The enumerator that the programs get. Mono runs its methods on the bare COM object, so it keeps
''' no fields: its list is looked up by that object.
''' </summary>
Public Class MonikerEnumerator
    Inherits HostComObject
    Implements IEnumMoniker

    Private Shared Lists As New ConditionalWeakTable(Of Object, MonikerList)

    Public Sub Attach(ByVal list As MonikerList)
        Lists.Add(Me, list)
    End Sub

    Private Function List() As MonikerList
        Dim Result As MonikerList = Nothing
        Lists.TryGetValue(Me, Result)
        Return Result
    End Function

    Public Function [Next](ByVal celt As Integer, ByVal rgelt() As IMoniker, ByVal pceltFetched As IntPtr) As Integer Implements IEnumMoniker.Next
        Return List().Next(celt, rgelt, pceltFetched)
    End Function

    Public Function Skip(ByVal celt As Integer) As Integer Implements IEnumMoniker.Skip
        Return List().Skip(celt)
    End Function

    Public Sub Reset() Implements IEnumMoniker.Reset
        List().Reset()
    End Sub

    Public Sub Clone(ByRef ppenum As IEnumMoniker) Implements IEnumMoniker.Clone
        List().Clone(ppenum)
    End Sub
End Class
