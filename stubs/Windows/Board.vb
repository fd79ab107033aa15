' Stand-in for the USB3 HDMI capture board (FX3 firmware, FPGA, HDMI receiver, capture formats):
' a plain text file describes it, board.txt beside WindowsHost.dll or the file that the
' environment variable USB3_BOARD_FILE names. It is read again at every use.

''' <summary>
''' One capture format of the board's video device.
''' </summary>
Public Class BoardFormat
    Public SubType As String
    Public Width As Integer
    Public Height As Integer
    Public MinRate As Double
    Public MaxRate As Double
End Class

''' <summary>
''' What the board reports, as read from its file.
''' </summary>
Public Class Board
    Public Bootloader As Boolean
    Public ProductId As Integer = 1
    Public FirmwareMajor As Integer = 1
    Public FirmwareMinor As Integer = 12
    Public Fpga As Integer = 35
    Public Status As Integer = 2
    Public Width As Integer = 1920
    Public Height As Integer = 1080
    Public FrameRate As Integer = 6000
    Public Locked As Boolean = True
    Public Edid As Integer = 4
    Public HdmiReceiver As Boolean = True
    Public Busy As Boolean
    Public Formats As New List(Of BoardFormat)

    ''' <summary>
    ''' A reboot keeps the board away until this time.
    ''' </summary>
    Private Shared RebootUntil As DateTime

    Public Shared Function FilePath() As String
        Dim FileName As String = Environment.GetEnvironmentVariable("USB3_BOARD_FILE")
        If String.IsNullOrEmpty(FileName) Then
            FileName = Path.Combine(Path.GetDirectoryName(GetType(Board).Assembly.Location), "board.txt")
        End If
        Return FileName
    End Function

    ''' <summary>
    ''' Reads the board file now.
    ''' </summary>
    ''' <returns>The board, or Nothing when it is unplugged (present=0 or no file) or rebooting.</returns>
    Public Shared Function Current() As Board
        If DateTime.UtcNow < RebootUntil Then Return Nothing
        If Not File.Exists(FilePath()) Then Return Nothing

        Dim Result As New Board
        For Each Line As String In File.ReadAllLines(FilePath())
            If Line.Contains("#") Then Line = Line.Substring(0, Line.IndexOf("#"c))
            Dim Equal As Integer = Line.IndexOf("="c)
            If Equal < 0 Then Continue For
            Dim Value As String = Line.Substring(Equal + 1).Trim()
            Select Case Line.Substring(0, Equal).Trim().ToLowerInvariant()
                Case "present"
                    If Val(Value) = 0 Then Return Nothing
                Case "mode"
                    Result.Bootloader = (Value.ToLowerInvariant() = "bootloader")
                Case "product"
                    Result.ProductId = Convert.ToInt32(Value, 16)
                Case "fx3"
                    Dim Parts() As String = Value.Split("."c)
                    Result.FirmwareMajor = CInt(Val(Parts(0)))
                    Result.FirmwareMinor = If(Parts.Length > 1, CInt(Val(Parts(1))), 0)
                Case "fpga"
                    Result.Fpga = CInt(Val(Value))
                Case "status"
                    Result.Status = CInt(Val(Value))
                Case "width"
                    Result.Width = CInt(Val(Value))
                Case "height"
                    Result.Height = CInt(Val(Value))
                Case "rate"
                    Result.FrameRate = CInt(Val(Value))
                Case "locked"
                    Result.Locked = (Val(Value) <> 0)
                Case "edid"
                    Result.Edid = CInt(Val(Value))
                Case "hdmi"
                    Result.HdmiReceiver = (Val(Value) <> 0)
                Case "busy"
                    Result.Busy = (Val(Value) <> 0)
                Case "format"
                    ' subtype WxH minfps-maxfps
                    Dim Parts() As String = Value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Size() As String = Parts(1).ToLowerInvariant().Split("x"c)
                    Dim Rates() As String = Parts(2).Split("-"c)
                    Result.Formats.Add(New BoardFormat With {.SubType = Parts(0), .Width = CInt(Val(Size(0))),
                        .Height = CInt(Val(Size(1))), .MinRate = Val(Rates(0)), .MaxRate = Val(Rates(Rates.Length - 1))})
            End Select
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The board goes away for about a second, as the FX3 does when it restarts.
    ''' </summary>
    Public Shared Sub Reboot()
        RebootUntil = DateTime.UtcNow.AddSeconds(1)
    End Sub
End Class
