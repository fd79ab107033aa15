Imports System.Runtime.InteropServices
Imports DirectShowLib

Namespace DirectShow
    ''' <summary>
    ''' Shows the property pages of a filter or a pin (ISpecifyPropertyPages) in the system property
    ''' frame.
    ''' </summary>
    Public Class PropertyPage
        Implements IDisposable

        <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True)> _
        Private Shared Function OleCreatePropertyFrame(ByVal hwndOwner As IntPtr, ByVal x As Integer, ByVal y As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszCaption As String, ByVal cObjects As Integer, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppUnk As Object, ByVal cPages As Integer, ByVal lpPageClsID As IntPtr, ByVal lcid As Integer, ByVal dwReserved As Integer, ByVal lpvReserved As IntPtr) As Integer
        End Function

        Private _Name As String
        ''' <summary>
        ''' Dispose only drops this reference and releases no COM object.
        ''' </summary>
        Private _SpecifyPropertyPages As ISpecifyPropertyPages

        Public Sub New(ByVal name As String, ByVal SpecifyPropertyPages As ISpecifyPropertyPages)
            _Name = name
            _SpecifyPropertyPages = SpecifyPropertyPages
        End Sub

        ''' <summary>
        ''' Modal: returns when the user closes the frame.
        ''' </summary>
        Public Sub show(ByVal owner As Control)
            Dim pages As CAUUID
            ' GetPages fills a CAUUID with a count and a COM-allocated array of page CLSIDs; a
            ' failure throws before the Try, so nothing is freed then.
            Dim hr As Integer = _SpecifyPropertyPages.GetPages(pages)
            DsError.ThrowExceptionForHR(hr)
            Try
                ' ppUnk is ByRef Object, so the interface goes through a local; cObjects = 1 shows
                ' the pages for this one object.
                Dim obj As Object = _SpecifyPropertyPages
                hr = OleCreatePropertyFrame(owner.Handle, 0, 0, _Name, 1, obj, pages.cElems, pages.pElems, 0, 0, IntPtr.Zero)
                DsError.ThrowExceptionForHR(hr)
            Finally
                ' The CLSID array from GetPages is freed with the COM allocator even when the
                ' frame call fails.
                Marshal.FreeCoTaskMem(pages.pElems)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _SpecifyPropertyPages = Nothing
        End Sub
    End Class
End Namespace
