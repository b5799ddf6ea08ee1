Imports System.IO.Ports
Imports Priretra.DeviceAndPowerNotificationListener

Public Class RFIDReader
    Private bHostIsWap3 As Boolean = False

    Private Declare Ansi Function ExpansionUSBEnablePower Lib "Wap3UsbPower.dll" (ByVal bEnable As Boolean) As Integer
    Private Declare Ansi Function GetUsbPowerState Lib "Wap3UsbPower.dll" () As Boolean
    Private Declare Ansi Function Wap4USBEnablePower Lib "Wap4UsbPower.dll" Alias "ExpansionUSBEnablePower" (ByVal bEnable As Boolean) As Boolean
    Private Declare Ansi Function Wap4USBGetPowerState Lib "Wap4UsbPower.dll" Alias "ExpansionUSBGetPowerState" () As Integer
    Private Declare Ansi Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer

    ''' <summary>
    ''' Represents transponder types
    ''' </summary>
    Public Enum TransponderType As Byte
        HDX = &H1
        H4002 = &H2
        FDX_B = &H5
        FDX_ADV = &H6
        HDX_ADV = &H7
        UNKNOWN = &H7F
        NOTRANSPONDER = &HFF
    End Enum

    ''' <summary>
    ''' Represents logEvent codes
    ''' </summary>
    Public Enum logEventConstants
        info_success = 100
        info_error = 200

        info_power_notification = 0
        err_no_virtual_comport = 200

        info_usb_port_open_start = 1
        info_usb_port_open_success = 101
        err_port_open = 201

        info_usb_port_close_start = 2
        info_usb_port_close_success = 102
        err_port_close = 202

        info_usb_port_reopen_start = 3
        info_set_usb_power_switched_off = 4
        info_set_usb_power_switched_on = 5

        info_device_attached = 6
        info_device_detached = 7

        err_write_port = 230
        err_write_after_open = 231
        err_port_open_test = 232

    End Enum

    Public Enum AnimalTag
        unknown = -1
        FlagCleared = 0
        FlagSet = 1
    End Enum

    Public Enum ConnectionTypes
        USB_CDC = 1
        UART = 0
    End Enum

    Public Enum DataBlockPresentFlag
        unknown = -1
        FlagCleared = 0
        FlagSet = 1
    End Enum

    Public Enum ErrorConstants
        TIMEOUT = 1
        NAK_RECEIVED = 2
        UNKNOWN_ERROR = 3
    End Enum

    Public Enum PortOpenErrorHandling As Byte
        CATCH_SHOW_ERROR_MESSAGE = 0
        CATCH_NO_ERROR_MESSAGE = 1
        DO_NOT_CATCH = 2
    End Enum

    Public Enum ReaderModelId
        DEFAULT_READER = 0
        AIR200 = 1
        AIR300 = 8661
        ABR200 = 8660
        ASR400 = 2
        ASR550 = 8545
    End Enum

    Public Enum Sound As Byte
        SCANGOOD = 1
        SCANERROR = 2
    End Enum

    Const STX As Byte = &H2
    Const ETX As Byte = &H3
    Const DLE As Byte = &H10
    Const CR As Byte = &HD
    Const LF As Byte = &HA
    Dim STXreceived As Boolean
    Dim DLEreceived As Boolean

    ''' <summary>
    ''' Both receive buffers hold 1024 bytes; a longer frame or line is discarded.
    ''' </summary>
    Const BUFSIZE As Integer = 1024
    Dim rxBuffer_private(BUFSIZE - 1) As Byte

    Dim rxCount_private As Integer
    Dim rxCRC As Byte

    Dim rxBuffer_public(BUFSIZE - 1) As Byte
    Dim rxCount_public As Integer
    Private rx_character_tics As Integer

    ''' <summary>
    ''' Filled by buildTagInfo for framed reads and by evalPrivateRxBuffer for frameless ones. After
    ''' ClearTagInfo, numeric fields hold −1 until decoded.
    ''' </summary>
    Public Structure TAGINFOPTYPE
        Public TagNumberString As String
        Public TagType As Byte
        Public AnimalFlag As AnimalTag
        Public TagNumber64BitHex As String
        Public TimeStamp As DateTime
        Public CountryCode As Integer
        Public NationalID As Int64
        Public UserInformationField As Integer
        Public ReservedZone As Integer
        Public DatablockPresent As DataBlockPresentFlag
        Public RetaggingCounter As Integer
        Public AntennaNumber As Byte

        ''' <summary>
        ''' Me is passed by value, so the structure is formatted as it stands at the call.
        ''' </summary>
        Public Function TagNumberString_Iso24631(Optional ByVal StartCharacter As Byte = 2, Optional ByVal TimeStamp As Boolean = True) As String
            Return tagNumber64Bit_to_iso24631(Me, StartCharacter, TimeStamp)
        End Function

        Public Function TagNumberString_udf(ByVal FormatString As String) As String
            Return tagNumber64Bit_to_string(Me, FormatString)
        End Function

    End Structure

    Public Structure ASR_struct_Device_Check
        Public inputVoltage As Integer
        Public transmitterVoltage As Integer
        Public antennaVoltage As Integer
        Public phase As Integer
    End Structure

    Public Structure ASR_struct_AntennaStatus
        Public antennaVoltage As Integer
        Public phase As Integer
        Public cp_fdx As Byte
        Public cp_hdx As Byte
        Public info As Byte
    End Structure

    Public Enum ReaderOutputFormat
        UNKNOWN = 0
        FRAME_ASCII = 1
        FRAME_BYTE_STRUCTURE = 2
        FRAME_COMPACT_CODING = 3
        ISO24631 = 4
        FRAME_RAW_DATA = 6
        SHORT_ASCII_15 = 7
        NLIS = 8
        CUSTOM = 9
        SHORT_ASCII_16 = 23
        SCP = 33
    End Enum


    Enum SignalMask
        SM_LED_RED = 1
        SM_LED_GREEN = 2
        SM_LED_BLUE = 4
    End Enum
    ''' <summary>
    ''' Special message id to communicate the reader status (e.g. Message ID = NAK)
    ''' </summary>
    Public Enum MessageId As Byte
        ACK = &H6
        NAK = &H15
        RESET_ALL = &H18
        ID_OUTPUT = &H23
        GET_VERSION = &H9
        GET_SNR = &HA
        SET_CFG = &H28
        GET_CFG = &H29
        SAVE = &H2A
        SET_CFG_PLUS = &H2B
        GET_CFG_PLUS = &H2C

        START_SIGNAL = &H50

        ADV_CMD_FDX = &HD0
        ADV_CMD_HDX = &HD1

        ASR_Device_Check = &H51
        ASR_Start_FastAutotuning = &H88
        ASR_Get_AntennaStatus = &H8F
    End Enum

    Public Event MsgReceived()
    Public Event TagdataReceived(ByVal tagInfo As TAGINFOPTYPE)

    Public Event PowerSuspend()
    Public Event PowerOn()
    Public Event OnError(ByVal errorCode As Integer, ByVal message As String)

    Private Sub logError(ByVal errorCode As Integer, ByVal message As String)
        RaiseEvent OnError(errorCode, message)
    End Sub

    Private Sub log(ByVal infoCode As Integer, Optional ByVal message As String = "")
    End Sub

    Private Function port_isOpenTest() As Boolean
        Dim res As Boolean = False

        Try
            If Not sp_isOpen() Then
                Return False
            End If

            res = True
        Catch ex As Exception
            logError(logEventConstants.err_port_open_test, ex.Message)
        End Try

        Return res
    End Function

    Private Function port_canWriteTest() As Boolean
        Dim res As Boolean = False

        Dim data As Byte() = New Byte(0) {}
        data(0) = 0

        Try
            serialPort.Write(data, 0, data.Length)
            res = True
        Catch ex As Exception
            logError(logEventConstants.err_write_after_open, ex.Message)
        End Try

        Return res
    End Function

    ''' <summary>
    ''' The port counts as usable only when it reports open and a one-byte write succeeds within the
    ''' 50 ms WriteTimeout set in sp_open.
    ''' </summary>
    Private Function port_openTest() As Boolean
        Dim res As Boolean = port_isOpenTest()
        If res Then res = port_canWriteTest()
        Return res
    End Function

    ''' <summary>
    ''' Unlike openSerialPort_USB, this raises DTR before opening and does no power switching or
    ''' re-open delay.
    ''' </summary>
    Private Sub sp_open(ByVal strPortName As String)
        newSerialPort()

        serialPort.PortName = strPortName
        serialPort.WriteTimeout = 50
        serialPort.DtrEnable = True
        serialPort.Open()

    End Sub

    Private Function sp_isOpen() As Boolean
        If (serialPort Is Nothing) Then Return False
        Return serialPort.IsOpen
    End Function

    ''' <summary>
    ''' Leaves a new default SerialPort behind; the next sp_open replaces it again through
    ''' newSerialPort.
    ''' </summary>
    Private Sub sp_close()
        serialPort.Close()
        serialPort = New SerialPort
    End Sub

    Private Sub usb_port_open()
        log(logEventConstants.info_usb_port_open_start, "usb_port_open_start")
        Dim strPortName As String = usbGetComPort(UsbDeviceKey, 3000)

        If String.IsNullOrEmpty(strPortName) Then
            logError(logEventConstants.err_no_virtual_comport, "port not found")
            Exit Sub
        End If

        Try
            sp_open(strPortName)
            log(logEventConstants.info_usb_port_open_success, "usb_port_open_success")
        Catch ex As Exception
            logError(logEventConstants.err_port_open, ex.Message)
        End Try
    End Sub

    Private Sub usb_port_close()
        Try
            log(logEventConstants.info_usb_port_close_start, "usb_port_close_start")
            sp_close()
        Catch ex As Exception
            logError(logEventConstants.err_port_close, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One open, then up to 3 recovery cycles of close, power off, 1 s, power on, open, 1 s, with
    ''' each cycle preceded by an open-and-write test. In the worst case this sleeps about 6 s on
    ''' the calling thread. If the port is still closed afterwards, power is left off.
    ''' </summary>
    Private Sub port_reopen()
        log(logEventConstants.info_usb_port_reopen_start, "port_reopen_start")
        usb_port_open()

        'es werden maximal 3 Versuche unternommen
        For i As Integer = 3 To 1 Step -1
            If port_openTest() Then
                Exit For
            End If

            usb_port_close()

            usbPowerOff()
            log(logEventConstants.info_set_usb_power_switched_off, "usb_power_switched_off_x")

            System.Threading.Thread.Sleep(1000)

            usbPowerOn()
            log(logEventConstants.info_set_usb_power_switched_on, "usb_power_switched_on_y")
            usb_port_open()

            System.Threading.Thread.Sleep(1000)
        Next

        portClosed = Not serialPort.IsOpen

        portSuspended = False

        If (portClosed) Then
            usbPowerOff()
        End If


    End Sub
    ''' <summary>
    ''' Raises PowerOn only when a suspended port is actually reopened, whereas handlePowerResume
    ''' raises it in every case.
    ''' </summary>
    Private Sub powerState_PowerOn() Handles powerState.PowerOn

        If Not portSuspended Then Return

        If (Not m_reOpenPortOnPowerOn) Then
            Exit Sub
        End If

        usbPowerOn()
        log(logEventConstants.info_set_usb_power_switched_on, "usb_power_switched_on")

        portSuspended = False

        port_reopen()

        RaiseEvent PowerOn()


    End Sub

    Private Sub powerState_PowerSuspend() Handles powerState.PowerSuspend


        RaiseEvent PowerSuspend()

        If (Not m_closePortOnPowerSuspend) Then
            Exit Sub
        End If

        If (Not ConnectionType = ConnectionTypes.USB_CDC) Then
            Exit Sub
        End If

        If Not sp_isOpen() Then
            Exit Sub
        End If

        usb_port_close()

        portSuspended = True

        usbPowerOff()
        log(logEventConstants.info_set_usb_power_switched_off, "usb_power_switched_off")

    End Sub

    Public Sub PlaySound(ByVal soundNum As Byte)
        ' modular PlaySound function to enable the code to run on both PC/CE

        Dim FileName As String = ""
        ' An unknown sound number passes an empty name to PlaySound on Windows CE. Elsewhere both
        ' overloads just Beep, whatever the sound.
        Select Case soundNum
            Case Sound.SCANERROR
                FileName = "BeepScanError"
            Case Sound.SCANGOOD
                FileName = "BeepScanGood"
        End Select

        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            WCE_PlaySound(FileName, IntPtr.Zero, &H20001)
        Else
            Beep()
        End If
    End Sub

    Public Sub PlaySound(ByVal Filename As String)
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            WCE_PlaySound(Filename, IntPtr.Zero, &H20001)
        Else
            Beep()
        End If
    End Sub

