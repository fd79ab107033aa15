Imports System
Imports System.Runtime.InteropServices


Friend NotInheritable Class Debugging
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Short = 4096
    <DllImport("kernel32.dll", EntryPoint:="FormatMessage", SetLastError:=True, CharSet:=CharSet.Auto)> Public Shared Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As Long, ByVal dwMessageId As Integer, ByVal dwLanguageZId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer

    End Function

    Friend Function ResultOfAPICall(ByRef functionName As String) As String
        Dim num As Integer
        Dim retString As String = ""
        Dim e As Integer
        ' The buffer holds 129 null characters, but FormatMessage is told 128, which leaves one
        ' spare for the terminating null.
        retString = New [String](Chr(0), 129)
        ' Read the error first, because the FormatMessage call below sets its own last error.
        e = Marshal.GetLastWin32Error()
        num = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 0, e, 0, retString, 128, 0)
        If num > 2 Then
            ' Drop the two characters at the end of the num characters written, the line break
            ' that ends a system message.
            retString = retString.Remove(num - 2, 2)
        End If
        retString = vbCrLf & functionName & vbCrLf & "Result = " & retString & vbCrLf
        Return retString
    End Function
End Class
