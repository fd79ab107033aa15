Namespace Global.VBLibraries.Utils

    ''' <summary>
    ''' Text, number and time helpers shared by the programs.
    ''' </summary>
    Public NotInheritable Class BaseUtility

        ''' <summary>
        ''' Returns the text without its spaces.
        ''' </summary>
        Public Shared Function RemoveSpace(ByVal text As String) As String
            Return text.Replace(" ", "")
        End Function

        ''' <summary>
        ''' True when the text is not empty and holds hexadecimal digits only.
        ''' </summary>
        Public Shared Function IsHexadecimalString(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each c As Char In text
                If Not Uri.IsHexDigit(c) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' True when the text is a number from min to max, both included.
        ''' </summary>
        Public Shared Function isNumber(ByVal text As String, ByVal min As Single, ByVal max As Single) As Boolean
            Dim value As Single
            Return Single.TryParse(text, value) AndAlso value >= min AndAlso value <= max
        End Function

        Public NotInheritable Class Convert
            ''' <summary>
            ''' Turns each pair of hexadecimal digits into a byte, from the left; an odd last digit
            ''' makes a byte of its own ("123" gives 12 03).
            ''' </summary>
            Public Shared Function StringOfHexToByteArray(ByVal hexString As String) As Byte()
                Dim bytes((hexString.Length + 1) \ 2 - 1) As Byte
                For i As Integer = 0 To hexString.Length - 1 Step 2
                    bytes(i \ 2) = System.Convert.ToByte(hexString.Substring(i, Math.Min(2, hexString.Length - i)), 16)
                Next
                Return bytes
            End Function
        End Class

        Public NotInheritable Class Time
            ''' <summary>
            ''' The computer's time as hours, minutes and seconds (and milliseconds), joined by the separator.
            ''' </summary>
            Public Shared Function DisplayComputerTime(ByVal showMilliseconds As Boolean, ByVal separator As Char) As String
                Dim current As DateTime = DateTime.Now
                Dim text As String = String.Format("{0:00}{3}{1:00}{3}{2:00}", current.Hour, current.Minute, current.Second, separator)
                If showMilliseconds Then text &= String.Format("{0}{1:000}", separator, current.Millisecond)
                Return text
            End Function

            ''' <summary>
            ''' Blocks the calling thread for the given milliseconds.
            ''' </summary>
            Public Shared Sub Wait(ByVal milliseconds As Integer)
                System.Threading.Thread.Sleep(milliseconds)
            End Sub

            ''' <summary>
            ''' Milliseconds counted from a fixed start; it does not wrap.
            ''' </summary>
            Public Shared Function GetTickCount() As Long
                Return CLng(Stopwatch.GetTimestamp() / Stopwatch.Frequency * 1000)
            End Function
        End Class

    End Class

End Namespace