#Region "64 Bit Format constants"
    Const FS_ANIMAL_BIT As String = "%ABT%"
    Const FS_RETAGGING_COUNTER As String = "%RTC%"
    Const FS_USER_INFORMATION_FIELD As String = "%UIF%"
    Const FS_RESERVED_ZONE As String = "%RZO%"
    Const FS_DATA_BLOCK_FLAG As String = "%DBF%"
    Const FS_COUNTRY_CODE As String = "%CCD%"
    Const FS_NATIONAL_IDENTIFICATION_CODE As String = "%NIC%"
    Const FS_READ_DAY As String = "%RDD%"
    Const FS_READ_MONTH As String = "%RMM%"
    Const FS_READ_YEAR As String = "%RYY%"
    Const FS_READ_HOUR As String = "%RHH%"
    Const FS_READ_MINUTE As String = "%RNN%"
    Const FS_READ_SECOND As String = "%RSS%"
    Const FS_VISUAL_ID As String = "%VID%"

    Const FS_HEX As String = "%HEX%"
    Const FS_CR As String = "%CR%"
    Const FS_LF As String = "%LF%"
    Const FS_TAB As String = "%TAB%"

    Const FS_TRANSPONDER_TYPE_NUMERIC As String = "%TTN%"
    Const FS_TRANSPONDER_TYPE_ALPHANUMERIC As String = "%TTA%"

    Const FS_NATIONAL_IDENTIFICATION_CODE_STRIP_LEADING_ZEROS As String = "%NIZ%"

    Const FS_ALL_DECIMAL20 As String = "%D20%"
