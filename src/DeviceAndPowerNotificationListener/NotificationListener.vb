Imports System.Runtime.InteropServices
Imports System.Text

Namespace DeviceAndPowerNotificationListener

''' <summary>
''' Enable receiving notifications about device attached/detached and power states changes.
''' </summary>
Public Class NotificationListener
    Implements IDisposable

#Region "Constants"

    Private Const INFINITE As UInt32 = &HFFFFFFFFUI
    Const LMEM_FIXED As UInt32 = &H0
    Const LMEM_ZEROINIT As UInt32 = &H40
    Const LPTR As UInt32 = &H40
    Const ERROR_ALREADY_EXISTS As UInt32 = 183
    Const ERROR_FILE_NOT_FOUND As UInt32 = 2
    Const INVALID_HANDLE_VALUE As Integer = -1
    Const WAIT_OBJECT_0 As UInt32 = 0
    Const WAIT_FAILED As UInt32 = &HFFFFFFFFUI
    Const WAIT_TIMEOUT As UInt32 = &H102

#End Region

#Region "Imports"

    <DllImport("coredll.dll", EntryPoint := "LocalAlloc", SetLastError := True)> Public Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function

    <DllImport("coredll.dll", EntryPoint := "LocalFree", SetLastError := True)> Public Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function CreateMsgQueue(ByVal lpszName As String, ByRef lpOptions As MSGQUEUEOPTIONS) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function CloseMsgQueue(ByVal hMsgQ As IntPtr) As Boolean 'BOOL
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function RequestDeviceNotifications(ByVal bData() As Byte, ByVal hMsgQ As IntPtr, ByVal fAll As Boolean) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function StopDeviceNotifications(ByVal h As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function ReadMsgQueue(ByVal hMsgQ As IntPtr, ByVal buffer As IntPtr, ByVal cbBufferSize As System.UInt32, ByRef lpNumberOfbytesRead As UInt32, ByVal dwTimeout As System.UInt32, ByRef pdwFlags As UInt32) As Boolean 'BOOL
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function RequestPowerNotifications(ByVal hMsgQ As IntPtr, ByVal Flags As PowerBroadcastType) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function StopPowerNotifications(ByVal h As IntPtr) As Boolean 'BOOL
    End Function

    <DllImport("coredll.dll", SetLastError := True)> _
    Private Shared Function CloseHandle(ByVal hHandle As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint := "CreateEvent", SetLastError := True)> Private Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal spName As String) As IntPtr
    End Function

    <DllImport("coredll.dll", EntryPoint := "EventModify", SetLastError := True)> Private Shared Function EventModify(ByVal hEvent As IntPtr, ByVal dEvent As EventAction) As Boolean 'BOOL
    End Function

    <DllImport("coredll.dll", EntryPoint := "WaitForMultipleObjects", SetLastError := True)> Private Shared Function WaitForMultipleObjects(ByVal nCount As Integer, ByVal lpHandles() As IntPtr, ByVal bWaitAll As Boolean, ByVal dwMilliseconds As UInt32) As UInt32
    End Function

#End Region

#Region "Structures"

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DEVDETAIL
        Public guidDevClass As Guid
        Public dwReserved As UInt32
        Public fAttached As Boolean
        Public cbName As Int32
        Public szName As Char
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MSGQUEUEOPTIONS
        Public dwSize As UInt32
        Public dwFlags As UInt32
        Public dwMaxMessages As UInt32
        Public cbMaxMessage As UInt32
        Public bReadAccess As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure POWER_BROADCAST
        Public Message As PowerBroadcastType
        Public Flags As UInt32
        Public Length As UInt32
        Public SystemPowerState As Char
    End Structure

    <StructLayout(LayoutKind.Sequential, Charset:=CharSet.Unicode)> _
    Private Structure POWER_BROADCAST_POWER_INFO
        Public dwNumLevels As UInt32
        Public dwBatteryLifeTime As UInt32
        Public dwBatteryFullLifeTime As UInt32
        Public dwBackupBatteryLifeTime As UInt32
        Public dwBackupBatteryFullLifeTime As UInt32
        Public bACLineStatus As Byte
        Public bBatteryFlag As Byte
        Public bBatteryLifePercent As Byte
        Public bBackupBatteryFlag As Byte
        Public bBackupBatteryLifePercent As Byte
    End Structure

#End Region

#Region "Enumarations"

    <Flags()> Public Enum PowerState As Integer
        ''' <summary>System power state is on.</summary>
        POWER_STATE_ON = &H10000

        ''' <summary>System power state is off.</summary>
        POWER_STATE_OFF = &H20000

        ''' <summary>Critical system power state.</summary>
        POWER_STATE_CRITICAL = &H40000

        ''' <summary>System power state is Boot.</summary>
        POWER_STATE_BOOT = &H80000

        ''' <summary>System power state is idle.</summary>
        POWER_STATE_IDLE = &H100000

        ''' <summary>System is suspended.</summary>
        POWER_STATE_SUSPEND = &H200000

        ''' <summary>The system is unattended. OEM SDK 4.0 for Windows CE 4.2 and later.</summary>
        POWER_STATE_UNATTENDED = &H400000

        ''' <summary>The device has been rebooted. OEM SDK 4.0 for Windows CE 4.2 and later.</summary>
        POWER_STATE_RESET = &H800000

        ''' <summary>System is in user idle state. OEM SDK 3.1.2 and later.</summary>
        POWER_STATE_USERIDLE = &H1000000

        ''' <summary>backlight is on.</summary>
        POWER_STATE_BACKLIGHTON = 33554432

        ''' <summary>device is locked due to password entry</summary>
        POWER_STATE_PASSWORD = 268435456
    End Enum

    ''' <summary>Values that represent events that can be received.</summary>
    Private Enum EventType As UInt32
        ''' <summary>
        ''' These values are also indexes into eventHandles and the values WaitForMultipleObjects
        ''' returns for each handle. When several handles are signalled it reports the lowest index,
        ''' so Exit must stay at 0 to win over pending messages.
        ''' </summary>
        [Exit] = 0
        DeviceNotification = 1
        PowerNotification = 2
        MaxCount
    End Enum

    Private Enum EventAction As UInt32
        EVENT_PULSE = 1
        EVENT_RESET = 2
        EVENT_SET = 3
    End Enum

    ''' <summary>Codes that specify what type of power notifications to receive.</summary>
    Private Enum PowerBroadcastType As UInt32
        ''' <summary>Power state has changed. When this flag is specified in a call to RequestPowerNotifications, 
        ''' your program is notified only on power state changes.</summary>
        PBT_TRANSITION = &H1

        ''' <summary>Device is resuming from suspend.</summary>
        PBT_RESUME = &H2

        ''' <summary>Power status has changed.</summary>
        PBT_POWERSTATUSCHANGE = &H4

        ''' <summary>Power information has changed.</summary>
        PBT_POWERINFOCHANGE = &H8

        ''' <summary>Notify for all postions.</summary>
        POWER_NOTIFY_ALL = 4294967295UI
    End Enum

#End Region

#Region "Delegates"

    ''' <summary>Specifies the method to be called when power sate of the device has been changed.</summary>
    Public Delegate Sub PowerStateChangedEventHandler(ByVal power_state As PowerState)

    ''' <summary>Specifies the method to be called when device is going to sleep.</summary>
    Public Delegate Sub PowerSuspendEventHandler()

    ''' <summary>Specifies the method to be called when device is resumed from sleep.</summary>
    Public Delegate Sub PowerOnEventHandler()

    ''' <summary>Specifies the method to be called when a device has been added/removed.</summary>
    Public Delegate Sub DeviceNotificationEventHandler(ByVal strDeviceName As String, ByVal bAttached As Boolean)

    ''' <summary>Specifies the method to be called when a device has been attached.</summary>
    Public Delegate Sub DeviceAttachedEventHandler(ByVal strDeviceName As String)

    ''' <summary>Specifies the method to be called when a device has been detached.</summary>
    Public Delegate Sub DeviceDetachedEventHandler(ByVal strDeviceName As String)

    ''' <summary>Specifies the method to be called when there is a power change notification.</summary>
    Public Delegate Sub PowerNotificationEventHandler(ByVal strEvent As String)

