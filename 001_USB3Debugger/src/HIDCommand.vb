Public Class HIDCommand
#Region "Device macros"
    ''' <summary>
    ''' The highest error code that a device answer may carry.
    ''' </summary>
    Public Const MAXIMUM_FX3_ERROR_CODE As Byte = 12

#End Region

#Region "Enumerator"
    Enum Command
        HID_RESERVED0_CMD = 0   '<RESERVED COMMAND >
        HID_RESERVED1_CMD = 1   '<RESERVED COMMAND >
        HID_RESERVED2_CMD = 2   '<RESERVED COMMAND >
        HID_RESERVED3_CMD = 3   '<RESERVED COMMAND >
        HID_RESERVED4_CMD = 4   '<RESERVED COMMAND >
        HID_RESERVED5_CMD = 5   '<RESERVED COMMAND >
        HID_RESERVED6_CMD = 6   '<RESERVED COMMAND >
        HID_RESERVED7_CMD = 7   '<RESERVED COMMAND >
        HID_FX3_WRITE_CMD = 8   '<REQUEST WRITE REGISTER(S) ON THE FX3    TO PC
        HID_FX3_READ_CMD = 9    '<REQUEST READ REGISTER(S) ON THE FX3     TO PC
    End Enum

    ''' <summary>
    ''' Codes 0 to 12 come from the device. ParseDeviceAnswer returns 13 when an answer is missing
    ''' or does not match the request.
    ''' </summary>
    Public Enum ErrorCode 'REQUEST  TO PC
        HID_ACK = 0                     '< Normal ACK         TO PC
        HID_BUSY = 1                    '< DEVICE IS BUSY     TO PC
        HID_BAD_CMD_NUM = 2             '< BAD COMMAND NUMBER TO PC
        HID_BAD_LENGTH = 3              '< BAD COMMAND LENGTH TO PC
        HID_BAD_ADDR = 4                '< BAD REGISTER       TO PC
        HID_TOO_BAD = 5                '< FX3               TO PC
        HID_BAD_DATA_LENGTH = 6         '< BAD DATA LENGTH    TO PC
        HID_SPI_FAIL = 7                '< SPI COMM ERROR     TO PC
        HID_I2C_NO_ANSWER = 8           '< NO ANSWER FROM I2C DEVICE
        HID_I2C_COMM_FAILED = 9         '< I2C COMM FAILED
        HID_NOT_SUPPORTED = 10          '< CURRENTLY NOT SUPPORTED
        HID_REG_ACCES_NOT_SUPPORTED = 11 '< REGISTER ACCESS NOT SUPPORTE
        HID_FPGA_NOT_CONFIGURED = 12    '< FPGA NOT CONFIGURED
        HID_NO_RESPONSE_OR_INVALID = 13 '<No response or Bad response
        HID_PC_EXCEPTION = 14


    End Enum

    Enum FX3Register
        VersionMajor = 0
        VersionMinor = 1
        SPIType = 2
        FPGAVersion = 3
        GeneralRegister = 4
        REG_WIDTH_MSB = 5
        REG_WIDTH_LSB = 6
        REG_HEIGHT_MSB = 7
        REG_HEIGHT_LSB = 8
        REG_FRAME_RATE_MSB = 9
        REG_FRAME_RATE_LSB = 10
        REG_VIDEO_GENERAL = 11
        EDID_VERSION = 12

    End Enum
#End Region

#Region "Structure"
    Public Structure VideoFormat
        Dim Locked As Byte
        Dim ActiveLinesF0 As UInt16
        Dim ActivesPixel As UInt16

    End Structure
#End Region

#Region "Internal variables"
    Private _MessageID As Byte = 1
    ''' <summary>
    ''' Holds the last request built, so that ParseDeviceAnswer can match the answer's message ID
    ''' and command against it.
    ''' </summary>
    Private _Primitive() As Byte
#End Region

#Region "properties"

    ''' <summary>
    ''' Each read advances the counter, so read it only once per request. It runs from 1 to 255 and
    ''' then back to 1, and is never 0.
    ''' </summary>
    Public ReadOnly Property MessageId() As Byte
        Get
            Dim Ret As Byte = _MessageID
            If _MessageID = 255 Then
                _MessageID = 1
            Else
                _MessageID += 1
            End If
            Return Ret
        End Get
    End Property
#End Region
    Sub New()
        clear()
    End Sub

    Sub clear()
        ' While no request is stored, every answer parses as HID_NO_RESPONSE_OR_INVALID.
        _Primitive = Nothing
    End Sub

    ''' <summary>
    ''' Parse the Device Answer
    ''' </summary>
    ''' <param name="Answer">Answer from FX3</param>
    ''' <param name="ReturnAnswerData">Returned Data excluding 4 bytes of the answer </param>
    ''' <returns>Returns Errors Code </returns>
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte, ByRef ReturnAnswerData() As Byte) As HIDCommand.ErrorCode
        ' An answer holds the message ID, the command, a count of the error byte plus data bytes,
        ' the error code, and then the data.
        If Answer Is Nothing OrElse Answer.Length < 4 Then Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        If _Primitive Is Nothing OrElse _Primitive.Length < 3 Then Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        ' An answer to an older request fails here, because each build replaces the stored ID.
        If (_Primitive(0) <> Answer(0)) Then Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        If Answer(1) <> _Primitive(1) Then Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        If Answer(2) < 1 Then Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        'Error code
        If Answer(3) = 0 Then
            ' Do not exit here to allow data
        ElseIf Answer(3) > MAXIMUM_FX3_ERROR_CODE Then
            Return HIDCommand.ErrorCode.HID_NO_RESPONSE_OR_INVALID
        Else
            Return CType(Answer(3), HIDCommand.ErrorCode)
        End If

        'return data here
        Dim DataLength As Integer = Answer(2) - 1
        ' Answer(2) is at least 1 here. For example, a count of 3 gives 2 data bytes copied from
        ' index 4. With no data, ReturnAnswerData is left as it was passed.
        If DataLength Then
            ReDim ReturnAnswerData(DataLength - 1)
            Array.Copy(Answer, 4, ReturnAnswerData, 0, DataLength)
        End If

        ' Only an error code of 0 reaches this line, so this is HID_ACK.
        Return Answer(3)

    End Function

    ''' <summary>
    ''' Parse the Device Answer
    ''' </summary>
    ''' <param name="Answer">Answer from FX3</param>
    ''' <returns>Returns Errors Code </returns>
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte) As HIDCommand.ErrorCode
        Dim Temp() As Byte = Nothing
        Return ParseDeviceAnswer(Answer, Temp)
    End Function

#Region "Command builder"
    'Build Get FX3 register
    Public Function BuildGetFX3Register(ByVal Register As Byte) As Byte()
        ' The returned array is the stored request itself, so changing it changes what answers are
        ' matched against.
        ReDim _Primitive(3)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_FX3_READ_CMD
        _Primitive(2) = 1             '; //Number reg to set
        _Primitive(3) = Register
        Return _Primitive
    End Function
    Public Function BuildSetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As Byte()
        ' Byte 2 equals the number of bytes after it: 1 for a read and 2 for a write.
        ReDim _Primitive(4)
        _Primitive(0) = MessageId
        _Primitive(1) = Command.HID_FX3_WRITE_CMD
        _Primitive(2) = 2           ' Number reg to set
        _Primitive(3) = Register
        _Primitive(4) = Value
        Return _Primitive
    End Function
#End Region

End Class
