''' <summary>
''' Stand-in for the DataReceived event of System.IO.Ports.SerialPort, which Mono never raises.
''' Compiled into the library only off Windows. While the port is open, a background thread
''' raises DataReceived whenever bytes are waiting; e is Nothing, as RFIDReader does not read it.
''' </summary>
Friend Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Public Shadows Event DataReceived As System.IO.Ports.SerialDataReceivedEventHandler

    Public Shadows Sub Open()
        MyBase.Open()
        Dim poll As New Threading.Thread(AddressOf PollForData)
        poll.IsBackground = True
        poll.Start()
    End Sub

    Private Sub PollForData()
        Try
            Do While IsOpen
                If BytesToRead > 0 Then RaiseEvent DataReceived(Me, Nothing)
                Threading.Thread.Sleep(10)
            Loop
        Catch ex As InvalidOperationException
            ' The port was closed between IsOpen and BytesToRead.
        End Try
    End Sub

End Class