#End Region

#Region "Variables"

    Private bDisposed As Boolean = False
    Private hExitEvent As IntPtr = IntPtr.Zero
    Private thread As System.Threading.Thread = Nothing

#End Region

#Region "Events"

    ''' <summary>This event fires when the power state of the device has changed.</summary>
    Public Event PowerStateChanged As PowerStateChangedEventHandler

    ''' <summary>This event fires when device is about to power off.</summary>
    Public Event PowerSuspend As PowerSuspendEventHandler

    ''' <summary>This event fires when device is resumed from sleep.</summary>
    Public Event PowerOn As PowerOnEventHandler

    ''' <summary>This event fires when a device has been attached.</summary>
    Public Event DeviceAttached As DeviceAttachedEventHandler

    ''' <summary>This event fires when a device has been detached.</summary>
    Public Event DeviceDetached As DeviceDetachedEventHandler

    ''' <summary>This event fires when a device has been added/removed.</summary>
    Public Event DeviceNotificationEvent As DeviceNotificationEventHandler

    ''' <summary>This event fires when there is a notification about power.</summary>
    Public Event PowerNotificationEvent As PowerNotificationEventHandler

#End Region

#Region "Methods"

    Sub New()

    End Sub

    Protected Overloads Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub

    Private Sub ListenToNotificationsThread()
        Dim b_data() As Byte

        Dim retVal As UInt32 = 0
        ' An upper bound of 2 gives three slots, one for each EventType from Exit to
        ' PowerNotification.
        Dim eventHandles(2) As IntPtr
        Dim options As New MSGQUEUEOPTIONS

        'Start Device Notifications
        options = New MSGQUEUEOPTIONS
        options.dwSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(GetType(MSGQUEUEOPTIONS)))
        options.dwFlags = 1
        options.dwMaxMessages = 32
        options.cbMaxMessage = 512
        options.bReadAccess = 1

        ' A Nothing name creates an unnamed queue.
        Dim hmsgqDeviceNotifications As IntPtr = CreateMsgQueue(Nothing, options)
        If (hmsgqDeviceNotifications = IntPtr.Zero) Then
            Exit Sub
        End If

        Dim hdiDeviceNotifications As IntPtr = RequestDeviceNotifications(Nothing, hmsgqDeviceNotifications, False)
        If (hdiDeviceNotifications = IntPtr.Zero) Then
            'Failure cleanup
            CloseMsgQueue(hmsgqDeviceNotifications)
            Exit Sub
        End If

        eventHandles(EventType.DeviceNotification) = hmsgqDeviceNotifications

        'Start Power Notifications
        options = New MSGQUEUEOPTIONS
        options.dwSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(GetType(MSGQUEUEOPTIONS)))
        options.dwFlags = 0
        options.dwMaxMessages = 0
        options.cbMaxMessage = 260
        options.bReadAccess = 1

        eventHandles(EventType.PowerNotification) = CreateMsgQueue(Nothing, options)
        If (eventHandles(EventType.PowerNotification) = IntPtr.Zero) Then
            StopDeviceNotifications(hdiDeviceNotifications)
            CloseMsgQueue(hmsgqDeviceNotifications)
            Exit Sub
        End If

        ' PBT_RESUME messages are requested as well. They reach only PowerNotificationEvent,
        ' because the handler below reacts only to PBT_TRANSITION.
        Dim hPowerNotifications As IntPtr = RequestPowerNotifications(eventHandles(EventType.PowerNotification), PowerBroadcastType.PBT_TRANSITION Or PowerBroadcastType.PBT_RESUME)
        If (hPowerNotifications = IntPtr.Zero) Then
            'Faliure cleanup
            StopDeviceNotifications(hdiDeviceNotifications)
            CloseMsgQueue(hmsgqDeviceNotifications)
            CloseMsgQueue(eventHandles(EventType.PowerNotification))
            Exit Sub
        End If

        ' An exit event left by an earlier run means an older listener may still be waiting on it.
        ' It is signalled, given 100 ms to leave, and then closed before being replaced.
        If (hExitEvent <> IntPtr.Zero) Then
            EventModify(hExitEvent, EventAction.EVENT_SET)
            System.Threading.Thread.Sleep(100)
            CloseHandle(hExitEvent)
            hExitEvent = IntPtr.Zero
        End If
        ' This is an auto-reset, initially unsignalled, unnamed event. A single EVENT_SET wakes
        ' one wait and then clears itself.
        hExitEvent = CreateEvent(IntPtr.Zero, False, False, Nothing)
        If hExitEvent = IntPtr.Zero Then
            'Faliure cleanup
            StopDeviceNotifications(hdiDeviceNotifications)
            CloseMsgQueue(hmsgqDeviceNotifications)

            StopPowerNotifications(hPowerNotifications)
            CloseMsgQueue(eventHandles(EventType.PowerNotification))
            Exit Sub
        End If

        eventHandles(EventType.[Exit]) = hExitEvent

        ' Both queues are read into the same 260-byte native buffer, and b_data mirrors it at the
        ' same size.
        Dim dwNumBytes As UInt32 = 260
        Dim dwNumRead As UInt32 = 0
        Dim dwFlags As UInt32 = 0
        Dim ptrData As IntPtr = IntPtr.Zero
        ReDim b_data(dwNumBytes - 1)
        ' LMEM_ZEROINIT (&H40) zero-fills the block, so fields past a short message read as 0.
        ptrData = LocalAlloc(LMEM_ZEROINIT, dwNumBytes)
        If ptrData = IntPtr.Zero Then
            'Faliure cleanup
            StopDeviceNotifications(hdiDeviceNotifications)
            CloseMsgQueue(hmsgqDeviceNotifications)
            StopPowerNotifications(hPowerNotifications)
            CloseMsgQueue(eventHandles(EventType.PowerNotification))
            CloseHandle(hExitEvent)
            hExitEvent = IntPtr.Zero
            Exit Sub
        Else
            Do
                ' The wait blocks until one handle is signalled and returns its index in
                ' eventHandles. Any other value falls to Case Else.
                retVal = WaitForMultipleObjects(eventHandles.Length, eventHandles, False, INFINITE)

                Select Case retVal
                    Case EventType.DeviceNotification
                        ' A timeout of 0 suits this read because the wait only returns here once
                        ' the queue already holds a message.
                        If ReadMsgQueue(hmsgqDeviceNotifications, ptrData, dwNumBytes, dwNumRead, 0, dwFlags) = True Then
                            Dim detail As DEVDETAIL = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(ptrData, GetType(DEVDETAIL)), DEVDETAIL)
                            Runtime.InteropServices.Marshal.Copy(ptrData, b_data, 0, dwNumRead)
                            ' The name starts at byte &H1C = 28: Guid 16 + dwReserved 4 +
                            ' fAttached 4 + cbName 4. cbName is a byte count of UTF-16 text,
                            ' so 10 bytes gives 5 characters, and NUL characters are stripped.
                            Dim strDeviceName = System.Text.Encoding.Unicode.GetString(b_data, &H1C, detail.cbName).Replace(Chr(0), "")
                            RaiseEvent DeviceNotificationEvent(strDeviceName, detail.fAttached)
                            If detail.fAttached = True Then
                                RaiseEvent DeviceAttached(strDeviceName)
                            Else
                                RaiseEvent DeviceDetached(strDeviceName)
                            End If
                        End If
                    Case EventType.[Exit]
                        Exit Do
                    Case EventType.PowerNotification
                        If ReadMsgQueue(eventHandles(retVal), ptrData, dwNumBytes, dwNumRead, 0, dwFlags) = True Then
                            Dim broadcast As POWER_BROADCAST = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(ptrData, GetType(POWER_BROADCAST)), POWER_BROADCAST)
                            Runtime.InteropServices.Marshal.Copy(ptrData, b_data, 0, dwNumRead)
                            If Not PowerNotificationEventEvent Is Nothing Then
                                ' Flags are shown as eight hex digits, for example POWER_STATE_ON
                                ' becomes "00010000".
                                RaiseEvent PowerNotificationEvent(String.Format("{0:X8}", broadcast.Flags))
                            End If

                            Select Case broadcast.Message
                                Case PowerBroadcastType.PBT_TRANSITION
                                    ' Every event here is raised on the background listener
                                    ' thread. Handlers that touch controls must marshal back to
                                    ' the UI thread themselves.
                                    RaiseEvent PowerStateChanged(broadcast.Flags)

                                    If (broadcast.Flags And PowerState.POWER_STATE_SUSPEND) = PowerState.POWER_STATE_SUSPEND Then
                                        RaiseEvent PowerSuspend()
                                    End If

                                    If (broadcast.Flags And PowerState.POWER_STATE_ON) = PowerState.POWER_STATE_ON Then
                                        RaiseEvent PowerOn()
                                    End If

                            End Select
                        End If
                    ' WAIT_FAILED or any other result ends the loop. The error code is captured
                    ' before the handles are released below.
                    Case Else
                        ' Exit thread on error.
                        retVal = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
                        Exit Do
                End Select
            Loop


            'Cleanup
            StopDeviceNotifications(hdiDeviceNotifications)
            CloseMsgQueue(hmsgqDeviceNotifications)

            StopPowerNotifications(hPowerNotifications)
            CloseMsgQueue(eventHandles(EventType.PowerNotification))
            CloseHandle(hExitEvent)
            hExitEvent = IntPtr.Zero
            LocalFree(ptrData)
        End If

    End Sub

    ''' <summary>
    ''' Start receiving power/device notifications.
    ''' </summary>
    ''' <returns>
    ''' Return 0 on success.
    ''' Return NOT 0 in the case of error:
    ''' ERROR_ALREADY_EXISTS if is allready in receive mode.
    ''' </returns>
    Public Function StartReceivingNotifications() As Integer
        Dim retVal As Integer = 0
        ' Only one listener thread is allowed per instance. A second start returns
        ' ERROR_ALREADY_EXISTS (183) and leaves the running thread alone.
        If (Not thread Is Nothing) Then
            retVal = ERROR_ALREADY_EXISTS
            Return retVal
        End If

        thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf ListenToNotificationsThread))
        ' As a background thread it does not keep the process alive on exit.
        thread.IsBackground() = True
        thread.Start()
        Return retVal
    End Function

    ''' <summary>
    ''' Finish receiving power/device notifications.
    ''' </summary>
    ''' <returns>
    ''' Return 0 on success.
    ''' Return NOT 0 in the case of error:
    ''' ERROR_FILE_NOT_FOUND is thread is not receiving notifications.
    ''' WAIT_TIMEOUT if the listener did not finish within one second.
    ''' </returns>
    Public Function StopReceivingNotifications() As Integer
        Dim retVal As Integer = 0
        If (thread Is Nothing) Then
            retVal = ERROR_FILE_NOT_FOUND
            Return retVal
        End If

        ' Setting the exit event makes the listener leave its wait. It then releases its queues,
        ' notifications and the event on its own way out. A listener that has only just started
        ' is given time to create the event first.
        Do While hExitEvent = IntPtr.Zero AndAlso thread.IsAlive
            System.Threading.Thread.Sleep(10)
        Loop
        EventModify(hExitEvent, EventAction.EVENT_SET)
        ' The listener gets up to one second to finish. The thread reference is cleared even on
        ' timeout, so a later start relies on the exit-event check at the top of the listener to
        ' retire the old one.
        If thread.Join(1000) = False Then
            retVal = WAIT_TIMEOUT
        End If
        thread = Nothing
        Return retVal
    End Function

#End Region

#Region "Disposing"

    ''' <summary>
    ''' Dispose stops a running listener first. Repeated calls do nothing after the first.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.bDisposed = False Then
            If (Not thread Is Nothing) Then
                StopReceivingNotifications()
            End If

            bDisposed = True
            GC.SuppressFinalize(Me)
        End If
    End Sub

#End Region
End Class



End Namespace
