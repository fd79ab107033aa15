Imports System
Imports System.Runtime.InteropServices


Friend NotInheritable Class Debugging
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Short = 4096
    Public Const FORMAT_MESSAGE_IGNORE_INSERTS As Short = 512
    <DllImport("kernel32.dll", EntryPoint:="FormatMessage", SetLastError:=True, CharSet:=CharSet.Auto)> Public Shared Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As Long, ByVal dwMessageId As Integer, ByVal dwLanguageZId As Integer, ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer

    End Function

    Friend Function ResultOfAPICall(ByRef functionName As String) As String
        Dim num As Integer
        Dim retString As String = ""
        Dim e As Integer
        ' The buffer holds 129 characters, but FormatMessage is told 128, which leaves one
        ' spare for the terminating null.
        Dim Buffer As New System.Text.StringBuilder(129)
        ' Read the error first, because the FormatMessage call below sets its own last error.
        e = Marshal.GetLastWin32Error()
        num = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS, 0, e, 0, Buffer, 128, 0)
        ' Only the num characters written come back, without the unused rest of the buffer.
        retString = Buffer.ToString()
        If num > 2 Then
            ' Drop the two characters at the end of the num characters written, the line break
            ' that ends a system message.
            retString = retString.Remove(num - 2, 2)
        End If
        retString = vbCrLf & functionName & vbCrLf & "Result = " & retString & vbCrLf
        Return retString
    End Function
End Class
