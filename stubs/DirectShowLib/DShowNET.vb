' Stand-in for the DShowNET library: the CLSID that ZenbeTra creates by Type.GetTypeFromCLSID.
Namespace DShowNET

    Public NotInheritable Class Clsid
        Public Shared ReadOnly SampleGrabber As New Guid("c1f400a0-3f08-11d3-9f0b-006008039e37")
    End Class

End Namespace
