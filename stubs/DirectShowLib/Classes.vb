' Stand-in for the DirectShowLib library: the DirectShow COM classes that ZenbeTra creates with New
' (real CLSIDs; New calls CoCreateInstance).
Namespace DirectShowLib

    <ComImport(), Guid("e436ebb3-524f-11ce-9f53-0020af0ba770")> _
    Public Class FilterGraph
    End Class

    <ComImport(), Guid("bf87b6e1-8c27-11d0-b3f0-00aa003761c5")> _
    Public Class CaptureGraphBuilder2
    End Class

    ''' <summary>
    ''' The system device enumerator (CLSID_SystemDeviceEnum).
    ''' </summary>
    <ComImport(), Guid("62be5d10-60eb-11d0-bd3b-00a0c911ce86")> _
    Public Class CreateDevEnum
    End Class

    <ComImport(), Guid("cf49d4e0-1115-11ce-b03a-0020af0ba770")> _
    Public Class AVIDec
    End Class

    ''' <summary>
    ''' The colour space converter (CLSID_Colour).
    ''' </summary>
    <ComImport(), Guid("1643e180-90f5-11ce-97d5-00aa0055595a")> _
    Public Class Colour
    End Class

    <ComImport(), Guid("e30629d1-27e5-11ce-875d-00608cb78066")> _
    Public Class AudioRender
    End Class

End Namespace