#End Region

    Private m_MsgId As Byte
    ''' <summary>
    ''' Message ID of the most recently received message
    ''' </summary>
    Public ReadOnly Property MsgId() As Byte
        Get
            Return m_MsgId
        End Get
    End Property

    Private m_bCancel As Boolean = False

    ''' <summary>
    ''' Cancel all Operations 
    ''' </summary>
    Public Sub Cancel()
        m_bCancel = True
    End Sub

    Private m_bAutoPowerControl As Boolean = True

    Private m_Count As Integer
    Private m_TagInfo As TAGINFOPTYPE

    Private m_ErrorNumber As ErrorConstants

    ''' <summary>
    ''' Seconds, compared against DateAndTime.Timer in WaitForMsg.
    ''' </summary>
    Private m_MaxTimeToConsider As Double = 2
    Private m_MaxAttempts As Integer = 3

    Private WithEvents serialPort As New SerialPort

    Private m_CommPort As Integer = 0

    Private m_HandlePortOpenException As PortOpenErrorHandling

    Private m_ConnectionType As ConnectionTypes = ConnectionTypes.USB_CDC
    Private m_UsbDeviceKey As String = "PRIRETRA_CDC"

    Private expectedMsgID As Byte = 0

    Private m_selectedReaderModel As ReaderModelId = ReaderModelId.DEFAULT_READER
    Private WithEvents ReOpenTimer As New System.Windows.Forms.Timer
    Private reOpenCounter As Integer = 0
    Private bClosing As Boolean = False

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RFIDReader" /> class.
    ''' </summary>
    Public Sub New()
        With serialPort
            Try
                .Encoding = System.Text.Encoding.Default
                .Handshake = System.IO.Ports.Handshake.None
                .StopBits = StopBits.One
                .DataBits = 8
                .Parity = Parity.None
                .BaudRate = 9600
                .ReadBufferSize = 4096
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End With

        ClearTagInfo()

        ' Outside Windows CE the class always ends up as UART without automatic power control, and
        ' no notification listener is created, so power and attach events are never handled there.
        If System.Environment.OSVersion.Platform <> PlatformID.WinCE Then
            Me.ConnectionType = ConnectionTypes.UART
            PowerControlAuto = False
            Exit Sub
        End If

        'Diese Schritte sind bei WinCE4.2 notwendig

        checkHandheld()

        ' checkHandheld must run before any power call, because bHostIsWap3 picks the WAP3 or WAP4
        ' power library. An AIR200 detected here is driven over UART as ABR200. When checkForWap
        ' fails, the reader falls back to UART without power control.
        ConnectionType = ConnectionTypes.USB_CDC

        If checkForAIR200() Then
            ConnectionType = ConnectionTypes.UART
            SelectedReaderModel = ReaderModelId.ABR200
        End If

        If (Not checkForWap()) Then
            ConnectionType = ConnectionTypes.UART
            PowerControlAuto = False
        End If

        If bUseNotifier Then
            notifier = New NotificationListener
            notifier.StartReceivingNotifications()
        Else
            powerState = New CPowerState
        End If

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RFIDReader" /> class.
    ''' </summary>
    ''' <param name="readerModel">The reader model.</param>
    Public Sub New(ByVal readerModel As ReaderModelId)
        ' Overrides the connection and power mode chosen by New(): AIR300 uses USB with power
        ' control, AIR200 uses UART with power control, and any other model uses UART without it.
        Me.New()
        m_selectedReaderModel = readerModel
        Select Case readerModel
            Case ReaderModelId.AIR300
                Me.ConnectionType = ConnectionTypes.USB_CDC
                Me.PowerControlAuto = True
            Case ReaderModelId.AIR200
                Me.ConnectionType = ConnectionTypes.UART
                Me.PowerControlAuto = True
            Case Else
                Me.ConnectionType = ConnectionTypes.UART
                Me.PowerControlAuto = False
        End Select
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RFIDReader" /> class.
    ''' </summary>
    ''' <param name="readerModel">The reader model.</param>
    ''' <param name="connection">The connection type.</param>
    Public Sub New(ByVal readerModel As ReaderModelId, ByVal connection As ConnectionTypes)
        ' connection overrides the type New(readerModel) chose, keeping its power setting.
        Me.New(readerModel)
        Me.ConnectionType = connection
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RFIDReader" /> class.
    ''' </summary>
    ''' <param name="PortName">The name of the port to be used.</param>
    Public Sub New(ByVal PortName As String)
        Me.New()
        Me.PortName = PortName
        ClearTagInfo()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RFIDReader" /> class.
    ''' </summary>
    ''' <param name="ComPort">The COM port.</param>
    Public Sub New(ByVal ComPort As Integer)
        Me.New("COM" & ComPort)
        m_CommPort = ComPort
    End Sub

    ''' <summary>
    ''' Set/Get the communcations port (Only expressed as a number!!)
    ''' </summary>
    Public Property CommPort() As Integer
        Get
            Return m_CommPort
        End Get
        Set(ByVal Value As Integer)
            ' PortName's setter reports errors in a message box and keeps the old name. This
            ' comparison detects a rejected name and resets CommPort to 0.
            m_CommPort = Value
            PortName = "COM" & Value
            If PortName <> "COM" & Value Then
                m_CommPort = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set/Get the communcations port. May be expressed as a string (e.g. "COM1").
    ''' </summary>
    Public Property PortName() As String
        Get
            Return serialPort.PortName
        End Get
        Set(ByVal Value As String)
            Try
                serialPort.PortName = Value
            Catch exc As Exception
                MsgBox(exc.Message, MsgBoxStyle.Exclamation)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Set/Get baudrate (Default = 9600)
    ''' </summary>
    Public Property Baudrate() As Integer
        Get
            Return serialPort.BaudRate
        End Get
        Set(ByVal Value As Integer)
            serialPort.BaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Only for USB with automatic power control: a port that is not open leaves the expansion USB
    ''' unpowered. Errors are shown only in CATCH_SHOW_ERROR_MESSAGE mode.
    ''' </summary>
    Private Sub checkPowerSupply()

        If (Not (ConnectionType = ConnectionTypes.USB_CDC)) Then
            Exit Sub
        End If

        If (Not m_bAutoPowerControl) Then
            Exit Sub
        End If

        If (serialPort.IsOpen) Then Exit Sub
        Try
            PowerSupply = False
        Catch exc As Exception
            Select Case m_HandlePortOpenException
                Case RFIDReader.PortOpenErrorHandling.CATCH_SHOW_ERROR_MESSAGE
                    MsgBox(exc.Message, MsgBoxStyle.Critical)
            End Select
        End Try

    End Sub

    ''' <summary>
    ''' Set/Get port status.
    ''' </summary>
    Public Property PortOpen() As Boolean
        Get
            Return serialPort.IsOpen
        End Get
        Set(ByVal value As Boolean)
            ' Finally runs on every path, including a rethrow in DO_NOT_CATCH mode. It cuts power
            ' if the port did not open, syncs portClosed with the real state, and clears
            ' portSuspended so a later resume does not reopen a port the caller closed.
            Try

                If value Then
                    openSerialPort()
                Else
                    closeSerialPort()
                End If

            Catch exc As Exception

                Select Case m_HandlePortOpenException
                    Case PortOpenErrorHandling.DO_NOT_CATCH
                        Throw
                    Case PortOpenErrorHandling.CATCH_NO_ERROR_MESSAGE
                        Exit Property
                    Case PortOpenErrorHandling.CATCH_SHOW_ERROR_MESSAGE
                        MsgBox(exc.Message, MsgBoxStyle.Critical)
                End Select
            Finally
                checkPowerSupply()
                portClosed = Not serialPort.IsOpen
                portSuspended = False
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Replaces the port object. Because serialPort is declared WithEvents, DataReceived and
    ''' ErrorReceived are rewired to the new instance. The previous instance is not closed here.
    ''' </summary>
    Private Sub newSerialPort()


        serialPort = New SerialPort
        With serialPort
            .Encoding = System.Text.Encoding.Default

            .Handshake = System.IO.Ports.Handshake.None

            .StopBits = StopBits.One

            ' 8 databits 1 stopbit no handshake -> default
            .DataBits = 8

            ' no parity
            .Parity = Parity.None

            ' baudrate default 
            .BaudRate = 9600

            ' set the readbuffer to a 4k readbuffer
            .ReadBufferSize = 4096

        End With

    End Sub

    Private Sub openSerialPort()

        ' USB starts from a fresh SerialPort unless the port is already open, so a Baudrate,
        ' PortName or DtrEnable set before opening is discarded, and the name comes from
        ' usbGetComPort. UART reuses the existing object and its settings.
        Select Case ConnectionType
            Case ConnectionTypes.USB_CDC
                If Not sp_isOpen() Then newSerialPort()
                openSerialPort_USB()
            Case Else
                If serialPort Is Nothing Then
                    serialPort = New SerialPort()
                End If
                openSerialPort_UART()

        End Select

    End Sub

    Private Sub openSerialPort_UART()

        If Not serialPort.IsOpen Then
            serialPort.Open()

        End If

        If m_bAutoPowerControl Then
            PowerSupply = True
        End If

    End Sub
    ''' <summary>
    ''' Sequence: power on, 100 ms pause, wait out the rest of the post-close delay, look up the
    ''' port name, open, then raise DTR. If the port is already open, nothing happens.
    ''' </summary>
    Private Sub openSerialPort_USB()

        If Not serialPort.IsOpen Then
            If m_bAutoPowerControl Then
                PowerSupply = True
                'hier ist die Pause vermutlich nicht notwendig
                System.Threading.Thread.Sleep(100)
            End If

            waitForReOpenOk()


            Dim strPortName As String

            strPortName = usbGetComPort(UsbDeviceKey, 3000)

            If strPortName = "" Then
                ' Raised as an exception so that PortOpen's handling mode decides between a
                ' message box, silent failure or rethrow.
                Err.Raise(-2147220505, "CFAirClass2", String.Format("failed to get a comport for the reader"))
            End If

            PortName = strPortName
            serialPort.Open()
            serialPort.DtrEnable = True


        End If

    End Sub

    ''' <summary>
    ''' On IOException a second Close is tried and the reference dropped, which can leave serialPort
    ''' Nothing. Both open paths recreate the object.
    ''' </summary>
    Private Sub closeCloseSerialPort()
        Try
            serialPort.Close()
        Catch ioExc As System.IO.IOException
            If Not serialPort Is Nothing AndAlso serialPort.IsOpen Then
                serialPort.Close()
                serialPort = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' portClosed is set first, so the receive handler stops passing bytes on during the close. On
    ''' USB, DTR is dropped before closing and, with automatic power control, power is cut and the
    ''' re-open delay timer started. The receive state is cleared last.
    ''' </summary>
    Private Sub closeSerialPort()
        ' versucht den port sauber zu schliessen
        portClosed = True

        If Not serialPort.IsOpen Then
            Exit Sub
        End If

        Select Case ConnectionType
            Case ConnectionTypes.USB_CDC
                serialPort.DtrEnable = False
                closeCloseSerialPort()


                If m_bAutoPowerControl Then
                    PowerSupply = False
                    startReOpenTimer()
                End If

            Case Else
                If m_bAutoPowerControl Then
                    PowerSupply = False
                End If
                serialPort.Close()
        End Select
        Clear()
    End Sub

    ''' <summary>
    ''' Set/Get power auto control mode: 
    ''' By power auto control the port power is set ON automatically if needed
    ''' </summary>
    Public Property PowerControlAuto() As Boolean
        Get
            Return m_bAutoPowerControl
        End Get
        Set(ByVal Value As Boolean)
            m_bAutoPowerControl = Value
        End Set
    End Property
    ''' <summary>
    ''' Set the exception-handling mode 
    ''' </summary>
    ''' <value>The catch port open exception.</value>
    ''' <returns>The catch port open exception.</returns>
    Public Property CatchPortOpenException() As PortOpenErrorHandling
        Get
            Return m_HandlePortOpenException
        End Get
        Set(ByVal Value As PortOpenErrorHandling)
            ' Values outside the enum are ignored and the previous mode is kept. The default is
            ' CATCH_SHOW_ERROR_MESSAGE (0).
            Select Case Value
                Case PortOpenErrorHandling.CATCH_NO_ERROR_MESSAGE
                    m_HandlePortOpenException = Value
                Case PortOpenErrorHandling.CATCH_SHOW_ERROR_MESSAGE
                    m_HandlePortOpenException = Value
                Case PortOpenErrorHandling.DO_NOT_CATCH
                    m_HandlePortOpenException = Value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Specifies a connection type of USB or UART.
    ''' </summary>
    ''' <value>The type of the connection.</value>
    ''' <returns>The type of the connection.</returns>
    Public Property ConnectionType() As ConnectionTypes
        Get
            Return m_ConnectionType
        End Get
        Set(ByVal value As ConnectionTypes)
            m_ConnectionType = value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get the selected reader model.
    ''' </summary>
    Public Property SelectedReaderModel() As ReaderModelId
        Get
            Return m_selectedReaderModel
        End Get
        Set(ByVal value As ReaderModelId)
            m_selectedReaderModel = value
        End Set
    End Property

    Private m_dst As Byte = &HFF
    Private m_selectedReaderOutputFormat As ReaderOutputFormat = ReaderOutputFormat.UNKNOWN

    ''' <summary>
    ''' Set/Get Reader-Output format
    ''' </summary>
    Public Property CheckReaderOutputFormat() As ReaderOutputFormat
        Get
            Return m_selectedReaderOutputFormat
        End Get
        Set(ByVal value As ReaderOutputFormat)
            m_selectedReaderOutputFormat = value
        End Set
    End Property

    ''' <summary>
    '''DST stands for device selector.
    ''' For devices that operate on a multi-drop or dial-up protocol,
    ''' the DST value specifies a unique identification number of values. 
    ''' </summary>
    Public Property DST() As Byte
        Get
            Return m_dst
        End Get
        Set(ByVal value As Byte)
            m_dst = value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get the key of the USB device this class is looking for. (for multiple USB-device structure)
    ''' </summary>
    Public Property UsbDeviceKey() As String
        Get
            Return m_UsbDeviceKey
        End Get
        Set(ByVal Value As String)
            m_UsbDeviceKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get PortPowerState
    ''' </summary>
    Public Property PowerSupply() As Boolean
        Get
            Select Case ConnectionType
                Case ConnectionTypes.USB_CDC
                    Return PowerSupply_usb_cdc
                Case Else
                    Return PowerSupply_uart
            End Select
        End Get
        Set(ByVal Value As Boolean)
            Select Case ConnectionType
                Case ConnectionTypes.USB_CDC
                    PowerSupply_usb_cdc = Value
                Case Else
                    PowerSupply_uart = Value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' On UART the RTS line is the supply switch.
    ''' </summary>
    Private Property PowerSupply_uart() As Boolean
        Get
            Return serialPort.RtsEnable
        End Get
        Set(ByVal Value As Boolean)
            With serialPort
                If Value Then
                    .RtsEnable = True
                Else
                    .RtsEnable = False
                End If
            End With
        End Set
    End Property
    Private Sub usbPowerEnable()
        If bHostIsWap3 Then
            ExpansionUSBEnablePower(True)
        Else
            Wap4USBEnablePower(True)
        End If
    End Sub

    Private Sub usbPowerDisable()
        If bHostIsWap3 Then
            ExpansionUSBEnablePower(False)
        Else
            Wap4USBEnablePower(False)
        End If
    End Sub

    ''' <summary>
    ''' WAP3 reports a Boolean. WAP4 reports an Integer, where any nonzero value means on.
    ''' </summary>
    Private Function isUsbPowerOn() As Boolean

        If bHostIsWap3 Then
            Return GetUsbPowerState()
        Else
            Return Not (Wap4USBGetPowerState() = 0)
        End If
    End Function

    ''' <summary>
    ''' Up to 10 tries with no pause between them. Returns without any call if power is already on,
    ''' and gives up silently if it never reports on.
    ''' </summary>
    Private Sub usbPowerOn()


        For i As Integer = 1 To 10

            If isUsbPowerOn() Then Exit For

            usbPowerEnable()

        Next

    End Sub

    ''' <summary>
    ''' Up to 10 tries with no pause between them. Returns without any call if power is already off,
    ''' and gives up silently if it never reports off.
    ''' </summary>
    Private Sub usbPowerOff()


        For i As Integer = 1 To 10

            If (Not isUsbPowerOn()) Then Exit For

            usbPowerDisable()

        Next

    End Sub

    Private Property PowerSupply_usb_cdc() As Boolean
        Get
            Return isUsbPowerOn()
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                usbPowerOn()
            Else
                usbPowerOff()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set/Get MaxTimeStamp
    ''' </summary>
    Public Property CommMaxTimeToConsider() As Double
        Get
            Return m_MaxTimeToConsider
        End Get
        Set(ByVal Value As Double)
            m_MaxTimeToConsider = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get Max. number of Attempts
    ''' </summary>
    Public Property CommMaxAttempts() As Integer
        Get
            Return m_MaxAttempts
        End Get
        Set(ByVal Value As Integer)
            m_MaxAttempts = Value
        End Set
    End Property


    ''' <summary>
    ''' Get number of received data bytes.
    ''' </summary>
    Public ReadOnly Property MsgCount() As Integer
        Get
            Return m_Count
        End Get
    End Property

    ''' <summary>
    ''' Set/Get the DTR line (data terminal ready)
    ''' </summary>
    Public Property DtrEnable() As Boolean
        Get
            Return serialPort.DtrEnable
        End Get
        Set(ByVal value As Boolean)
            serialPort.DtrEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Get the CTS line (Clear to Send)
    ''' </summary>
    Public Function PowerGood() As Boolean
        PowerGood = serialPort.CtsHolding
    End Function

    ''' <summary>
    ''' Clear receive buffer
    ''' </summary>
    Public Sub Clear()
        STXreceived = False
        DLEreceived = False
        rxCount_private = 0
        rxCount_public = 0
        rxCRC = 0
        ' Clear also restarts the 500 ms receive window.
        rx_character_tics = System.Environment.TickCount()
    End Sub

    ''' <summary>
    ''' Clear TagInfo data
    ''' </summary>
    Public Sub ClearTagInfo()
        ' Sentinels for "no tag": type NOTRANSPONDER, empty strings, −1 numbers, unknown flags and
        ' antenna &HFF. TimeStamp is kept.
        m_TagInfo.TagType = TransponderType.NOTRANSPONDER
        m_TagInfo.TagNumberString = ""
        m_TagInfo.AnimalFlag = AnimalTag.unknown

        m_TagInfo.TagNumber64BitHex = ""
        m_TagInfo.CountryCode = -1
        m_TagInfo.ReservedZone = -1
        m_TagInfo.NationalID = -1
        m_TagInfo.RetaggingCounter = -1
        m_TagInfo.DatablockPresent = DataBlockPresentFlag.unknown
        m_TagInfo.UserInformationField = -1
        m_TagInfo.AntennaNumber = &HFF
    End Sub

    ''' <summary>
    ''' Get last error message
    ''' </summary>
    Public Function LastError() As ErrorConstants
        LastError = m_ErrorNumber
    End Function

    ''' <summary>
    ''' TagNumber (Ascii string)
    ''' </summary>
    Public Function TagNumberString() As String
        TagNumberString = m_TagInfo.TagNumberString
    End Function

    ''' <summary>
    ''' Get TagTypeString (e.g. FDX_B,FDX_ADV...)
    ''' </summary>
    Public Function TagTypeString() As String
        TagTypeString = TagName(m_TagInfo.TagType)
    End Function

    Private Shared Function TagTypeString(ByVal TagInfo As TAGINFOPTYPE) As String
        'Get TagTypeString (e.g. FDX_B,FDX_ADV...)
        Return TagName(TagInfo.TagType)
    End Function

    ''' <summary>
    ''' Get the Tag Type Code
    ''' </summary>
    Public Function TagTypeB() As Byte
        TagTypeB = m_TagInfo.TagType
    End Function

    ''' <summary>
    ''' Get AnimalFlag Status (flags all National, Reserve, Datablock, and Life Threatening Injury bits)
    ''' </summary>
    Public Function TagAnimalFlag() As Integer
        TagAnimalFlag = m_TagInfo.AnimalFlag
    End Function

    ''' <summary>
    ''' Get CountryCode (ISO24631)
    ''' </summary>
    Public Function TagCountryCode() As Integer
        TagCountryCode = m_TagInfo.CountryCode
    End Function

    ''' <summary>
    ''' Returns TagNumber (ISO24631)
    ''' </summary>
    ''' <param name="StartCharacterCode">The start character.</param>
    ''' <param name="TimeStamp">if set to <c>true</c> [time stamp].</param>
    ''' <returns>
    ''' ISO24631 format expects a start character code (e.g. Stx=chr(2), a constant object ID (005), a reserved zone (=0),
    '''  a one-digit indicator for DataBlock present (= 0 or 1), the Country Code XXX, TheNationalID number (12-digit), CR, LF.
    ''' </returns>
    Public Function TagNumberString_Iso24631(Optional ByVal StartCharacterCode As Byte = 2, Optional ByVal TimeStamp As Boolean = True) As String
        Return tagNumber64Bit_to_iso24631(Me.m_TagInfo, StartCharacterCode, TimeStamp)
    End Function

    ''' <summary>
    ''' Returns a formated taginfo string
    ''' </summary>
    ''' <param name="FormatString">The format string.</param>
    ''' <returns>
    ''' Example: "%CCD%-%NIC%"
    ''' </returns>
    Public Function TagNumberString_udf(ByVal FormatString As String) As String
        Return tagNumber64Bit_to_string(Me.m_TagInfo, FormatString)
    End Function

    ''' <summary>
    ''' Send message.
    ''' </summary>
    ''' <param name="b">The b.</param>
    Public Sub SendMsg(ByVal ParamArray b() As Byte)
        ' txFrame adds the header, stuffing, CRC and ETX, so b holds only the command id and its
        ' parameters. The receive state is cleared before writing, so an old partial frame cannot
        ' merge with the reply.
        Dim sendBuf() As Byte
        sendBuf = txFrame(b)
        Clear()
        serialPort.Write(sendBuf, 0, sendBuf.Length)
    End Sub

    ''' <summary>
    ''' Execute the given command
    ''' </summary>
    ''' <description>fire a byte array
    ''' If the framed message-telegram (cmd[]) is ACKed, True is returned
    ''' </description>
    ''' <param name="cmd">Command.</param>
    ''' <returns>boolean value depending on the ACK conditions</returns>
    ''' <remarks>The last byte of cmd has to be the CRC8 checksum ... </remarks>
    Public Function ExecuteCommand(ByVal ParamArray cmd() As Byte) As Boolean
        Return Me.GetMsg(cmd)
    End Function

    ''' <summary>
    ''' fire a byte array
    ''' if the framed message-telegram (cmd[]) is ACKed, True is returned
    ''' and sets the byte-array (retData[] = return-paramter(ByRef)) 
    ''' </summary>
    ''' <param name="retData">Returns extracted data from read message</param>
    ''' <param name="cmd">Command.</param>
    ''' <returns>Boolean value, tells in which result the given telegram is ACKed
    ''' If cmd[] is ACKed True gets returned. retData[] contains the extracted data from the reader-answer
    ''' extracted data means that the bytes afeter the ACK code but without the received checksum
    ''' </returns>
    ''' <remarks>The last byte of cmd has to be the CRC8 checksum ... </remarks>
    Public Function GetData(ByRef retData() As Byte, ByVal ParamArray cmd() As Byte) As Boolean

        Dim res As Boolean
        res = GetMsg(cmd)
        If res Then
            retData = MsgBytes()
        End If
        Return res
    End Function
    ''' <summary>
    ''' fire a byte array
    ''' </summary>
    ''' <description>
    ''' if the framed message-telegram (params[]) is ACKed, True is returned </description>
    ''' <param name="params">Command.</param>
    Public Function GetMsg(ByVal ParamArray params() As Byte) As Boolean
        ' params(0) must be the command id, because the ACK echo is matched against it; an empty
        ' array therefore fails. Each attempt resends the full frame. With CommMaxAttempts below
        ' 1, nothing is sent.
        Dim Attempts As Integer
        ' Keep the function from being cancelled previously halted; clear its status
        m_bCancel = False

        For Attempts = 1 To m_MaxAttempts
            If m_bCancel Then Exit For

            ' Reset before each send, so a reply left over from an earlier command is not taken
            ' for this one, and so that 0 after the loop means nothing arrived at all.
            m_MsgId = 0
            SendMsg(params)

            If WaitForMsg(params(0)) Then
                Return True
            End If
        Next
        ' No ACK received
        Select Case MsgId
            ' The state after the last attempt decides LastError: NAK, nothing received (TIMEOUT),
            ' or some other message (UNKNOWN_ERROR).
            Case MessageId.NAK
                m_ErrorNumber = ErrorConstants.NAK_RECEIVED
            Case 0
                m_ErrorNumber = ErrorConstants.TIMEOUT
            Case Else
                m_ErrorNumber = ErrorConstants.UNKNOWN_ERROR
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Set configuration register value.
    ''' </summary>
    ''' <param name="regNumber">The register number.</param>
    ''' <param name="param">The config-value.</param>
    ''' <param name="savePermanent">if set to <c>true</c> [save permanent].</param>
    Public Function SetCfg(ByVal regNumber As Byte, ByVal param As Byte, Optional ByVal savePermanent As Boolean = True) As Boolean
        ' Config register value to an array Sets a register To a certain value and saves it permanently If it is an SET_CFG command
        SetCfg = GetMsg(MessageId.SET_CFG, regNumber, param)
        ' SAVE is sent only for AIR200 and ASR400, only after SET_CFG was acknowledged, and only
        ' with savePermanent. The result then reflects SAVE.
        If isReaderWithSaveCommand() AndAlso (SetCfg And savePermanent) Then
            SetCfg = GetMsg(MessageId.SAVE)
        End If
    End Function

    ''' <summary>
    ''' Reads a configuration register
    ''' </summary>
    ''' <param name="regNumber">config register number.</param>
    ''' <param name="regValue">The value of the config register.</param>
    Public Function GetCfg(ByVal regNumber As Byte, ByRef regValue As Byte) As Boolean
        Dim res As Boolean
        'Returns the config-register parameter.
        res = GetMsg(MessageId.GET_CFG, regNumber)
        If res Then
            ' The register value is the first payload byte after the ACK echo.
            regValue = MsgBytes()(0)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Get the reader-module Version
    ''' </summary>
    ''' <param name="versionString">the string gets returned with the reader model version.</param>
    ''' <returns>value wheter the reader could give the version info or not</returns>
    Public Function GetVersion(ByRef versionString As String) As Boolean
        Dim res As Boolean = GetMsg(MessageId.GET_VERSION)
        If res Then versionString = MsgString()
        Return res
    End Function

    ''' <summary>
    ''' Read the SCR (Serial Number Response).
    ''' </summary>
    ''' <param name="snrString">The SNR (serial number response).</param>
    Public Function GetSNR(ByRef snrString As String) As Boolean
        Dim res As Boolean = GetMsg(MessageId.GET_SNR)
        If res Then snrString = MsgString()
        Return res
    End Function

    ''' <summary>
    ''' Execute the given command
    ''' </summary>
    ''' <description>fire a byte array
    ''' If the framed message-telegram (cmd[]) is ACKed, True is returned
    ''' </description>
    ''' <param name="retString">Return String gets set to the string of the extracted ASCII params.</param>
    ''' <param name="cmd">Command (framed message-telegram)</param>
    ''' <returns>boolean value depending on the ACK conditions</returns>
    ''' <remarks>The last byte of cmd has to be the CRC8 checksum ... </remarks>
    Public Function GetString(ByRef retString As String, ByVal ParamArray cmd() As Byte) As Boolean
        Dim res As Boolean

        res = GetMsg(cmd)

        If res Then
            retString = MsgString()
        End If

        Return res

    End Function

    ''' <summary>
    ''' MsgBytes changed as function () because: "MsgBytes[] canot be implemented as a method without parameters, 
    ''' consider using a function instead. 
    ''' </summary>
    ''' <returns>The received (recieve-buffer) value converted to byte array.</returns>
    Public Function MsgBytes() As Byte()
        ' Copies m_Count bytes from index 5, just after the ACK echo. m_Count 0 (for example after
        ' a NAK) gives an empty array.
        Dim rgBytes() As Byte
        ReDim rgBytes(m_Count - 1)
        Array.Copy(rxBuffer_public, 5, rgBytes, 0, m_Count)
        Return rgBytes
    End Function

    ''' <summary>
    ''' Get MsgString.
    ''' </summary>
    ''' <returns>received bytes converted to string.</returns>
    Public Function MsgString() As String
        Dim s As String
        s = GetAscii(m_Count)
        Return s
    End Function

    ''' <summary>
    '''  Return received message as hex String... for more (generic) purposes
    ''' </summary>
    ''' <returns>Return received message as hex String</returns>
    Public Function MsgStringHex() As String
        Dim s As String
        s = GetHex(m_Count)
        Return s
    End Function

    ''' <summary>
    '''  Return the General Reader-Receive-Buffer
    ''' Reader Buffer can be e.g: Get TagInfo, Get firmware version
    ''' </summary>
    ''' <param name="startIndex">The start index (zero based).</param>
    ''' <param name="Count">The Count.</param>
    ''' <returns>Return the General Reader-Receive-Buffer</returns>
    Public Function ReceiveBuffer(ByVal startIndex As Integer, ByVal Count As Integer) As Byte()
        Dim rgBytes() As Byte
        ' ReDim with Count allocates Count + 1 elements; the last one is left 0.
        ReDim rgBytes(Count)
        Array.Copy(rxBuffer_public, startIndex, rgBytes, 0, Count)
        Return rgBytes
    End Function


    Function AssemblyVersion() As String

        Dim myAssy As System.Reflection.Assembly
        Dim myAssyName As System.Reflection.AssemblyName

        myAssy = System.Reflection.Assembly.GetExecutingAssembly()

        myAssyName = myAssy.GetName()

        Return myAssyName.Version.ToString

    End Function

    ''' <summary>
    ''' One Char per byte, starting at startIndex (default 5, the first byte after the ACK echo).
    ''' </summary>
    Private Function GetAscii(ByVal iLen As Integer, Optional ByVal startIndex As Integer = 5) As String
        Dim s As String = ""
        For n As Integer = 0 To iLen - 1
            s = s & Chr(rxBuffer_public(n + startIndex))
        Next
        Return s
    End Function

    Private Function GetHex(ByVal iLen As Integer) As String
        ' Returns the data as a hexadecimal String
        ' iLen hold the number of bytes to get
        ' Start after the DATA-LENGTH , DST und SRC fields.
        Dim s As String = ""
        Dim number As String

        ' Reads iLen bytes starting at index 5, as two upper-case digits each. For example, &H0A,
        ' &HFF gives "0AFF".
        For n As Integer = 1 To iLen
            number = Hex(rxBuffer_public(n + 4))
            If number.Length < 2 Then
                number = "0" + number
            End If
            s = s + number
        Next n
        Return s
    End Function

    ''' <summary>
    ''' Polls every 100 ms for up to CommMaxTimeToConsider seconds (default 2). DateAndTime.Timer
    ''' counts seconds since midnight, so when the clock passes midnight CurrentTime falls below
    ''' StartTime and the wait ends early with False. DoEvents keeps the Windows Forms message loop
    ''' running, so Cancel and ReOpenTimer ticks can be handled during the wait.
    ''' </summary>
    Private Function WaitForMsg(Optional ByVal waitMsgID As Integer = 0) As Boolean
        Dim EndTime, CurrentTime As Double
        ' While this is set, the receive side drops tag output. It is reset to 0 on every exit
        ' from the loop below.
        expectedMsgID = waitMsgID
        WaitForMsg = False
        CurrentTime = DateAndTime.Timer
        Dim StartTime As Double = CurrentTime
        EndTime = StartTime + m_MaxTimeToConsider
        Do While CurrentTime < EndTime
            If CurrentTime < StartTime Then
                Exit Do
            End If
            System.Windows.Forms.Application.DoEvents()
            ' Exit while canceled
            If m_bCancel Then
                Exit Do
            End If
            ' return True on ACK
            If MsgId Then
                ' waitMsgID 0 accepts any message. A NAK ends the wait at once; any other id is
                ' ignored and waiting continues.
                If (MsgId = waitMsgID) Or (waitMsgID = 0) Then
                    WaitForMsg = True
                    Exit Do
                ElseIf MsgId = MessageId.NAK Then
                    ' Exit on NAK
                    Exit Do
                End If
            End If

            Threading.Thread.Sleep(100)
            CurrentTime = DateAndTime.Timer
        Loop
        expectedMsgID = 0
    End Function

    ''' <summary>
    ''' Events are suppressed while the port is marked closed. TagdataReceived gets a copy of
    ''' m_TagInfo, because the structure is passed ByVal.
    ''' </summary>
    Private Sub fireEventMsgReceived()
        If portClosed Then
            Clear()
        Else
            RaiseEvent MsgReceived()
            If MsgId = MessageId.ID_OUTPUT Then
                RaiseEvent TagdataReceived(m_TagInfo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops inside a chunk as soon as the port is marked closed.
    ''' </summary>
    Private Sub rxHandler(ByVal b() As Byte)
        Dim i As Integer
        For i = 0 To b.Length - 1
            If portClosed Then Exit For
            rxHandlerB(b(i))
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 on success. Returns −1 when the buffer is full, after clearing all receive state.
    ''' </summary>
    Private Function appendToPrivateRxBuffer(ByVal b As Byte) As Integer
        If (rxCount_private > UBound(rxBuffer_private)) Then
            Me.Clear()
            ' no free buffer space
            Return -1
        End If
        ' append new characters to the end of the buffer
        rxBuffer_private(rxCount_private) = b
        rxCount_private += 1
        Return 0
    End Function

    ''' <summary>
    ''' Recognises frameless tag lines. Every accepted line ends in CR LF and has one of these
    ''' lengths: 12 = 10 digits (SCP), 17 = 15 digits (SHORT_ASCII_15), 18 = 16 characters (NLIS or
    ''' SHORT_ASCII_16), 25 = STX + 22 digits (ISO24631). Returns True only when a tag was taken
    ''' into m_TagInfo.
    ''' </summary>
    Private Function evalPrivateRxBuffer() As Boolean

        ' While a command waits for its reply, any frameless line is discarded and the buffer
        ' cleared.
        If expectedMsgID Then
            'empfang von command response has a higher priority
            Clear()
            Return False
        End If

        If (rxCount_private < 12) Then Return False
        If (rxBuffer_private(rxCount_private - 1) <> LF) Then Return False
        If (rxBuffer_private(rxCount_private - 2) <> CR) Then Return False

        Select Case CheckReaderOutputFormat
            Case RFIDReader.ReaderOutputFormat.SCP
                If (rxCount_private <> 12) Then Return False
                If (Not checkFramelessFormat_numeric(0, 9)) Then Return False

            Case RFIDReader.ReaderOutputFormat.SHORT_ASCII_15
                If (rxCount_private <> 17) Then Return False
                If (Not checkFramelessFormat_numeric(0, 14)) Then Return False

            Case RFIDReader.ReaderOutputFormat.SHORT_ASCII_16
                If (Not checkFramelessFormat_ShortASCII16()) Then Return False

            Case RFIDReader.ReaderOutputFormat.NLIS
                If (Not checkFramelessFormat_NLIS()) Then Return False

            Case RFIDReader.ReaderOutputFormat.ISO24631
                If (Not checkFramelessFormat_ISO24631()) Then Return False

            ' With UNKNOWN or CUSTOM, the length alone picks the check. An 18-byte line is only
            ' checked as NLIS, which also accepts any all-digit SHORT_ASCII_16 line.
            Case RFIDReader.ReaderOutputFormat.UNKNOWN, _
                RFIDReader.ReaderOutputFormat.CUSTOM

                Select Case rxCount_private
                    Case 12
                        If (Not checkFramelessFormat_numeric(0, 9)) Then Return False

                    Case 17
                        If (Not checkFramelessFormat_numeric(0, 14)) Then Return False

                    Case 18
                        If (Not checkFramelessFormat_NLIS()) Then Return False

                    Case 25
                        If (Not checkFramelessFormat_ISO24631()) Then Return False

                    Case Else
                        Return False

                End Select

        End Select

        'jetzt wird tatsächlich eine meldung gefunden

        Me.ClearTagInfo()
        ' Frameless lines carry no transponder type, so the type is set to UNKNOWN (&H7F) and only
        ' TagNumberString is filled. It gets every byte except CR LF, including the leading STX
        ' character of an ISO 24631 line. TagNumber64BitHex stays empty, so the formatting
        ' functions return this string unchanged.
        m_TagInfo.TagType = TransponderType.UNKNOWN
        m_TagInfo.TimeStamp = Now()
        For i As Integer = 0 To rxCount_private - 3
            m_TagInfo.TagNumberString = m_TagInfo.TagNumberString & Chr(rxBuffer_private(i))
        Next

        m_MsgId = Priretra.RFIDReader.MessageId.ID_OUTPUT
        fireEventMsgReceived()
        Return True


    End Function

    ''' <summary>
    ''' The range is inclusive. Every byte in it must be an ASCII digit, &amp;H30 to &amp;H39.
    ''' </summary>
    Private Function checkFramelessFormat_numeric(ByVal startChr As Integer, ByVal stopChr As Integer) As Boolean

        Dim chr As Byte

        For i As Integer = startChr To stopChr
            chr = rxBuffer_private(i)
            If chr < &H30 Then Return False
            If chr > &H39 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' 16 characters plus CR LF. Each character must be a digit, except position 3, which may also
    ''' be a space.
    ''' </summary>
    Private Function checkFramelessFormat_NLIS() As Boolean

        Dim chr As Byte

        If (rxCount_private <> 18) Then Return False

        For i As Integer = 0 To 15
            chr = rxBuffer_private(i)
            If chr < &H30 OrElse chr > &H39 Then
                If i <> 3 Then Return False
                If (Not rxBuffer_private(i) = &H20) Then Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' 18 bytes: '0', then 15 more digits, then CR LF.
    ''' </summary>
    Private Function checkFramelessFormat_ShortASCII16() As Boolean

        Dim chr As Byte

        If (rxCount_private <> 18) Then Return False
        If (rxBuffer_private(0) <> &H30) Then Return False

        For i As Integer = 1 To 15
            chr = rxBuffer_private(i)
            If chr < &H30 Then Return False
            If chr > &H39 Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' 25 bytes: STX, 22 digits at indices 1 to 22, then CR LF (checked by the caller). This is
    ''' exactly the shape TagNumberString_Iso24631 produces with StartCharacter 2 and TimeStamp
    ''' False.
    ''' </summary>
    Private Function checkFramelessFormat_ISO24631() As Boolean

        If rxCount_private <> 25 Then Return False
        If (Not rxBuffer_private(0) = STX) Then Return False
        Return checkFramelessFormat_numeric(1, 22)

    End Function

    ''' <summary>
    ''' Byte-level receive state machine. Two kinds of input share one buffer: framed replies that
    ''' start with STX and end with an unescaped ETX, and frameless text lines that end in CR LF.
    ''' Escape DLEs are dropped before storing, so rxBuffer_private holds unstuffed bytes and index
    ''' 3 of a frame is always the message id.
    ''' </summary>
    Private Sub rxHandlerB(ByVal b As Byte)
        Dim dt As Integer = System.Environment.TickCount

        ' since each character has an own telegram delay (>1.5 character)
        ' the byte stream is limited with a timeout of 500ms to prevent 
        ' filling of the buffer with garbage bytes in case of disturbance 
        ' or transmission noise
        If (dt - rx_character_tics) > 500 Then
            Clear()
        End If

        ' Before an STX, bytes are collected as a possible frameless line and evaluated at LF. The
        ' buffer is cleared after every LF, whether or not a tag was recognised.
        If Not STXreceived Then
            If b = STX Then
                Clear()
                STXreceived = True
                rxBuffer_private(0) = b
                rxCount_private = 1
                CalcCRC8(rxCRC, b)
            Else
                ' NO STX RECEIVED
                ' the data should be in an output format with carriage return !!!
                If appendToPrivateRxBuffer(b) Then
                    Return
                End If
                If b = LF Then
                    evalPrivateRxBuffer()
                    Me.Clear()
                End If

            End If
            Exit Sub
        End If

        ' STX received
        If rxCount_private >= UBound(rxBuffer_private) Then
            Clear()
            Exit Sub
        End If
        Select Case b
            Case STX
                ' An unescaped STX inside a frame means the previous frame was cut off. The CRC
                ' restarts from this STX.
                If Not DLEreceived Then
                    ' RESTART FRAME
                    Clear()
                    STXreceived = True
                    rxBuffer_private(0) = b
                    rxCount_private = 1
                Else
                    ' put DLE to frame since last byte in frame
                    rxBuffer_private(rxCount_private) = b
                    rxCount_private += 1
                    DLEreceived = False
                End If
                CalcCRC8(rxCRC, b)
            Case DLE
                If DLEreceived Then
                    ' PUT TO FRAME
                    rxBuffer_private(rxCount_private) = b
                    rxCount_private += 1
                    DLEreceived = False
                Else
                    ' NO FRAME WORK BUT NOTE THAT LAST BYTE WAS DLE
                    DLEreceived = True
                End If
                CalcCRC8(rxCRC, b)
            Case ETX
                ' PUT TO FRAME
                rxBuffer_private(rxCount_private) = b

                rxCount_private += 1
                ' An unescaped ETX is stored but not fed to the CRC, so the CRC has run from STX
                ' through the received CRC byte and must now be 0. At least 6 stored bytes are
                ' required: STX, two header bytes, id, CRC, ETX.
                If DLEreceived Then
                    DLEreceived = False
                    CalcCRC8(rxCRC, b)
                ElseIf (rxCRC = 0) And (rxCount_private >= 6) Then
                    ' CRC OK's, frame complete
                    If (expectedMsgID = 0) Or (rxBuffer_private(3) <> MessageId.ID_OUTPUT) Then
                        ' e.g. command response
                        ' data is not TAG-Info data or no expected msg is on going

                        m_ErrorNumber = 0

                        ' Only complete, CRC-checked frames reach the public buffer, so readers of
                        ' rxBuffer_public never see a partial frame.
                        Array.Copy(rxBuffer_private, 0, rxBuffer_public, 0, rxCount_private)
                        rxCount_public = rxCount_private

                        'A general message ID (all msg-results have char 3 for the ID
                        m_MsgId = rxBuffer_public(3)

                        Select Case MsgId
                            ' ACK replies store STX, two header bytes, ACK, the acknowledged
                            ' command id, the payload, CRC and ETX. So payload = stored − 7,
                            ' starting at index 5; for example, 10 stored bytes carry 3 payload
                            ' bytes. m_MsgId then becomes the acknowledged command id, which
                            ' WaitForMsg compares against the first command byte.
                            Case MessageId.ACK
                                'telegram-payload-bytes are STX, LE, LE, DLE, MSG-ID, ...,  DLE, CRC, ETX = n+7
                                m_Count = rxCount_public - 7
                                ' set second ACK-byte to MsgId
                                m_MsgId = rxBuffer_public(4)
                            Case MessageId.NAK
                                m_Count = 0
                                m_ErrorNumber = ErrorConstants.NAK_RECEIVED
                                'Telegram-payload-bytes are STX, LC, LE, DLE, MSG-ID, ...,  DLE, CRC, ETX = n+6
                            Case Else
                                ' Other messages have no echo byte, so payload = stored − 6,
                                ' beginning at index 4, where buildTagInfo reads its length byte.
                                m_Count = rxCount_public - 6
                                buildTagInfo()
                        End Select

                        fireEventMsgReceived()
                        Clear()
                    Else
                        ' Reached when a command is waiting (expectedMsgID set) and this frame is
                        ' tag output. The frame is dropped so it cannot be taken as the reply.
                        Clear()
                    End If
                Else
                    Clear()
                End If
            ' An ISO 24631 line starts with STX (&H02), so it arrives in the framed branch and
            ' never sees an ETX. A 25-byte buffer with CR at index 23 and LF at index 24 (STX + 22
            ' digits + CR LF) is handed to the frameless parser here, but only when no command
            ' reply is awaited.
            Case LF
                ' is end of frame if CR
                If appendToPrivateRxBuffer(b) Then
                    Exit Sub
                End If
                DLEreceived = False
                CalcCRC8(rxCRC, b)
                If (expectedMsgID = 0) Then
                    'empfang von command response has a higher priority
                    If (rxCount_private = 25) And (rxBuffer_private(23) = CR) Then
                        If evalPrivateRxBuffer() Then
                            Me.Clear()
                        End If
                    End If
                End If
            Case Else
                ' PUT TO FRAME
                rxBuffer_private(rxCount_private) = b
                rxCount_private += 1
                DLEreceived = False
                CalcCRC8(rxCRC, b)
        End Select
    End Sub

    ''' <summary>
    ''' Any line error drops the partly assembled message.
    ''' </summary>
    Private Sub serialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles serialPort.ErrorReceived
        Me.Clear()
    End Sub

    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so MsgReceived and TagdataReceived
    ''' also fire there; UI handlers must marshal to their own thread. portClosed is checked before
    ''' and after the read, so bytes arriving during a close are discarded.
    ''' </summary>
    Private Sub serialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles serialPort.DataReceived
        If Me.portClosed Then
            Exit Sub
        End If
        Dim b As Byte()
        Dim i As Integer = serialPort.BytesToRead
        If i > 0 Then

            With serialPort

                ReDim b(i - 1)

                If Not portClosed Then .Read(b, 0, i)

            End With

            If portClosed Then Exit Sub
            rxHandler(b)

        End If
    End Sub

    ''' <summary>
    ''' Sent frame: STX, DST, source &amp;HF0, then the command bytes with a DLE in front of every
    ''' STX, ETX or DLE, then the CRC (escaped if needed), then a closing ETX. The CRC covers
    ''' everything before it, including the header and the inserted DLEs. The receiver does the
    ''' same, feeding every byte except the final ETX into CalcCRC8.
    ''' </summary>
    Private Function txFrame(ByVal ParamArray bytesToSend() As Byte) As Byte()
        ' In the worst case every command byte is stuffed: 3 header bytes + 2 × 125 + 2 for an
        ' escaped CRC + 1 ETX = 256. So up to 125 command bytes always fit.
        Dim sendBuf() As Byte = New Byte(255) {}
        Dim pos As Integer
        Dim CRC As Byte
        Dim i As Integer

        ' note the buffer must be large enough to hold the expand byte-stuffing frame
        ' Header 
        ' [chStx][chDst][chSrc]
        sendBuf(0) = STX
        ' DST goes into byte 1 of every frame; the default is &HFF.
        sendBuf(1) = DST
        sendBuf(2) = &HF0
        pos = 3

        ' Data
        ' Stuff if necessary
        ' [chStx][chDst][chSrc]{chDLE]{chStx][Data...]
        For i = 0 To bytesToSend.GetUpperBound(0)
            Select Case bytesToSend(i)
                Case STX, ETX, DLE
                    sendBuf(pos) = DLE
                    pos += 1
            End Select
            sendBuf(pos) = bytesToSend(i)
            pos += 1
        Next

        ' Crc-Value
        ' stuffing no necessary for CRC because also crc value of 
        ' stuffed data telegram is zero
        CRC = 0
        For i = 0 To pos - 1
            CalcCRC8(CRC, sendBuf(i))
        Next
        ' If the CRC equals a framing byte it gets a DLE in front. That DLE is folded into the CRC
        ' first, so the value sent is the CRC over everything the receiver will have processed.
        ' The receiver takes the byte after a DLE literally whatever its value, so it still ends
        ' at 0.
        Select Case CRC
            Case STX, ETX, DLE
                sendBuf(pos) = DLE
                pos += 1
                CalcCRC8(CRC, DLE)
        End Select
        sendBuf(pos) = CRC
        pos += 1

        ' Termination character
        sendBuf(pos) = ETX
        pos += 1

        txFrame = New Byte(pos - 1) {}
        Array.Copy(sendBuf, 0, txFrame, 0, pos)
    End Function

    ''' <summary>
    ''' CRC-8 processed least significant bit first, starting from 0 with no final inversion. When
    ''' bit 0 of CRC Xor b is set, the three steps together equal CRC = (CRC \ 2) Xor &amp;HB8;
    ''' otherwise they equal CRC = CRC \ 2. Because the register is never inverted, feeding a frame
    ''' and then its own CRC byte through this routine leaves 0. That zero is what rxHandlerB tests
    ''' for at ETX.
    ''' </summary>
    Private Sub CalcCRC8(ByRef CRC As Byte, ByVal b As Byte)
        ' the crc-length is 8 [bit]
        ' object type is Byte
        ' using the binary xor (&) with Real_crc And Generator gives zero if both bits are identical but nonzero for differing bits
        ' incident shift right (crc /= 2 means crc = crc \ 2)
        ' setting the 128 MSbit and masking that with 1 = 128 or 128 + 1 = 129
        For n As Byte = 0 To 7
            If ((CRC And 1) Xor (b And 1)) Then
                CRC = CRC Xor &H70
                CRC \= 2
                CRC = CRC Or &H80
            Else
                CRC \= 2
                CRC = CRC And Not &H80
            End If
            b \= 2
        Next
    End Sub


