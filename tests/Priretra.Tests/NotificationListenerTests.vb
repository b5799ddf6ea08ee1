Imports System.Runtime.InteropServices
Imports Priretra.DeviceAndPowerNotificationListener
Imports Priretra.DeviceAndPowerNotificationListener.NotificationListener

''' <summary>
''' A running NotificationListener, with the coredll stand-in (stubs/coredll.c) playing the
''' operating system that posts power broadcasts and device changes to its queues.
''' </summary>
Public Class NotificationListenerTests
    Implements IDisposable

    ''' <summary>
    ''' Each call returns a positive count once a listener queue has taken the message, and 0 when
    ''' no queue is open. Deliver and the stop checks rely on this.
    ''' </summary>
    Private Declare Function PostPowerBroadcast Lib "coredll" (ByVal message As Integer, ByVal flags As Integer) As Integer
    Private Declare Function PostDeviceNotification Lib "coredll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal attached As Boolean) As Integer

    Private Const PBT_TRANSITION As Integer = 1
    Private Const PBT_RESUME As Integer = 2

    ''' <summary>
    ''' The handlers, which run on the listener's own thread, and the test thread both use this
    ''' list. Add and the final copy lock it; only the polling Count read does not.
    ''' </summary>
    Private ReadOnly listener As New NotificationListener
    Private ReadOnly raised As New List(Of String)

    Public Sub New()
        AddHandler listener.PowerNotificationEvent, Sub(flags) Add("notification " & flags)
        AddHandler listener.PowerStateChanged, Sub(state) Add("changed " & CInt(state).ToString("X8"))
        AddHandler listener.PowerSuspend, Sub() Add("suspend")
        AddHandler listener.PowerOn, Sub() Add("on")
        AddHandler listener.DeviceAttached, Sub(name) Add("attached " & name)
        AddHandler listener.DeviceDetached, Sub(name) Add("detached " & name)
        ' Handlers are attached before starting so no early message is missed. A first start
        ' returns 0.
        Assert.Equal(0, listener.StartReceivingNotifications())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Dispose()
    End Sub

    Private Sub Add(ByVal what As String)
        SyncLock raised
            raised.Add(what)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Posts until a queue takes the message: the listener makes its queues on its own thread.
    ''' </summary>
    Private Sub Deliver(ByVal post As Func(Of Integer))
        Dim started As DateTime = DateTime.Now
        Do Until post() > 0
            Assert.True((DateTime.Now - started).TotalSeconds < 5, "no listener queue took the message")
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Polls for up to five seconds, then returns whatever arrived. A missing event therefore shows
    ''' up as a failed comparison rather than a hang.
    ''' </summary>
    Private Function RaisedOnceThereAre(ByVal count As Integer) As String()
        Dim started As DateTime = DateTime.Now
        Do While raised.Count < count AndAlso (DateTime.Now - started).TotalSeconds < 5
            Threading.Thread.Sleep(10)
        Loop
        SyncLock raised
            Return raised.ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub ATransitionToSuspendAndOnRaisesNotificationStateSuspendThenOn()
        Deliver(Function() PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_SUSPEND Or PowerState.POWER_STATE_ON))
        ' The combined flags print as 00210000. One broadcast raises the generic notification, the
        ' state change, then suspend and on, in that order.
        Assert.Equal({"notification 00210000", "changed 00210000", "suspend", "on"}, RaisedOnceThereAre(4))
    End Sub

    <Fact>
    Public Sub AResumeReachesOnlyThePowerNotification()
        ' A resume raises only PowerNotificationEvent. The later transition to idle also raises
        ' PowerStateChanged, and neither one raises PowerOn.
        Deliver(Function() PostPowerBroadcast(PBT_RESUME, PowerState.POWER_STATE_ON))
        Deliver(Function() PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_IDLE))
        Assert.Equal({"notification 00010000", "notification 00100000", "changed 00100000"}, RaisedOnceThereAre(3))
    End Sub

    <Fact>
    Public Sub DeviceChangesRaiseDeviceNotificationEventAndAttachedOrDetached()
        Deliver(Function() PostDeviceNotification("COM5:", True))
        ' No DeviceNotificationEvent handler exists yet, so only the attached event appears.
        Assert.Equal({"attached COM5:"}, RaisedOnceThereAre(1))

        AddHandler listener.DeviceNotificationEvent, Sub(name, attached) Add("device " & name & " " & attached.ToString())
        Deliver(Function() PostDeviceNotification("COM5:", False))
        ' Once a handler exists, the device event comes before detached.
        Assert.Equal({"attached COM5:", "device COM5: False", "detached COM5:"}, RaisedOnceThereAre(3))
    End Sub

    <Fact>
    Public Sub StartStopAndDisposeReportAndEndTheListener()
        ' A second start while the listener is running returns 183 instead of 0.
        Assert.Equal(183, listener.StartReceivingNotifications())
        Deliver(Function() PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_ON))
        ' After a stop, no queue takes broadcasts and stopping again returns 2. After a restart,
        ' Dispose ends the listener the same way.
        Assert.Equal(0, listener.StopReceivingNotifications())
        Assert.Equal(0, PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_ON))
        Assert.Equal(2, listener.StopReceivingNotifications())

        Assert.Equal(0, listener.StartReceivingNotifications())
        Deliver(Function() PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_ON))
        listener.Dispose()
        Assert.Equal(0, PostPowerBroadcast(PBT_TRANSITION, PowerState.POWER_STATE_ON))
        Assert.Equal(2, listener.StopReceivingNotifications())
    End Sub

End Class
