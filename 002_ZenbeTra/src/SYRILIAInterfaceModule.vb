' Declares COM interop definitions: HRESULT result codes, a set of GUID constants, and the
' ISourcePropertiesSyrilia interface. Through this interface, managed code asks a filter for its
' frame rate, format and presentation timestamps, and reads or sets its PTS regeneration mode. A
' caller gets the interface by casting a COM filter object to it, then checks each returned
' HRESULT itself.
Imports System.Runtime.InteropServices
Imports System.Security

Friend Module SYRILIAInterfaceModule


    Public Enum HRESULT

        S_OK = 0
        S_FALSE = &H1
        ''' <summary>
        ''' Hex literals like this one are negative Integers, so every failure code below sits under
        ''' zero while S_OK and S_FALSE do not; testing value &lt; 0 separates failure from success.
        ''' </summary>
        E_NOTIMPL = &H80004001
        E_INVALIDARG = &H80070057
        E_NOINTERFACE = &H80004002
        E_FAIL = &H80004005
        E_UNEXPECTED = &H8000FFFF

    End Enum

    Public ReadOnly CLSID_MEdiaType_Video As Guid = New Guid("{73646976-0000-0010-8000-00AA00389B71}")
    Public ReadOnly CLSID_UVC_VIDEO_DEVICE As Guid = New Guid("{fb87a449-50ba-49b3-9b77-f6cdf6f96f72}")

    Public ReadOnly CLSID_AVIDec As Guid = New Guid("{CF49D4E0-1115-11CE-B03A-0020AF0BA770}")

    ' DirectDraw renderer filter
    Public ReadOnly CLSID_DirectDrawRenderer As Guid = New Guid("{70753253-6644-4344-83B4-F12EC43A356C}")

    ' CLSID_Renderer
    Public ReadOnly CLSID_Renderer As Guid = New Guid("{FC580330-A3AA-11D0-81FE-00AA006B832E}")

    ' CLSID_RendererVMR9
    Public ReadOnly CLSID_RendererVMR9 As Guid = New Guid("{608D0225-3B7B-4C75-AE8D-9B5703DD6FC6}")

    Public ReadOnly CLSID_SYRILIAFilterAnalyzer As Guid = New Guid("{AF321E8C-BCE7-47CC-9F12-8D9B6E0D8C42}")

    ''' <summary>
    ''' Must stay equal to the Guid attribute on ISourcePropertiesSyrilia below, because casting a
    ''' filter to the interface asks COM for that attribute's value.
    ''' </summary>
    Public ReadOnly CLSID_SYRILIAFilterAnalyzerSourceProperties As Guid = New Guid("{05BCD40C-E0F9-4b65-9431-6D12CB82D963}")

    ' Interface CLSID_SYRILIAFilterAnalyzerSourceProperties
    <ComImport(), _
    Guid("05BCD40C-E0F9-4b65-9431-6D12CB82D963"), _
    SuppressUnmanagedCodeSecurity(), _
    InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface ISourcePropertiesSyrilia
        ' Pointer Device Mate usage

        <PreserveSig()> _
        Function GetProperty(ByRef pValue As Long) As HRESULT

        ''' <summary>
        ''' With InterfaceIsIUnknown, methods fill vtable slots after IUnknown's three in
        ''' declaration order, so reordering these declarations would call the wrong native method;
        ''' PreserveSig hands back the HRESULT instead of throwing.
        ''' </summary>
        <PreserveSig()> _
        Function GetFrameRate(ByRef pFrameRate As Long) As HRESULT

        ''' <summary>
        ''' VB Long is 64-bit, so each ByRef Long gives the callee a pointer to an 8-byte slot.
        ''' </summary>
        <PreserveSig()> _
        Function GetFormat(ByRef pWidth As Long, ByRef pHeight As Long) As HRESULT

        <PreserveSig()> _
        Function GetPresentationTimeStampLength(ByRef pPresentionLenInt As ULong, ByRef pPresentionLenRest As ULong) As HRESULT

        <PreserveSig()> _
        Function GetPresentationTimeStampStart(ByRef pPresentionTimeStart As Long) As HRESULT

        <PreserveSig()> _
        Function GetPresentationTimeStampStop(ByRef pPresentionTimeStop As Long) As HRESULT

        ''' <summary>
        ''' The flag goes in by value as a single byte; GetPTSRegenerationMode reads it back through
        ''' a ByRef byte.
        ''' </summary>
        <PreserveSig()> _
        Function SetPTSRegenerationMode(ByVal Enable As Byte) As HRESULT

        <PreserveSig()> _
        Function GetPTSRegenerationMode(ByRef pEnable As Byte) As HRESULT

    End Interface

End Module
