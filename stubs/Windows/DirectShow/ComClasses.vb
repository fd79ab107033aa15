' Stand-in for the COM class registry of Windows: the DirectShow classes that the programs create.
Public Class ComClasses
    Public Shared Function Create(ByVal clsid As Guid) As Object
        Return Nothing
    End Function
End Class
