Imports System.Diagnostics
Imports System.IO

''' <summary>
''' A pseudo-terminal pair from socat, the reader stand-in on one end; RFIDReader opens HostPort.
''' As the USB reader, the stand-in lists HostPort in the registry for usbGetComPort.
''' </summary>
Public Class ReaderStandInFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own GUID-named temp directory, so this link path is unique to the
    ''' fixture.
    ''' </summary>
    Public ReadOnly HostPort As String
    Private ReadOnly socat As Process
    Private ReadOnly standIn As Process
    Private ReadOnly output As New List(Of String)

    Public Sub New()
        Me.New(False)
    End Sub

    Friend Sub New(ByVal usb As Boolean)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "priretra-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        HostPort = Path.Combine(dir, "host")
        Dim readerPort As String = Path.Combine(dir, "reader")
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & HostPort & " pty,raw,echo=0,link=" & readerPort)
        Dim started As DateTime = DateTime.Now
        ' socat creates the links asynchronously, so the constructor polls up to ten seconds for
        ' both.
        Do Until File.Exists(readerPort) AndAlso File.Exists(HostPort)
            Assert.True((DateTime.Now - started).TotalSeconds < 10, "socat made no pty pair")
            Threading.Thread.Sleep(50)
        Loop
        ' HostPort is passed as a second argument only in USB mode.
        Dim info As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReaderStandIn.exe") & " " & readerPort & If(usb, " " & HostPort, ""))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        standIn = Process.Start(info)
        AddHandler standIn.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then SyncLock output : output.Add(e.Data) : End SyncLock
        standIn.BeginOutputReadLine()
        standIn.StandardInput.AutoFlush = True
        WaitForOutput("ready on " & readerPort)
    End Sub

    ''' <summary>
    ''' Gives the stand-in one input line (a tag to present, a phase) and waits until it is handled.
    ''' </summary>
    Public Sub Input(ByVal line As String)
        standIn.StandardInput.WriteLine(line)
        WaitForOutput("< " & line)
    End Sub

    Public Sub WaitForOutput(ByVal line As String)
        Dim started As DateTime = DateTime.Now
        Do Until Printed(line)
            Assert.True((DateTime.Now - started).TotalSeconds < 10, "the reader stand-in never printed " & line)
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Matches whole lines exactly, not substrings.
    ''' </summary>
    Public Function Printed(ByVal line As String) As Boolean
        SyncLock output
            Return output.Contains(line)
        End SyncLock
    End Function

    Public Function PrintedCount(ByVal line As String) As Integer
        SyncLock output
            Return output.FindAll(Function(l) l = line).Count
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.StandardInput.Close()
        standIn.WaitForExit(5000)
        socat.Kill()
    End Sub

End Class

''' <summary>
''' All test classes marked with this collection share one fixture, and xUnit does not run them in
''' parallel.
''' </summary>
<CollectionDefinition("reader stand-in")>
Public Class ReaderStandInCollection
    Implements ICollectionFixture(Of ReaderStandInFixture)
End Class
