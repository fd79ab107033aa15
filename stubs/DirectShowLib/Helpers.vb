' Stand-in for the DirectShowLib library: the helper classes that ZenbeTra uses, doing their work
' through the DirectShow interfaces.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices.ComTypes

Namespace DirectShowLib

    ''' <summary>
    ''' A device of a filter category, as the system device enumerator lists it.
    ''' </summary>
    Public Class DsDevice
        Implements IDisposable

        Private m_Mon As IMoniker

        Public Sub New(ByVal Mon As IMoniker)
            m_Mon = Mon
        End Sub

        Public ReadOnly Property Mon() As IMoniker
            Get
                Return m_Mon
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return GetPropBagValue("FriendlyName")
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the device has no such property.
        ''' </summary>
        Public Function GetPropBagValue(ByVal sPropName As String) As String
            Dim bagObj As Object = Nothing
            Dim val As Object = Nothing
            Dim bagId As Guid = GetType(IPropertyBag).GUID
            Try
                m_Mon.BindToStorage(Nothing, Nothing, bagId, bagObj)
                If DirectCast(bagObj, IPropertyBag).Read(sPropName, val, IntPtr.Zero) <> 0 Then
                    Return Nothing
                End If
                Return CStr(val)
            Catch ex As Exception
                Return Nothing
            Finally
                If bagObj IsNot Nothing AndAlso Marshal.IsComObject(bagObj) Then
                    Marshal.ReleaseComObject(bagObj)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Releases the moniker.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Mon IsNot Nothing Then Marshal.ReleaseComObject(m_Mon)
            m_Mon = Nothing
        End Sub

        ''' <summary>
        ''' An empty array when the category has no device.
        ''' </summary>
        Public Shared Function GetDevicesOfCat(ByVal FilterCategory As Guid) As DsDevice()
            Dim devices As New List(Of DsDevice)
            Dim enumMon As IEnumMoniker = Nothing
            Dim devEnum As ICreateDevEnum = DirectCast(New CreateDevEnum, ICreateDevEnum)
            Dim hr As Integer = devEnum.CreateClassEnumerator(FilterCategory, enumMon, 0)
            DsError.ThrowExceptionForHR(hr)
            If hr = 0 AndAlso enumMon IsNot Nothing Then
                Dim mon(0) As IMoniker
                While enumMon.Next(1, mon, IntPtr.Zero) = 0
                    devices.Add(New DsDevice(mon(0)))
                    mon(0) = Nothing
                End While
            End If
            Return devices.ToArray()
        End Function
    End Class

    Public NotInheritable Class DsError
        ''' <summary>
        ''' Throws for a failure HRESULT (negative); success codes such as S_FALSE pass.
        ''' </summary>
        Public Shared Sub ThrowExceptionForHR(ByVal hr As Integer)
            If hr < 0 Then
                Marshal.ThrowExceptionForHR(hr)
            End If
        End Sub

        Public Shared Function GetErrorText(ByVal hr As Integer) As String
            If hr >= 0 Then
                Return "No error (0x" & hr.ToString("X8") & ")"
            End If
            Return Marshal.GetExceptionForHR(hr).Message
        End Function
    End Class

    Public NotInheritable Class DsUtils
        ''' <summary>
        ''' Frees the format block and the held interface of a media type and clears them.
        ''' </summary>
        Public Shared Sub FreeAMMediaType(ByVal mediaType As AMMediaType)
            If mediaType Is Nothing Then
                Return
            End If
            If mediaType.formatPtr <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(mediaType.formatPtr)
                mediaType.formatPtr = IntPtr.Zero
            End If
            mediaType.formatSize = 0
            If mediaType.unkPtr <> IntPtr.Zero Then
                Marshal.Release(mediaType.unkPtr)
                mediaType.unkPtr = IntPtr.Zero
            End If
        End Sub
    End Class

    ''' <summary>
    ''' An entry of a graph in the Running Object Table; here it only holds the graph.
    ''' </summary>
    Public Class DsROTEntry
        Implements IDisposable
        Private m_Graph As Object

        Public Sub New(ByVal graph As Object)
            m_Graph = graph
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Graph = Nothing
        End Sub
    End Class

    Public NotInheritable Class DsToString
        ''' <summary>
        ''' The name of the MediaSubType member (RGB24, YUY2, UYVY, NV12, YV12, I420, ...), or the
        ''' GUID text for a subtype that has none.
        ''' </summary>
        Public Shared Function MediaSubTypeToString(ByVal guid As Guid) As String
            For Each f As Reflection.FieldInfo In GetType(MediaSubType).GetFields()
                If guid.Equals(f.GetValue(Nothing)) Then
                    Return f.Name
                End If
            Next
            Return guid.ToString()
        End Function
    End Class

End Namespace
