''' <summary>
''' Shares HRESULT status codes, S_OK zero and E_ codes with the high bit set, plus two read-only
''' GUIDs built once when the module initializes.
''' </summary>
Module VideoInterfaceModule

    Public Enum HRESULT
        S_OK = 0
        S_FALSE = 1
        E_NOTIMPL = &H80004001
        E_INVALIDARG = &H80070057
        E_NOINTERFACE = &H80004002
        E_FAIL = &H80004005
        E_UNEXPECTED = &H8000FFFF
    End Enum

    Public ReadOnly CLSID_MEdiaType_Video As Guid = New Guid("{73646976-0000-0010-8000-00AA00389B71}")
    Public ReadOnly CLSID_GENIE1080P As Guid = New Guid("{C3EB9DF7-E037-4F62-B90C-5D225F27F481}")

End Module
