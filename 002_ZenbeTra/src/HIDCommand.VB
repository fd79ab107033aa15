Public Class HIDCommand
    ' ----- Enumeration defininf the Hid Commands available on the Device -----

    Public Enum Command
        HID_I2C_WR_CMD = 0
        HID_I2C_RD_CMD
        HID_SPI_WR_CMD
        HID_SPI_RD_CMD
        HID_SPI_ERASE_CMD
        HID_SET_BOOT_CMD
        HID_FPGA_WR_CMD
        HID_FPGA_RD_CMD
        HID_DEBUG_WR
        HID_DEBUG_RD
    End Enum

    ' ----- Maximum payload sizes -----
    Public Const MAXIMUM_SPI_READ_SIZE As Byte = 59
    Public Const MAXIMUM_SPI_WRITE_SIZE As Byte = 56
    Public Const MAXIMUM_FPGA_READ_SIZE As Byte = 58
    Public Const MAXIMUM_FPGA_WRITE_SIZE As Byte = 59

    ' ----- Enumeration definiing the error code available on the Device -----
    Public Enum ErrorCode
        HID_ACK = 0
        HID_BUSY
        HID_BAD_CMD_NUM
        HID_BAD_LENGTH
        HID_BAD_ADDR
        HID_TOO_BAD
        HID_BAD_DATA_LENGTH
        HID_SPI_FAIL
        HID_I2C_NO_ANSWER
        HID_I2C_COMM_FAILED
        HID_NOT_SUPPORTED
        HID_REG_ACCES_NOT_SUPPORTED
        HID_FPGA_NOT_CONFIGURED
        HID_NO_RESPONSE_OR_INVALID
        HID_PC_EXCEPTION
    End Enum
    Public Const MAXIMUM_FX3_ERROR_CODE As Byte = 12
    ' ----- Enumeration defining the different Registers type existing on the Device -----
    Public Enum FX3Register
        VersionMajor = 0
        VersionMinor
        SPIType
        FPGAVersion
        GeneralRegister
        REG_WIDTH_MSB
        REG_WIDTH_LSB
        REG_HEIGHT_MSB
        REG_HEIGHT_LSB
        REG_FRAME_RATE_MSB
        REG_FRAME_RATE_LSB
        REG_VIDEO_GENERAL
        EDID_VERSION
    End Enum

    ' ----- Enumeration defining the FPGA Stat Registers -----
    Public Enum FPGAStatRegister
        Version = 0
        LineRatesLSB
        LineRatesMSB
        FixedAB
    End Enum

    ' ----- Enumeration defining the Hdmi mapping -----
    Public Enum HDMIRxMap
        IO = 0
        CEC = 1
        INFO = 2
        DPLL = 3
        KSV = 4
        EDID = 5
        HDMI = 6
        CP = 7
    End Enum

    ' ----- Enumeration defining the different type of EEPROM available -----
    Public Enum EEPROM
        M25P40 = 0
        M25P80
    End Enum

    ' ----- Size of the SPI EEPROM -----
    Public Const SIZE_SPI_EEPROM As ULong = 524288
    Public Const EEPROM_FX3_BYTE_PER_PAGE As ULong = 256


    ' Video format description
    Public Structure VideoFormat
        Public Locked As Byte
        Public ActiveLinesF0 As UShort
        Public ActivesPixel As UShort
    End Structure

    ' ----- Returns the frame rate (x100) matching the line rate of the given format -----
    Public Shared Function GetFrameRate(ByVal format As VideoFormat, ByVal Linerate As ULong) As ULong
        If format.ActiveLinesF0 = 720 Then
            If Linerate >= LINE_RATE_720p60 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_720p60 + TOLERANCELINE_RATE Then
                Return 6000
            End If
            If Linerate >= LINE_RATE_720p50 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_720p50 + TOLERANCELINE_RATE Then
                Return 5000
            End If
            If Linerate >= LINE_RATE_720p30 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_720p30 + TOLERANCELINE_RATE Then
                Return 3000
            End If
            If Linerate >= LINE_RATE_720p25 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_720p25 + TOLERANCELINE_RATE Then
                Return 2500
            End If
            If Linerate >= LINE_RATE_720p24 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_720p24 + TOLERANCELINE_RATE Then
                Return 2400
            End If
        ElseIf format.ActiveLinesF0 = 1080 Then
            If Linerate >= LINE_RATE_1080p60 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080p60 + TOLERANCELINE_RATE Then
                Return 6000
            End If
            If Linerate >= LINE_RATE_1080p50 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080p50 + TOLERANCELINE_RATE Then
                Return 5000
            End If
            If Linerate >= LINE_RATE_1080p30 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080p30 + TOLERANCELINE_RATE Then
                Return 3000
            End If
            If Linerate >= LINE_RATE_1080p25 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080p25 + TOLERANCELINE_RATE Then
                Return 2500
            End If
            If Linerate >= LINE_RATE_1080p24 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080p24 + TOLERANCELINE_RATE Then
                Return 2400
            End If
        ElseIf format.ActiveLinesF0 = 540 Then
            If Linerate >= LINE_RATE_1080i60 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080i60 + TOLERANCELINE_RATE Then
                Return 6000
            End If
            If Linerate >= LINE_RATE_1080i50 - TOLERANCELINE_RATE And Linerate <= LINE_RATE_1080i50 + TOLERANCELINE_RATE Then
                Return 5000
            End If
        End If

        Return 0
    End Function



    Public Shared MAXIMUM_FX3_REGISTER_INDEX As Byte = FX3Register.FPGAVersion

    Private _MessageID As Byte

    ' ----- Constructor of the class -----
    Sub New()
        Me._MessageID = 1

        Me.clear()

    End Sub

    ' ----- Clean up any ressources being used -------
    Public Sub clear()
        Me._Primitive = Nothing
    End Sub

    Private _Primitive() As Byte

    Public ReadOnly Property MessageId() As Byte
        ' ----- read only property wuold increment the MessageId-----
        Get
            MessageId = _MessageID

            If _MessageID < &HFF Then
                _MessageID += 1
            Else
                _MessageID = 1
            End If

        End Get
    End Property

    ' _record specific spi eeprom locations for each device eeprom SPI
    Public ReadOnly FX3FirmwareInM25P40 As New SPIEPROMLocation(M25P40_FX3_FIRST_PAGE, M25P40_FX3_LAST_PAGE, M25P40_FX3_FIRST_SECTOR, M25P40_FX3_LAST_SECTOR, M25P40_FX3_SIZE, M25P40_FX3_START_ADDRESS, SPILocationDesc.FX3)
    Public ReadOnly FPGABitStreamInM25P40 As New SPIEPROMLocation(M25P40_FPGA_FIRST_PAGE, M25P40_FPGA_LAST_PAGE, M25P40_FPGA_FIRST_SECTOR, M25P40_FPGA_LAST_SECTOR, M25P40_FPGA_SIZE, M25P40_FPGA_START_ADDRESS, SPILocationDesc.FPGA)
    Public ReadOnly EDIDInM25P40 As New SPIEPROMLocation(M25P40_EDID_FIRST_PAGE, M25P40_EDID_LAST_PAGE, M25P40_EDID_FIRST_SECTOR, M25P40_EDID_LAST_SECTOR, M25P40_EDID_SIZE, M25P40_EDID_START_ADDRESS, SPILocationDesc.EDID)

    Public ReadOnly FX3FirmwareInM25P80 As New SPIEPROMLocation(M25P80_FX3_FIRST_PAGE, M25P80_FX3_LAST_PAGE, M25P80_FX3_FIRST_SECTOR, M25P80_FX3_LAST_SECTOR, M25P80_FX3_SIZE, M25P80_FX3_START_ADDRESS, SPILocationDesc.FX3)
    Public ReadOnly FPGABitStreamInM25P80 As New SPIEPROMLocation(M25P80_FPGA_FIRST_PAGE, M25P80_FPGA_LAST_PAGE, M25P80_FPGA_FIRST_SECTOR, M25P80_FPGA_LAST_SECTOR, M25P80_FPGA_SIZE, M25P80_FPGA_START_ADDRESS, SPILocationDesc.FPGA)
    Public ReadOnly EDIDInM25P80 As New SPIEPROMLocation(M25P80_EDID_FIRST_PAGE, M25P80_EDID_LAST_PAGE, M25P80_EDID_FIRST_SECTOR, M25P80_EDID_LAST_SECTOR, M25P80_EDID_SIZE, M25P80_EDID_START_ADDRESS, SPILocationDesc.EDID)


    ' Function required to parse the device answers on the USB communication channel
    Public Function ParseDeviceAnswer(ByVal Answer() As Byte, ByRef ReturnAnswerData() As Byte) As ErrorCode
        Dim _lenData As Integer

        ' exit if the buffer of answer is invalid
        If Answer Is Nothing OrElse Answer.Length < 4 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If

        ' exit if the protocol is invalid
        If Me._Primitive Is Nothing OrElse Me._Primitive.Length < 3 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If

        If Me._Primitive(0) <> Answer(0) Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If

        ' exit if the command number is incorrect
        If Answer(1) <> Me._Primitive(1) Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If

        If Answer(2) < 1 Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        End If

        If Answer(3) = 0 Then
            ' ok only Answer can be return, zero data
        ElseIf Answer(3) > MAXIMUM_FX3_ERROR_CODE Then
            Return ErrorCode.HID_NO_RESPONSE_OR_INVALID
        Else
            ' error reported by the device
            Return CType(Answer(3), ErrorCode)
        End If

        ' looks good... dont forget to remove the command ID and the command number 
        _lenData = CInt(Answer(2)) - 1

        If _lenData Then
            ReDim ReturnAnswerData(_lenData - 1)
            Array.Copy(Answer, 4, ReturnAnswerData, 0, _lenData)
        End If

        Return CType(Answer(3), ErrorCode)
    End Function

    Public Function ParseDeviceAnswer(ByVal Answer() As Byte) As ErrorCode

        Return ParseDeviceAnswer(Answer, Nothing)

    End Function

    ' Protocol function command
    Public Function BuildGetFX3Register(ByVal Register As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_DEBUG_RD ' Read Command
        Me._Primitive(2) = 1 ' Length... 1 register to read >=> 0x01
        Me._Primitive(3) = Register ' Read Address

        Return Me._Primitive
    End Function

    Public Function BuildSetFX3Register(ByVal Register As Byte, ByVal Value As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1 + 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_DEBUG_WR ' write Command
        Me._Primitive(2) = 2 ' Length  >=> 0x02
        Me._Primitive(3) = Register ' Read Address
        Me._Primitive(4) = Value

        Return Me._Primitive
    End Function

    ' Control Register I2C ADRESS
    Public Const AVD7612_I2C_ADDRESS_IO As Byte = &H98
    Public Const AVD7612_I2C_ADDRESS_CEC As Byte = &H80
    Public Const AVD7612_I2C_ADDRESS_INFO As Byte = &H7C
    Public Const AVD7612_I2C_ADDRESS_DPLL As Byte = &H4C
    Public Const AVD7612_I2C_ADDRESS_KSV As Byte = &H64
    Public Const AVD7612_I2C_ADDRESS_EDID As Byte = &H6C
    Public Const AVD7612_I2C_ADDRESS_HDMI As Byte = &H68
    Public Const AVD7612_I2C_ADDRESS_CP As Byte = &H44

    Public Function BuildI2CRead(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Len As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1 + 1 + 1 + 1 - 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_I2C_RD_CMD ' read command
        Me._Primitive(2) = 3 ' Length >=> 0x03
        Me._Primitive(3) = I2CAddress ' I2Cadress
        Me._Primitive(4) = Register ' Read Address
        Me._Primitive(5) = Len


        Return Me._Primitive
    End Function

    Public Function BuildGetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte) As Byte()
        Return BuildI2CRead(I2CAddress, Register, 1)
    End Function

    Public Function BuildI2CWrite(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Data() As Byte) As Byte()
        Dim _lendata As Integer = Data.Length

        Me._Primitive = New Byte(_lendata + 5 - 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_I2C_WR_CMD ' write command
        Me._Primitive(2) = _lendata + 2 ' length = i2c register + data to write
        Me._Primitive(3) = I2CAddress ' I2c adress
        Me._Primitive(4) = Register ' Read Address
        Array.Copy(Data, 0, Me._Primitive, 5, _lendata)

        Return Me._Primitive
    End Function

    Public Function BuildSetI2CRegister(ByVal I2CAddress As Byte, ByVal Register As Byte, ByVal Value As Byte) As Byte()
        Return BuildI2CWrite(I2CAddress, Register, {Value})
    End Function

    Public Const M25P40_FX3_FIRST_PAGE As ULong = 0
    Public Const M25P40_FX3_LAST_PAGE As ULong = 767
    Public Const M25P40_FX3_FIRST_SECTOR As ULong = 0
    Public Const M25P40_FX3_LAST_SECTOR As ULong = 2
    Public Const M25P40_FX3_SIZE As ULong = 196608
    Public Const M25P40_FX3_START_ADDRESS As ULong = 0

    Public Const M25P40_FPGA_FIRST_PAGE As ULong = 768
    Public Const M25P40_FPGA_LAST_PAGE As ULong = 1792
    Public Const M25P40_FPGA_SIZE As ULong = 262144
    Public Const M25P40_FPGA_FIRST_SECTOR As ULong = 3
    Public Const M25P40_FPGA_LAST_SECTOR As ULong = 6
    Public Const M25P40_FPGA_START_ADDRESS As ULong = 196608

    Public Const M25P40_EDID_FIRST_PAGE As ULong = 1793
    Public Const M25P40_EDID_LAST_PAGE As ULong = 2047
    Public Const M25P40_EDID_SIZE As ULong = 256
    Public Const M25P40_EDID_SECTOR_SIZE As ULong = 65536
    Public Const M25P40_EDID_FIRST_SECTOR As ULong = 7
    Public Const M25P40_EDID_LAST_SECTOR As ULong = 7
    Public Const M25P40_EDID_START_ADDRESS As ULong = 524032

    Public Const M25P80_FX3_FIRST_PAGE As ULong = 0
    Public Const M25P80_FX3_LAST_PAGE As ULong = 767
    Public Const M25P80_FX3_FIRST_SECTOR As ULong = 0
    Public Const M25P80_FX3_LAST_SECTOR As ULong = 2
    Public Const M25P80_FX3_SIZE As ULong = 196608
    Public Const M25P80_FX3_START_ADDRESS As ULong = 0

    Public Const M25P80_FPGA_FIRST_PAGE As ULong = 768
    Public Const M25P80_FPGA_LAST_PAGE As ULong = 3584
    Public Const M25P80_FPGA_SIZE As ULong = 720896
    Public Const M25P80_FPGA_FIRST_SECTOR As ULong = 3
    Public Const M25P80_FPGA_LAST_SECTOR As ULong = 13
    Public Const M25P80_FPGA_START_ADDRESS As ULong = 196608

    Public Const M25P80_EDID_FIRST_PAGE As ULong = 3585
    Public Const M25P80_EDID_LAST_PAGE As ULong = 4095
    Public Const M25P80_EDID_SIZE As ULong = 256
    Public Const M25P80_EDID_SECTOR_SIZE As ULong = 65536
    Public Const M25P80_EDID_FIRST_SECTOR As ULong = 15
    Public Const M25P80_EDID_LAST_SECTOR As ULong = 15
    Public Const M25P80_EDID_START_ADDRESS As ULong = 1044224

    ' spi interface destination selector
    Public Enum SPIPortSelect
        SPI_EEPROM_PORT = 0
        SPI_FPGA_PORT
    End Enum

    ' spi eeprom selection info when extracting image(s)
    Public Enum SPILocationDesc
        FX3 = 0
        FPGA
        EDID
    End Enum

    ' class used to contain starting page and sector info for flash programming
    Public Class SPIEPROMLocation
        Dim DestinationValue As SPILocationDesc
        Private _FirstPage As ULong = 0
        Private _LastPage As ULong = 0
        Private _FirstSector As ULong = 0
        Private _LastSector As ULong = 0
        Private _Size As ULong = 0
        Private _FirstAddressActive As ULong = 0
        Private _LocationStartAddress As ULong = 0

        Public Property Destination() As SPILocationDesc
            Get
                Return DestinationValue
            End Get
            Set(ByVal Value As SPILocationDesc)
                DestinationValue = Value
            End Set
        End Property
        Public ReadOnly Property FirstPage() As ULong
            Get
                Return _FirstPage
            End Get
        End Property
        Public ReadOnly Property LastPage() As ULong
            Get
                Return _LastPage
            End Get
        End Property
        Public ReadOnly Property FirstSector() As ULong
            Get
                Return _FirstSector
            End Get
        End Property
        Public ReadOnly Property LastSector() As ULong
            Get
                Return _LastSector
            End Get
        End Property
        Public ReadOnly Property Size() As ULong
            Get
                Return _Size
            End Get
        End Property
        Public ReadOnly Property FirstAddressActive() As ULong
            Get
                Return _FirstAddressActive
            End Get
        End Property
        Public ReadOnly Property LocationStartAddress() As ULong
            Get
                Return _LocationStartAddress
            End Get
        End Property
        Public Sub New(ByVal FirstPage As ULong, ByVal LastPage As ULong, ByVal FirstSector As ULong, ByVal LastSector As ULong, ByVal Size As ULong, ByVal FirstActiveAddress As ULong, ByVal Destination As SPILocationDesc)
            _FirstPage = FirstPage
            _LastPage = LastPage
            _FirstSector = FirstSector
            _LastSector = LastSector
            _Size = Size
            _FirstAddressActive = FirstActiveAddress
            _LocationStartAddress = _FirstPage * EEPROM_FX3_BYTE_PER_PAGE
            Me.DestinationValue = Destination
        End Sub
    End Class

    Public Function BuildReadSPIEEPROMFX3(ByVal Address As ULong, ByVal Len As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1 + 1 + 1 + 1 + 1 + 1 - 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_SPI_RD_CMD ' read command
        Me._Primitive(2) = 5 ' payload Len
        Me._Primitive(3) = &H0 ' Dummy

        Me._Primitive(4) = (Address And &HFF0000) >> 16  ' Read Address
        Me._Primitive(5) = (Address And &HFF00) >> 8
        Me._Primitive(6) = (Address And &HFF)

        Me._Primitive(7) = Len

        Return Me._Primitive
    End Function

    Public Function BuildWriteSPIEEPROMFX3(ByVal Address As ULong, ByVal Data() As Byte) As Byte()
        Dim _Lendata As Integer = Data.Length

        Me._Primitive = New Byte(_Lendata + 7 - 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_SPI_WR_CMD ' write command
        Me._Primitive(2) = _Lendata + 4 ' Payload Len
        Me._Primitive(3) = &H0  ' dummy

        Me._Primitive(4) = (Address And &HFF0000) >> 16  ' Write Address
        Me._Primitive(5) = (Address And &HFF00) >> 8
        Me._Primitive(6) = (Address And &HFF)

        Array.Copy(Data, 0, Me._Primitive, 7, _Lendata)

        Return Me._Primitive
    End Function

    Public Function BuildEraseEEPROMSectorSPIFX3(ByVal Sector As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1 + 1 + 1 - 1) {}

        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_SPI_ERASE_CMD ' erase command
        Me._Primitive(2) = &H2 ' length
        Me._Primitive(3) = &H0 ' Dummy

        Me._Primitive(4) = Sector

        Return Me._Primitive
    End Function

    ' spi control register in the FPGA
    Public Const REG_GENERAL_STOP_FPGA_DOWNLOAD As Byte = &H1

    ' define Special format (Line rate .. Frame rate)
    Public Const LINE_RATE_1080p60 As ULong = 67500
    Public Const LINE_RATE_1080p59 As ULong = 67430
    Public Const LINE_RATE_1080p50 As ULong = 56250
    Public Const LINE_RATE_1080p30 As ULong = 33750
    Public Const LINE_RATE_1080p29 As ULong = 33720
    Public Const LINE_RATE_1080p25 As ULong = 28130
    Public Const LINE_RATE_1080p24 As ULong = 27000
    Public Const LINE_RATE_1080p23 As ULong = 26980

    Public Const LINE_RATE_1080i60 As ULong = 33750
    Public Const LINE_RATE_1080i59 As ULong = 33720
    Public Const LINE_RATE_1080i50 As ULong = 28130

    Public Const LINE_RATE_720p60 As ULong = 45000
    Public Const LINE_RATE_720p59 As ULong = 44960
    Public Const LINE_RATE_720p50 As ULong = 37500
    Public Const LINE_RATE_720p30 As ULong = 22500
    Public Const LINE_RATE_720p29 As ULong = 22480
    Public Const LINE_RATE_720p25 As ULong = 18750
    Public Const LINE_RATE_720p24 As ULong = 18000
    Public Const LINE_RATE_720p23 As ULong = 17990

    ' tolerance in computing incomming line rate
    Public Const TOLERANCELINE_RATE As ULong = 100

    ' spi control register in the FPGA
    Public Function BuildReadFPGA(ByVal control As Byte, ByVal Register As Byte, ByVal Len As Byte) As Byte()
        Me._Primitive = New Byte(1 + 1 + 1 + 1 + 1 + 1 - 1) {}

        If Len > MAXIMUM_FPGA_READ_SIZE Then Len = MAXIMUM_FPGA_READ_SIZE

        control = control Or &H1
        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_FPGA_RD_CMD ' read command
        Me._Primitive(2) = 5 ' Length
        Me._Primitive(3) = control ' control
        Me._Primitive(4) = Register ' Offset Low
        Me._Primitive(5) = Len

        Return Me._Primitive
    End Function
    Public Function BuildWriteFPGA(ByVal control As Byte, ByVal Register As Byte, ByVal Data() As Byte) As Byte()
        Dim _Lendata As Integer = Data.Length

        If _Lendata > MAXIMUM_FPGA_WRITE_SIZE Then
            _Lendata = MAXIMUM_FPGA_WRITE_SIZE
        End If


        control = control And Not &H1
        Me._Primitive = New Byte(_Lendata + 5 - 1) {}
        Me._Primitive(0) = MessageId ' Message Id
        Me._Primitive(1) = Command.HID_FPGA_WR_CMD ' write command
        Me._Primitive(2) = _Lendata + 2 'Length
        Me._Primitive(3) = control ' control
        Me._Primitive(4) = Register ' Offset Low
        Array.Copy(Data, 0, Me._Primitive, 5, _Lendata)

        Return Me._Primitive
    End Function
End Class