#Region "AIR200-Stuff"


    ''' <summary>
    ''' Index 4 holds lenTagID, and the info length byte sits at 4 + lenTagID. An info length of 3
    ''' means the tag number is ASCII and the type is two ASCII hex digits. An info length of 2
    ''' means the number is binary and is shown as hex, with the type as one raw byte. Any other
    ''' info length sets only type UNKNOWN and the timestamp.
    ''' </summary>
    Private Sub buildTagInfo()
        Dim lenTagID As Integer = rxBuffer_public(4)
        Dim lenInfo As Integer = rxBuffer_public(4 + lenTagID)

        ClearTagInfo()
        m_TagInfo.TagType = TransponderType.UNKNOWN
        m_TagInfo.TimeStamp = Now()

        Select Case lenInfo - 1
            Case 2
                ' The tag number spans lenTagID − 1 bytes starting at index 5.
                m_TagInfo.TagNumberString = GetAscii(lenTagID - 1)
                m_TagInfo.TagType = CByte("&h" & GetAscii(2, 4 + lenTagID + 1))
                ' The type byte holds the antenna number in the high nibble and the transponder
                ' type in the low nibble. For example, &H25 gives antenna 2, type 5 (FDX_B).
                m_TagInfo.AntennaNumber = (m_TagInfo.TagType >> 4) And &HF
                m_TagInfo.TagType = m_TagInfo.TagType And &HF
            Case 1
                m_TagInfo.TagNumberString = GetHex(lenTagID - 1)
                m_TagInfo.TagType = rxBuffer_public(4 + lenTagID + 1)
                m_TagInfo.AntennaNumber = (m_TagInfo.TagType >> 4) And &HF
                m_TagInfo.TagType = m_TagInfo.TagType And &HF

                ' With lenTagID = &HE, the binary number is 13 bytes (26 hex characters) and is
                ' also decoded into ISO fields. A decode exception is shown in a message box
                ' instead of being raised.
                If lenTagID = &HE Then
                    m_TagInfo.TagNumber64BitHex = IsoTags.strToHex16(m_TagInfo.TagNumberString)
                    'convert 64bit hex number to its corresponding iso numbers 
                    'convert the datafield to an integer value an parse all the other datafields

                    Try
                        tagInfoToIsoNumbers(m_TagInfo)
                    Catch exc As Exception
                        MsgBox(exc.Message, MsgBoxStyle.Critical)
                    End Try
                End If

        End Select

        'check all the animal active bits 
        If (lenTagID = &HE) Then
            ' For 14-byte tag ids the animal flag comes from bit 7 of buffer byte 12, overwriting
            ' the value tagInfoToIsoNumbers set. Every other length reports unknown.
            If (rxBuffer_public(12) And &H80) Then
                m_TagInfo.AnimalFlag = AnimalTag.FlagSet
            Else
                m_TagInfo.AnimalFlag = AnimalTag.FlagCleared
            End If
        Else
            m_TagInfo.AnimalFlag = AnimalTag.unknown
        End If
    End Sub

    ''' <summary>
    ''' Unknown codes, including UNKNOWN (&amp;H7F) used for frameless reads, give "UNKNOWN TAG".
    ''' </summary>
    Private Shared Function TagName(ByVal tagType As Byte) As String
        Dim retStr As String

        Select Case tagType
            Case TransponderType.FDX_B
                retStr = "FDX-B"
            Case TransponderType.HDX
                retStr = "HDX"
            Case TransponderType.H4002
                retStr = "H4002"
            Case TransponderType.NOTRANSPONDER
                retStr = "NO TRANSPONDER"
            Case TransponderType.FDX_ADV
                retStr = "FDX-ADV"
            Case TransponderType.HDX_ADV
                retStr = "HDX-ADV"
            Case Else
                retStr = "UNKNOWN TAG"
        End Select
        Return retStr
    End Function

#End Region

    ''' <summary>
    ''' toISO-TAG-string... needs just the Hexvalue and the information (timestamp) of the Taginfo-structure
    ''' The Tag-structure (set with invoke the function serialPort_DataReceived) is given to the function
    ''' </summary>
    ''' <param name="TagInfo">taginfo-structure</param>
    ''' <param name="StartCharacter">ISO24613-Start-Character (chr(2)</param>
    ''' <param name="TimeStamp">Enables the output of a timestamp in ISO-format...</param>
    ''' <returns>Returns a ISO24631 string ending with Chr(13)+Chr(10)</returns>
    ''' <remarks>Uses the Hexvalue and the information (timestamp) of the Taginfo-structure</remarks>
    Private Shared Function tagNumber64Bit_to_iso24631(ByVal TagInfo As TAGINFOPTYPE, Optional ByVal StartCharacter As Byte = &H2, Optional ByVal TimeStamp As Boolean = True) As String
        ' Output layout: start character, animal flag (1), retagging counter (1), user information
        ' field (2), reserved zone (2), data block flag (1), country code (3), national ID (12),
        ' so 1 + 22 characters. Then optionally 12 timestamp digits, then CR LF: 37 characters
        ' with the timestamp, 25 without.
        If TagInfo.TagNumber64BitHex.Length < 1 Then Return TagInfo.TagNumberString
        Dim Ani As Integer
        Dim RTC, RES As Integer
        Dim NIC As Decimal
        Dim CCD As Decimal
        Dim NBF As Int32
        Dim UserField As Integer
        Dim res_str, cDay, cmonth, cYear, cHour, cMin, cSec As String

        IsoTags.hexToIso(TagInfo.TagNumber64BitHex, CCD, NIC, Ani, RTC, UserField, RES, NBF)
        res_str = Chr(StartCharacter) & Format(Ani, "0") & Format(RTC, "0") & Format(UserField, "00") & Format(RES, "00") & Format(NBF, "0") & Format(CCD, "000") & Format(NIC, "000000000000")
        If (TimeStamp) Then
            ' Digits are emitted in the order year (Year Mod 100), month, day, hour, minute,
            ' second, two each. For example, a read at 14:05:09 ends in 140509.
            cYear = Format(TagInfo.TimeStamp.Year Mod 100, "00")
            cmonth = Format(TagInfo.TimeStamp.Month, "00")
            cDay = Format(TagInfo.TimeStamp.Day, "00")
            cHour = Format(TagInfo.TimeStamp.Hour, "00")
            cMin = Format(TagInfo.TimeStamp.Minute, "00")
            cSec = Format(TagInfo.TimeStamp.Second, "00")
            res_str = res_str + cYear + cmonth + cDay + cHour + cMin + cSec

        End If
        res_str = res_str & vbCrLf
        Return res_str
    End Function

    ''' <summary>
    ''' Placeholders are case-sensitive and replaced in the order below. After them, any %XX% with
    ''' XX as two upper-case hex digits becomes that character; for example, "%CCD%%09%%NIC%" gives
    ''' the country code, a TAB, then the 12-digit national ID. Without a 64-bit hex value, the raw
    ''' TagNumberString is returned and no placeholder is expanded.
    ''' </summary>
    Private Shared Function tagNumber64Bit_to_string(ByVal TagInfo As TAGINFOPTYPE, ByVal FormatString As String) As String
        If TagInfo.TagNumber64BitHex.Length < 1 Then Return TagInfo.TagNumberString
        Dim Ani As Integer
        Dim RTC, NBF, RES As Integer
        Dim NIC As Decimal
        Dim CCD As Decimal
        Dim UIF As Integer
        Dim str, strHex As String

        IsoTags.hexToIso(TagInfo.TagNumber64BitHex, CCD, NIC, Ani, RTC, UIF, RES, NBF)

        str = FormatString
        str = str.Replace(FS_ANIMAL_BIT, Format(Ani, "0"))
        str = str.Replace(FS_RETAGGING_COUNTER, Format(RTC, "0"))
        str = str.Replace(FS_USER_INFORMATION_FIELD, Format(UIF, "00"))
        str = str.Replace(FS_RESERVED_ZONE, Format(RES, "00"))
        str = str.Replace(FS_DATA_BLOCK_FLAG, Format(NBF, "0"))
        str = str.Replace(FS_COUNTRY_CODE, Format(CCD, "000"))
        str = str.Replace(FS_NATIONAL_IDENTIFICATION_CODE, Format(NIC, "000000000000"))
        str = str.Replace(FS_READ_YEAR, Format(TagInfo.TimeStamp.Year Mod 100, "00"))
        str = str.Replace(FS_READ_MONTH, Format(TagInfo.TimeStamp.Month, "00"))
        str = str.Replace(FS_READ_DAY, Format(TagInfo.TimeStamp.Day, "00"))
        str = str.Replace(FS_READ_HOUR, Format(TagInfo.TimeStamp.Hour, "00"))
        str = str.Replace(FS_READ_MINUTE, Format(TagInfo.TimeStamp.Minute, "00"))
        str = str.Replace(FS_READ_SECOND, Format(TagInfo.TimeStamp.Second, "00"))
        str = str.Replace(FS_CR, Chr(13))
        str = str.Replace(FS_LF, Chr(10))
        str = str.Replace(FS_TAB, Chr(9))
        str = str.Replace(FS_HEX, TagInfo.TagNumber64BitHex)
        str = str.Replace(FS_TRANSPONDER_TYPE_NUMERIC, Format(TagInfo.TagType, "0"))
        str = str.Replace(FS_NATIONAL_IDENTIFICATION_CODE_STRIP_LEADING_ZEROS, Format(NIC, "0"))
        str = str.Replace(FS_TRANSPONDER_TYPE_ALPHANUMERIC, TagTypeString(TagInfo))


        If InStr(str, FS_ALL_DECIMAL20) > 0 Then
            Dim valD As Decimal
            ' The hex must parse as UInt64 (at most 16 hex digits), otherwise Parse throws. 20
            ' digits hold the largest value, 18446744073709551615. For example, "00000000000000FF"
            ' gives "00000000000000000255".
            valD = UInt64.Parse(TagInfo.TagNumber64BitHex, System.Globalization.NumberStyles.HexNumber)
            str = str.Replace(FS_ALL_DECIMAL20, Format(valD, "00000000000000000000"))
        End If

        ' Runs after all named placeholders and checks codes 00 to FF in ascending order.
        For i As Integer = 0 To 255
            strHex = "%" + Right("0" & Hex(i), 2) + "%"
            If InStr(str, strHex) > 0 Then
                str = str.Replace(strHex, Chr(i))
            End If
        Next
        Return str
    End Function

    ''' <summary>
    ''' Needs at least 16 hex characters, otherwise the structure is left untouched. The Decimal
    ''' results are converted implicitly on assignment, so a value outside Integer or Int64 range
    ''' throws OverflowException, which buildTagInfo catches.
    ''' </summary>
    Private Shared Sub tagInfoToIsoNumbers(ByRef TagInfo As TAGINFOPTYPE)
        If TagInfo.TagNumber64BitHex.Length < 16 Then Exit Sub
        Dim Ani As Integer
        Dim RTC, NBF, RES As Integer
        Dim NIC As Decimal
        Dim CCD As Decimal
        Dim UIF As Integer

        IsoTags.hexToIso(TagInfo.TagNumber64BitHex, CCD, NIC, Ani, RTC, UIF, RES, NBF)
        ' Ani values 0 and 1 map onto AnimalTag.FlagCleared and FlagSet. NBF maps the same way
        ' onto DataBlockPresentFlag.
        TagInfo.AnimalFlag = Ani
        TagInfo.CountryCode = CCD
        TagInfo.NationalID = NIC
        TagInfo.UserInformationField = UIF
        TagInfo.ReservedZone = RES
        TagInfo.RetaggingCounter = RTC
        TagInfo.DatablockPresent = NBF

    End Sub


#Region "ADV Commands"
    ''' <summary>
    ''' Sends cmd plus &amp;H02. The acknowledged payload must be at least 7 bytes and start with
    ''' &amp;H02, which is stripped. Every failure returns an empty array, never Nothing; LastError
    ''' tells the cause only when the command itself failed.
    ''' </summary>
    Public Function Adv_read_uid(ByVal cmd As Byte) As Byte()

        Dim res As Boolean

        Dim result() As Byte = New Byte() {}

        '*****************************************************************************
        '*  ADVANCED READ UID 
        '*      Byte:   Parameter       Meaning
        'Cmd[0]:           0xD0/D1     Read Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                              for HDX the whole UID
        '*****************************************************************************

        res = GetMsg(cmd, &H2)
        If Not res Then Return result

        Dim i As Integer = MsgCount - 1

        'receive-bytes must be at least STX, result-info ,(Antenna-No. )
        If i < 6 Then Return result

        Dim rece() As Byte = MsgBytes()

        If rece(0) <> &H2 Then Return result

        '[b0] = STX...  [b1] = result ...
        Dim reduced() As Byte = New Byte(i - 1) {}
        Array.Copy(rece, 1, reduced, 0, i)
        Return reduced

    End Function

    Public Function Adv_read_uid_fdx() As Byte()

        '*****************************************************************************
        ' *  ADVANCED READ UID FDX ... shortcut for calling Adv_read_uid (&HD0)
        ' *      Byte:   Parameter       Meaning
        '     Cmd[0]:           0xD0/D1     Read Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                                   for HDX the whole UID
        ' *****************************************************************************

        Return Adv_read_uid(MessageId.ADV_CMD_FDX)

    End Function

    Public Function Adv_read_uid_hdx() As Byte()
        '*****************************************************************************
        '*  ADVANCED READ UID HDX ... shortcut for calling Adv_read_uid (&HD1)
        '*      Byte:   Parameter       Meaning
        'Cmd[0]:           0xD0/D1     Read Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                              for HDX the whole UID
        '*****************************************************************************
        Return Adv_read_uid(MessageId.ADV_CMD_HDX)

    End Function

    ''' <summary>
    ''' uid6 needs at least 6 elements. The payload must be at least 5 bytes and start with
    ''' &amp;H12, which is stripped. Failures return an empty array.
    ''' </summary>
    Public Function Adv_read_data(ByVal cmd As Byte, ByVal indexStartBlock As Byte, ByVal blockCount As Byte, ByVal uid6() As Byte) As Byte()
        '*****************************************************************************
        '*  ADVANCED READ DATA
        '*      Byte:   Parameter               Meaning
        'Cmd[0]:             0xD0/D1             Read Whole UID, for FDX the Country Code, National ID 
        '                                        (including DataBlock flag), for HDX the whole UID
        'Cmd[1]:         0x12                    Fixed parameter
        'Cmd[2]:         0x00                    Fixed parameter
        'Cmd[8]:         Index Start Block       UID
        'Cmd[9]:         Block Count             Block Count
        '*****************************************************************************

        Dim result() As Byte = New Byte() {}
        Dim res As Boolean
        Dim reducedLen As Integer
        Dim rece() As Byte

        res = GetMsg(cmd, &H12, uid6(0), uid6(1), uid6(2), uid6(3), uid6(4), uid6(5), indexStartBlock, blockCount)

        If Not res Then Return result

        If MsgCount < 5 Then Return result

        rece = MsgBytes()

        If rece(0) <> &H12 Then Return result

        reducedLen = rece.Length - 1

        Dim reduced() As Byte = New Byte(reducedLen - 1) {}

        Array.Copy(rece, 1, reduced, 0, reducedLen)
        Return reduced

    End Function

    Public Function Adv_read_data_fdx(ByVal indexStartBlock As Byte, ByVal blockCount As Byte, ByVal uid6() As Byte) As Byte()
        '*****************************************************************************
        '*  ADVANCED READ DATA FDX... shortcut for calling Adv_read_data (&HD0, ...)
        '*      Byte:   Parameter               Meaning
        'Cmd[0]:             0xD0                    Read Whole UID, for FDX the Country Code, National ID 
        '                                               (including DataBlock flag), for HDX the whole UID
        'Cmd[1]:         0x12                    Fixed parameter
        'Cmd[2]:         0x00                    Fixed parameter
        'Cmd[8]:         Index Start Block       UID
        'Cmd[9]:         Block Count             Block Count
        '*****************************************************************************


        Return Adv_read_data(MessageId.ADV_CMD_FDX, indexStartBlock, blockCount, uid6)

    End Function

    Public Function Adv_read_data_hdx(ByVal indexStartBlock As Byte, ByVal blockCount As Byte, ByVal uid6() As Byte) As Byte()
        '*****************************************************************************
        '*  ADVANCED READ DATA HDX... shortcut for calling Adv_read_data (&HD1, ...)
        '*      Byte:   Parameter               Meaning
        'Cmd[0]:             0xD1                    Read Whole UID, for FDX the Country Code, National ID 
        '                                               (including DataBlock flag), for HDX the whole UID
        'Cmd[1]:         0x12                    Fixed parameter
        'Cmd[2]:         0x00                    Fixed parameter
        'Cmd[8]:         Index Start Block       UID
        'Cmd[9]:         Block Count             Block Count
        '*****************************************************************************

        Return Adv_read_data(MessageId.ADV_CMD_HDX, indexStartBlock, blockCount, uid6)

    End Function

    ''' <summary>
    ''' Returns 0 on ACK and −1 otherwise. uid6 needs 6 elements and data4 needs 4. Frame: cmd,
    ''' &amp;H14, 6 UID bytes, block index, 4 data bytes.
    ''' </summary>
    Public Function Adv_write_block(ByVal cmd As Byte, ByVal indexBlock As Byte, ByVal uid6() As Byte, ByVal data4() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED WRITE BLOCK 
        '*              Byte:   Parameter                   Meaning
        '*    Cmd[0]:           0xD0/D1                     Write Whole UID, for FDX
        '                                                     the Country Code, National ID (including DataBlock flag),
        '                                                        for HDX the whole UID
        'Cmd[1]:         0x14                        Fixed parameter
        'Cmd[2]:         0x00                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block
        'Cmd[9]:         Data (4 Bytes)              Data

        Dim res As Boolean

        'no error would return zero
        Adv_write_block = -1

        res = GetMsg(cmd, &H14, uid6(0), uid6(1), uid6(2), uid6(3), uid6(4), uid6(5), indexBlock, data4(0), data4(1), data4(2), data4(3))
        If Not res Then Exit Function

        Return 0

    End Function

    Public Function Adv_write_block_fdx(ByVal indexBlock As Byte, ByVal uid6() As Byte, ByVal data4() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED WRITE BLOCK FDX ... shortcut for writing to a fdx-transponder
        '*              Byte:   Parameter   Meaning
        'Cmd[0]:           0xD0   Write FDX-UID
        'Cmd[1]:         0x14                        Fixed parameter
        'Cmd[2]:         0x00                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block
        'Cmd[9]:         Data (4 Bytes)              Data

        Return Adv_write_block(MessageId.ADV_CMD_FDX, indexBlock, uid6, data4)

    End Function

    Public Function Adv_write_block_hdx(ByVal indexBlock As Byte, ByVal uid6() As Byte, ByVal data4() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED WRITE BLOCK HDX ... shortcut for writing to a hdx-transponder
        '*              Byte:   Parameter   Meaning
        'Cmd[0]:         0xD1   Write HDX UID
        'Cmd[1]:         0x14                        Fixed parameter
        'Cmd[2]:         0x00                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block
        'Cmd[9]:         Data (4 Bytes)              Data

        Return Adv_write_block(MessageId.ADV_CMD_HDX, indexBlock, uid6, data4)

    End Function

    ''' <summary>
    ''' Returns 0 on ACK and −1 otherwise. Frame: cmd, &amp;H16, 6 UID bytes, block index.
    ''' </summary>
    Public Function Adv_lock_block(ByVal cmd As Byte, ByVal indexBlock As Byte, ByVal uid6() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED LOCK BLOCK
        '*              Byte:   Parameter  Meaning
        'Cmd[0]:           0xD0/D1         Write Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                                   for HDX the whole UID
        'Cmd[1]:         0x16                        Fixed parameter
        'Cmd[2]:         0x01                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block 

        Dim res As Boolean
        'no error would return zero
        Adv_lock_block = -1

        res = GetMsg(cmd, &H16, uid6(0), uid6(1), uid6(2), uid6(3), uid6(4), uid6(5), indexBlock)
        If Not res Then Exit Function

        Return 0

    End Function

    Public Function Adv_lock_block_fdx(ByVal indexBlock As Byte, ByVal uid6() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED LOCK BLOCK FDX ...shortcut for writing to a fdx-transponder
        '*              Byte:   Parameter  Meaning
        'Cmd[0]:           0xD0           Write FDX-UID  Write Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                                   for HDX the whole UID
        'Cmd[1]:         0x16                        Fixed parameter
        'Cmd[2]:         0x01                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block 
        '*****************************************************************************

        Return Adv_lock_block(MessageId.ADV_CMD_FDX, indexBlock, uid6)

    End Function

    Public Function Adv_lock_block_hdx(ByVal indexBlock As Byte, ByVal uid6() As Byte) As Integer
        '*****************************************************************************
        '*  ADVANCED LOCK BLOCK HDX ...shortcut for writing to a hdx-transponder
        '*              Byte:   Parameter  Meaning
        'Cmd[0]:           0xD1           Write FDX-UID  Write Whole UID, for FDX the Country Code, National ID (including DataBlock flag),
        '                                   for HDX the whole UID
        'Cmd[1]:         0x16                        Fixed parameter
        'Cmd[2]:         0x01                        Fixed parameter
        'Cmd[8]:         Index Block                 Index of Block 
        '*****************************************************************************

        Return Adv_lock_block(MessageId.ADV_CMD_HDX, indexBlock, uid6)

    End Function

#End Region
#Region "Registry Setup"
    Public Function REG_check_registry_entries_AIR300() As Integer
        ' Off Windows CE this returns 0, and the Boolean variants return False, without touching
        ' the registry. REG_check_registry_entries_module_ABR200 has no platform test.
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return modRegistry.check_registry_entries(ReaderModelId.AIR300)
        End If
    End Function

    Public Function REG_check_registry_entries_module_ABR200() As Integer
        Return modRegistry.check_registry_entries(ReaderModelId.ABR200)
    End Function

    Public Function REG_check_registry_entries(ByVal usbPID As Integer) As Integer
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return modRegistry.check_registry_entries(usbPID)
        End If
    End Function

    Public Function REG_create_registry_entries_AIR300() As Boolean
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return modRegistry.registry_createEntries(ReaderModelId.AIR300)
        End If
    End Function

    Public Function REG_create_registry_entries_module_ABR200() As Boolean
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return modRegistry.registry_createEntries(ReaderModelId.ABR200)
        End If
    End Function

    Public Function REG_create_registry_entries(ByVal usbPID As Integer) As Boolean
        If System.Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return modRegistry.registry_createEntries(usbPID)
        End If
    End Function

    Public Function GetHandheldName() As String
        Return modAPI.GetDeviceName()
    End Function

    Private Sub checkHandheld()
        bHostIsWap3 = modAPI.checkForWap3()
    End Sub
  
    Private Function checkForAIR200() As Boolean

        ' The empty Case lets only WAP3 and WAP4 hosts continue. If TestEepromDll returns below 0,
        ' the reader is taken to be an AIR200; otherwise the stored model name must start with
        ' "AIR200", compared upper-case.
        Select Case True
            Case modAPI.checkForWap3(), modAPI.checkForWap4()
            Case Else
                Return False
        End Select

        If modEEProm.TestEepromDll() < 0 Then Return True

        Return modEEProm.ReadEepromInfo("Manufacturer Model").ToUpper Like "AIR200*"

    End Function

    ' GetPlatform returns 68K,CESH3,MIPS,CESH4,CEMIPS,CETTMIPS,CERM4,CEARMV4,CEX86 and !!! NOT CEPOO4
    ' so the returnvalue of getplatform is not sufficient
    Public Function GetPlatform() As String
        Return modAPI.GetPlatformType
    End Function

    Private Function isReaderWithSaveCommand() As Boolean
        Select Case SelectedReaderModel
            Case ReaderModelId.AIR200, ReaderModelId.ASR400
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Starts a delay of about 1 s (10 ticks of 100 ms) after a USB close; a re-open during this
    ''' time waits out the rest (see waitForReOpenOk).
    ''' </summary>
    Private Sub startReOpenTimer()
        If bClosing Then Exit Sub

        ReOpenTimer.Enabled = False
        ReOpenTimer.Interval = 100
        reOpenCounter = 10
        ReOpenTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Sleeps 100 ms per remaining tick; for example, 7 ticks left gives 700 ms, and 0 or fewer
    ''' gives no wait. The Windows Forms timer ticks through the message loop, so when this runs on
    ''' the UI thread the counter does not move during the sleep.
    ''' </summary>
    Private Sub waitForReOpenOk()
        Select Case reOpenCounter
            Case Is < 1
                Exit Sub
            Case 1 To 10
                Threading.Thread.Sleep(reOpenCounter * 100)
        End Select
    End Sub

    Private Sub ReOpenTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReOpenTimer.Tick
        If reOpenCounter > 0 Then reOpenCounter -= 1
        If reOpenCounter < 1 Then
            ReOpenTimer.Enabled = False
        End If
    End Sub


    Public Function WAP_read_eeprom_info(Optional ByVal strFieldName As String = "") As String
        ' IIf evaluates both arguments, so ReadEepromInfo() without a name is called even when a
        ' field name is given.
        Return CStr(IIf(strFieldName.Length > 0, modEEProm.ReadEepromInfo(strFieldName), modEEProm.ReadEepromInfo))
    End Function



#End Region
#Region "ASR-Extensions"

    'ASR_Device_Check 
    Public Function ASR_Device_Check(ByRef deviceCheck As ASR_struct_Device_Check) As Boolean

        ASR_Device_Check = False

        Dim res As Boolean
        Dim rece() As Byte = New Byte() {}

        res = GetData(rece, MessageId.ASR_Device_Check)
        If Not res Then Exit Function

        If rece.Length < 7 Then Exit Function

        ' Voltages are big-endian 16-bit pairs; for example, &H01, &H2C gives 300. At least 7
        ' payload bytes are required, otherwise the function returns False and deviceCheck is
        ' unchanged.
        deviceCheck.inputVoltage = rece(0) * 256 + rece(1)
        deviceCheck.transmitterVoltage = rece(2) * 256 + rece(3)
        deviceCheck.antennaVoltage = rece(4) * 256 + rece(5)
        ' The phase byte is read as signed, but only values above 128 wrap: 200 becomes −56, while
        ' 128 stays +128, so the range is −127..128.
        deviceCheck.phase = rece(6)

        'manipulate the phase by treating it as an signed int
        If deviceCheck.phase > 128 Then deviceCheck.phase -= 256

        Return res

    End Function


    'ASR_Get_AntennaStatus 
    Public Function ASR_Get_AntennaStatus(ByRef antennaStatus As ASR_struct_AntennaStatus, Optional ByVal antennaNumber As Byte = &H1) As Boolean

        ASR_Get_AntennaStatus = False

        Dim res As Boolean
        Dim rece() As Byte = New Byte() {}

        res = GetData(rece, MessageId.ASR_Get_AntennaStatus, antennaNumber)
        If Not res Then Exit Function

        If rece.Length < 6 Then Exit Function

        ' At least 6 payload bytes are required, otherwise the function returns False and
        ' antennaStatus is unchanged. The phase has the same −127..128 range as in
        ' ASR_Device_Check.
        antennaStatus.antennaVoltage = rece(0) * 256 + rece(1)
        antennaStatus.phase = rece(2)

        'manipulate the phase by treating it as an signed int
        If antennaStatus.phase > 128 Then antennaStatus.phase -= 256

        antennaStatus.cp_fdx = rece(3)
        antennaStatus.cp_hdx = rece(4)
        antennaStatus.info = rece(5)

        Return res

    End Function

    'ASR_Start_FastAutotuning
    Public Function ASR_Start_FastAutotuning() As Boolean

        ASR_Start_FastAutotuning = ExecuteCommand(MessageId.ASR_Start_FastAutotuning)

    End Function

#End Region

#Region "24631 Protocol extension"

    ''' <summary>
    ''' Both times are sent as two big-endian bytes; for example, 1000 ms gives &amp;H03, &amp;HE8.
    ''' Only the low 16 bits are kept, so 70000 is sent as 4464.
    ''' </summary>
    Public Function StartSignal(ByVal timeout_ms As Integer, ByVal toggletime_ms As Integer, ByVal signal_mask As Byte) As Boolean
        ' mask to set different signals. whether it is LED or Sound...

        Dim bArrTmoMsb() As Byte = {(timeout_ms >> 8) And &HFF, timeout_ms And &HFF}
        Dim bArrTglMsb() As Byte = {(toggletime_ms >> 8) And &HFF, toggletime_ms And &HFF}
        Dim msg() As Byte = {MessageId.START_SIGNAL, bArrTmoMsb(0), bArrTmoMsb(1), bArrTglMsb(0), bArrTglMsb(1), signal_mask}

        Return GetMsg(msg)
    End Function

    ''' <summary>
    ''' Big-endian, the inverse of bytesToInteger for four bytes. For example, &amp;H0102032C gives
    ''' {1, 2, 3, &amp;H2C}.
    ''' </summary>
    Private Function integerToBytes(ByVal iVal As Integer) As Byte()
        Dim result(3) As Byte
        result(3) = CByte(iVal And &HFF)
        result(2) = CByte(iVal >> 8 And &HFF)
        result(1) = CByte(iVal >> 16 And &HFF)
        result(0) = CByte(iVal >> 24 And &HFF)

        Return result
    End Function

    ''' <summary>
    ''' Big-endian; for example, {&amp;H01, &amp;H2C} gives 300. With four bytes the top byte lands
    ''' in the sign bit, so FF FF FF FF gives −1, and integerToBytes values round-trip including
    ''' negatives. Bytes beyond four push the earliest ones out.
    ''' </summary>
    Private Function bytesToInteger(ByVal b() As Byte, ByVal startIndex As Integer, ByVal n As Integer) As Integer
        Dim result As Integer = 0
        While n > 0
            result <<= 8
            result += b(startIndex)
            startIndex += 1
            n -= 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' Records are [length][register][value...], where length counts itself and the register byte,
    ''' so a 6-byte record carries a 4-byte big-endian value. Parsing stops at a length below 3
    ''' (such as the 0 terminator SetCfgPlus sends) or at a record that would run past the array.
    ''' The loop needs such a terminating byte after the last record.
    ''' </summary>
    Private Function extractConfigValues(ByVal msgBytes() As Byte, ByVal startIndex As Integer) As List(Of KeyValuePair(Of Integer, Integer))
        Dim result As New List(Of KeyValuePair(Of Integer, Integer))
        If startIndex > UBound(msgBytes) Then Return result

        While (msgBytes(startIndex) >= 3)
            Dim slen As Integer = msgBytes(startIndex)
            If (startIndex + slen > msgBytes.Length) Then Exit While
            Dim scode As Integer = msgBytes(startIndex + 1)

            Dim sval As Integer = bytesToInteger(msgBytes, startIndex + 2, slen - 2)

            result.Add(New KeyValuePair(Of Integer, Integer)(scode, sval))

            startIndex += slen

        End While


        Return result
    End Function

    ''' <summary>
    ''' Register numbers go out as one byte each; values outside 0..255 make CByte throw. An
    ''' unacknowledged or empty reply returns an empty list.
    ''' </summary>
    Public Function GetCfgPlus(ByVal regNums() As Integer) As List(Of KeyValuePair(Of Integer, Integer))
        Dim regNumKeyValues As New List(Of KeyValuePair(Of Integer, Integer))
        Dim msg(regNums.Length) As Byte
        msg(0) = MessageId.GET_CFG_PLUS
        For i As Integer = 0 To UBound(regNums)
            msg(i + 1) = CByte(regNums(i))
        Next

        If GetMsg(msg) AndAlso MsgCount > 0 Then
            regNumKeyValues = extractConfigValues(MsgBytes, 0)
        End If

        Return regNumKeyValues
    End Function


    ''' <summary>
    ''' Each pair becomes a 6-byte record: &amp;H06, register, then the value as 4 big-endian bytes.
    ''' The list ends with &amp;H00. Example: register 5 = 300 gives 06 05 00 00 01 2C. Keys outside
    ''' 0..255 make CByte throw OverflowException before anything is sent. An empty list sends only
    ''' the id and the terminator.
    ''' </summary>
    Public Function SetCfgPlus(ByVal regNumsAndValues As List(Of KeyValuePair(Of Integer, Integer))) As Boolean
        Dim sendMsg As New List(Of Byte)
        sendMsg.Add(MessageId.SET_CFG_PLUS)
        For i As Integer = 0 To regNumsAndValues.Count - 1
            sendMsg.Add(&H6)
            sendMsg.Add(CByte(regNumsAndValues(i).Key))
            sendMsg.AddRange(Me.integerToBytes(regNumsAndValues(i).Value))
        Next

        sendMsg.Add(&H0)

        Return GetMsg(sendMsg.ToArray)
    End Function

#End Region

#Region "PowerControl and NotificationListener stuff"

    Dim WithEvents notifier As NotificationListener

    Private Const bUseNotifier As Boolean = True

    Dim WithEvents powerState As CPowerState
    Dim portSuspended As Boolean = False ' indicates whether the port was closed due to a power suspend condition
    Dim portClosed As Boolean

    Dim m_closePortOnPowerSuspend As Boolean = True
    ''' <summary>
    ''' Set/Get PowerSuspend-Mode: 
    ''' If set to true (default) the port is closed if power suspend condition occurres...
    ''' </summary>
    ''' <returns>True to close the port on power suspend condition.</returns>
    Public Property ClosePortOnPowerSuspend() As Boolean
        Get
            Return Me.m_closePortOnPowerSuspend
        End Get
        Set(ByVal Value As Boolean)
            Me.m_closePortOnPowerSuspend = Value
        End Set
    End Property
    Dim m_reOpenPortOnPowerOn As Boolean = True
    ''' <summary>
    ''' Set/Get ReOpenPortOnPowerOn-Mode: 
    ''' If set to true (default) the port is reopend automatically
    ''' </summary>
    ''' <returns>True to re-open the port automatically.</returns>
    Public Property ReOpenPortOnPowerOn() As Boolean

        Get
            Return Me.m_reOpenPortOnPowerOn
        End Get
        Set(ByVal Value As Boolean)
            Me.m_reOpenPortOnPowerOn = Value
        End Set
    End Property

#End Region


    Private Sub notifier_PowerOn() Handles notifier.PowerOn
        handlePowerResume()
    End Sub

    Private Sub notifier_PowerSuspend() Handles notifier.PowerSuspend
        handlePowerSuspend()
    End Sub
    Private Sub notifier_PowerNotificationEvent(ByVal strEvent As String) Handles notifier.PowerNotificationEvent
        log(logEventConstants.info_power_notification, strEvent)
    End Sub


    Private Sub notifier_DeviceAttached(ByVal strDeviceName As String) Handles notifier.DeviceAttached

        ' The device name must equal PortName exactly (binary comparison), so events for other
        ' ports are ignored.
        If strDeviceName <> PortName Then Exit Sub

        handleDeviceAttach()

    End Sub

    Private Sub notifier_DeviceDetached(ByVal strDeviceName As String) Handles notifier.DeviceDetached
        If strDeviceName <> PortName Then Exit Sub

        handleDeviceDetach()

    End Sub

    Private Sub notifier_DeviceNotificationEvent(ByVal strDeviceName As String, ByVal bAttached As Boolean) Handles notifier.DeviceNotificationEvent

    End Sub

    ''' <summary>
    ''' PowerSuspend is raised on every suspend. The port is closed and USB power cut only for an
    ''' open USB port with ClosePortOnPowerSuspend set. portSuspended records that this class closed
    ''' the port, which is the only condition for reopening it later.
    ''' </summary>
    Private Sub handlePowerSuspend()

        RaiseEvent PowerSuspend()

        If Not Me.m_closePortOnPowerSuspend Then Exit Sub
        If Not (Me.ConnectionType = ConnectionTypes.USB_CDC) Then Exit Sub
        If (Not sp_isOpen()) Then Exit Sub

        usb_port_close()

        portSuspended = True

        usbPowerOff()
        log(logEventConstants.info_set_usb_power_switched_off, "usb_power_switched_off")
    End Sub

    ''' <summary>
    ''' PowerOn is raised even when nothing is reopened.
    ''' </summary>
    Private Sub handlePowerResume()

        If portSuspended AndAlso Me.m_reOpenPortOnPowerOn Then

            usbPowerOn()
            log(logEventConstants.info_set_usb_power_switched_on, "usb_power_switched_on")

            portSuspended = False

            port_reopen()

        End If

        RaiseEvent PowerOn()
    End Sub

    ''' <summary>
    ''' Also gated by ClosePortOnPowerSuspend. Marks the port suspended so the matching attach
    ''' reopens it. Power is left as is.
    ''' </summary>
    Private Sub handleDeviceDetach()

        If (Not Me.m_closePortOnPowerSuspend) Then Exit Sub
        If (Not Me.ConnectionType = ConnectionTypes.USB_CDC) Then Exit Sub
        If Not sp_isOpen() Then Exit Sub

        usb_port_close()
        portSuspended = True

        log(logEventConstants.info_device_detached, "detached")

    End Sub

    Private Sub handleDeviceAttach()

        ' Reopens only a port closed by an earlier detach or suspend.
        If Not portSuspended Then Exit Sub
        If (Not Me.m_reOpenPortOnPowerOn) Then Exit Sub

        usbPowerOn()

        log(logEventConstants.info_device_attached, "attached")

        portSuspended = False

        port_reopen()

    End Sub


End Class
