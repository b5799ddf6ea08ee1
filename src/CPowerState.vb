' Turns Windows CE power-state transitions into .NET events by polling a named message queue. The
' constructor creates the queue for reading, registers it for transition notifications and starts
' a one-millisecond Windows Forms timer. Each tick reads at most one message into the shared
' buffer pb without waiting. The message is decoded from its first two 32-bit fields, and
' PowerStateChanged is raised before PowerSuspend and PowerOn.
Imports System.Runtime.InteropServices
Class CPowerState
    Private hQueue As Integer
    Private m_PowerNotificationHandle As IntPtr
    WithEvents myTimer As System.Windows.Forms.Timer

    Private Declare Function CreateMsgQueue Lib "coredll" _
        (ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Integer

    Private Declare Function ReadMsgQueue Lib "coredll" _
        (ByVal hMsgQ As Integer, ByVal lpBuffer As Byte(), _
        ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, _
        ByRef pdwFlags As Integer) As Boolean

    Private Declare Function CloseMsgQueue Lib "coredll" _
           (ByVal h As Integer) As Boolean

    Private Declare Function RequestPowerNotifications Lib "coredll" _
        (ByVal hMsgQ As Integer, ByVal Flags As PowerEventType) As Integer
    Private Declare Function StopPowerNotifications Lib "coredll" _
          (ByVal hNotify As Integer) As Integer


    ''' <summary>
    ''' ReDim with an upper bound of 128 gives 129 bytes, and the whole array is passed as the read
    ''' buffer size.
    ''' </summary>
    Private pb As New POWER_BROADCAST(128)
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MSGQUEUEOPTIONS
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer

        Public Sub Initialize()
            ' Five Integer fields make this 20, the structure size the queue call receives.
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            dwMaxMessages = 20
            cbMaxMessage = 50
            bReadAccess = 0
        End Sub
    End Structure


    Private Class POWER_BROADCAST
        Private m_data() As Byte

        Public Sub New(ByVal size As Integer)
            ReDim m_data(size)
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property

        Public ReadOnly Property Message() As PowerEventType
            Get
                ' The event code is the first 32-bit value in the buffer, at offset 0.
                Return CType(BitConverter.ToInt32(m_data, 0), PowerEventType)
            End Get
        End Property

        Public ReadOnly Property Flags() As PowerState
            Get
                ' The state flags are the second 32-bit value, at offset 4.
                Return CType(BitConverter.ToInt32(m_data, 4), PowerState)
            End Get
        End Property

    End Class


    Public Sub New()
        Dim Options As New MSGQUEUEOPTIONS
        Options.Initialize()
        ' Initialize leaves read access at 0, so this override must come after it, or the queue
        ' could not be read by ReadMsgQueue.
        Options.bReadAccess = 1
        hQueue = CreateMsgQueue("PowerEventWaitQueue", Options)
        m_PowerNotificationHandle = RequestPowerNotifications(hQueue, PowerEventType.PBT_TRANSITION)
        myTimer = New System.Windows.Forms.Timer
        With myTimer
            .Interval = 1
            .Enabled = True
        End With
    End Sub


    Private Sub TestMsgQueue()
        Dim numread, flags As Integer
        ' A timeout of 0 returns at once, and it returns False when the queue is empty, so a tick
        ' with no message does nothing.
        If Not ReadMsgQueue(hQueue, pb.Data, pb.Data.Length, numread, 0, flags) Then Exit Sub
        If pb.Message <> PowerEventType.PBT_TRANSITION Then Exit Sub
        RaiseEvent PowerStateChanged(pb.Flags)
        ' Each flag is tested as a bit, so both events can fire for one message. For example,
        ' &H210000 has the suspend and on bits set and raises PowerSuspend, then PowerOn.
        If (pb.Flags And PowerState.POWER_STATE_SUSPEND) = PowerState.POWER_STATE_SUSPEND Then
            RaiseEvent PowerSuspend()
        End If
        If (pb.Flags And PowerState.POWER_STATE_ON) = PowerState.POWER_STATE_ON Then
            RaiseEvent PowerOn()
        End If
    End Sub

    Public Event PowerStateChanged(ByVal power_state As PowerState)
    Public Event PowerSuspend()
    Public Event PowerOn()

    <Flags()> Public Enum PowerEventType As Integer
        PBT_TRANSITION = &H1
        PBT_RESUME = &H2
        PBT_POWERSTATUSCHANGE = &H4
        PBT_POWERINFOCHANGE = &H8
    End Enum

    ' 32-bit flag 
    <Flags()> Public Enum PowerState As Integer
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_BACKLIGHTON = 33554432
        POWER_STATE_PASSWORD = 268435456
    End Enum

    Private Sub myTimer_Tick(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles myTimer.Tick
        TestMsgQueue()
    End Sub
End Class
