Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Exercises RFIDReader's handheld support on a machine that is not Windows CE: device and platform
''' names, the USB driver registry entries, the COM port lookup in Drivers\Active, opening an AIR300
''' on the reader fixture, the EEPROM info text and the sounds. The tests share
''' Registry.LocalMachine, so each one creates or deletes the keys it relies on. HandlesTo and
''' LinkTarget check, through /proc/self/fd, that opening and closing the port leaves no extra
''' descriptors.
''' </summary>
Public Class HandheldTests

    ''' <summary>
    ''' readlink writes the link target without a closing NUL and returns its byte count, or -1 on
    ''' failure.
    ''' </summary>
    Private Declare Ansi Function readlink Lib "libc" (ByVal path As String, ByVal buffer As Byte(), ByVal size As IntPtr) As Integer

    ''' <summary>
    ''' How many of this process's file descriptors are open on the device that the port links to.
    ''' </summary>
    Private Shared Function HandlesTo(ByVal port As String) As Integer
        Dim device As String = LinkTarget(port)
        ' Every entry in /proc/self/fd is a link to the file it has open, so descriptors whose
        ' target equals the port's target are handles on that device.
        Return Directory.GetFiles("/proc/self/fd").Count(Function(fd) LinkTarget(fd) = device)
    End Function

    Private Shared Function LinkTarget(ByVal path As String) As String
        Dim buffer(4095) As Byte
        Dim length As Integer = readlink(path, buffer, New IntPtr(buffer.Length))
        ' Only the first length bytes are decoded because no terminator is written; a failed
        ' readlink gives "".
        Return If(length < 0, "", Text.Encoding.ASCII.GetString(buffer, 0, length))
    End Function

    <Fact>
    Public Sub OffWindowsCeTheHandheldIsThisMachine()
        Dim reader As New RFIDReader()
        Assert.Equal(Environment.MachineName, reader.GetHandheldName())
        Assert.Equal(Environment.OSVersion.Platform.ToString(), reader.GetPlatform())
        Assert.Equal(RFIDReader.ConnectionTypes.UART, reader.ConnectionType)
    End Sub

    <Fact>
    Public Sub RegistryEntriesAreCountedUntilWritten()
        ' False makes the delete quiet when the key is absent, so every one of the four entries
        ' starts out missing.
        Registry.LocalMachine.DeleteSubKeyTree("Drivers\USB", False)
        Dim reader As New RFIDReader()
        Assert.Equal(4, reader.REG_check_registry_entries_module_ABR200())
        Assert.True(modRegistry.registry_createEntries(RFIDReader.ReaderModelId.ABR200))
        ' Afterwards every value matches, so the count falls from 4 to 0.
        Assert.Equal(0, reader.REG_check_registry_entries_module_ABR200())
        ' The entries of another product id differ in one value.
        Assert.Equal(1, modRegistry.check_registry_entries(RFIDReader.ReaderModelId.AIR300))
    End Sub

    <Fact>
    Public Sub UsbGetComPortFindsTheLoadedDriverOrGivesUp()
        ' The Key ends in PRIRETRA_CDC and the Name carries the trailing colon that usbGetComPort
        ' trims, giving "COM7".
        Using entry As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active\57")
            entry.SetValue("Key", "Drivers\USB\ClientDrivers\PRIRETRA_CDC")
            entry.SetValue("Name", "COM7:")
        End Using
        Assert.Equal("COM7", modRegistry.usbGetComPort("PRIRETRA_CDC", 300))
        Registry.LocalMachine.DeleteSubKeyTree("Drivers\Active\57")
        Dim started As DateTime = DateTime.Now
        Assert.Equal("", modRegistry.usbGetComPort("PRIRETRA_CDC", 300))
        ' With no matching entry, the lookup polls every 100 ms until 300 ms have passed, so it
        ' returns "" no sooner than the timeout.
        Assert.True((DateTime.Now - started).TotalMilliseconds >= 300)
    End Sub

    <Fact>
    Public Sub Air300FindsTheListedUsbReaderAndSwitchesItsPower()
        Using standIn As New ReaderStandInFixture(True)
            Dim reader As New RFIDReader(RFIDReader.ReaderModelId.AIR300)
            reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.DO_NOT_CATCH
            reader.PortOpen = True
            Try
                Assert.True(reader.PortOpen)
                Assert.Equal(standIn.HostPort, reader.PortName)
                Assert.True(reader.PowerSupply)
                Assert.True(reader.DtrEnable)
                Dim version As String = Nothing
                Assert.True(reader.GetVersion(version))
                ' This is the version text the reader fixture answers with.
                Assert.Equal("ReaderStandIn 1.0", version)
                ' Opening the open port again keeps it, powered, on its one handle.
                reader.PortOpen = True
                Assert.True(reader.PortOpen)
                Assert.True(reader.PowerSupply)
                ' The second open keeps the existing port, so only one descriptor points at the
                ' host end.
                Assert.Equal(1, HandlesTo(standIn.HostPort))
            Finally
                reader.PortOpen = False
            End Try
            Assert.False(reader.PortOpen)
            Assert.False(reader.PowerSupply)
            Assert.Equal(0, HandlesTo(standIn.HostPort))
        End Using
    End Sub

    <Fact>
    Public Sub Air300WithNoReaderListedGivesUpAndCutsThePower()
        Dim reader As New RFIDReader(RFIDReader.ReaderModelId.AIR300)
        reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.CATCH_NO_ERROR_MESSAGE
        Dim started As DateTime = DateTime.Now
        reader.PortOpen = True
        ' The test expects the open to keep trying for at least 3000 ms and then fail without an
        ' exception.
        Assert.True((DateTime.Now - started).TotalMilliseconds >= 3000)
        Assert.False(reader.PortOpen)
        Assert.False(reader.PowerSupply)
    End Sub

    <Fact>
    Public Sub EepromInfoIsReadWholeOrByFieldAndMissingWithoutItsFile()
        Dim info As String = "Manufacturer Model=AIR300" & vbCrLf & "Serial Number=0815" & vbCrLf
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, info)
        Environment.SetEnvironmentVariable("PRIRETRA_EEPROM_FILE", file)
        Try
            Dim reader As New RFIDReader()
            Assert.Equal(info, reader.WAP_read_eeprom_info())
            Assert.Equal("0815", reader.WAP_read_eeprom_info("Serial Number"))
            ' A field matches only on its whole trimmed name, so "Serial" finds nothing.
            Assert.Equal("", reader.WAP_read_eeprom_info("Serial"))
            ' TestEepromDll caps the reported length at 0, so any readable text gives 0.
            Assert.Equal(0, modEEProm.TestEepromDll())
            System.IO.File.Delete(file)
            Assert.True(modEEProm.TestEepromDll() < 0)
            Assert.Equal("", reader.WAP_read_eeprom_info())
        Finally
            ' The variable is cleared even when an assertion fails, so later tests do not see the
            ' file.
            Environment.SetEnvironmentVariable("PRIRETRA_EEPROM_FILE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub OffWindowsCeSoundsBeepInsteadOfCallingCoreDll()
        Dim reader As New RFIDReader()
        ' Record.Exception returns Nothing when the call does not throw.
        Assert.Null(Record.Exception(Sub() reader.PlaySound(RFIDReader.Sound.SCANGOOD)))
        Assert.Null(Record.Exception(Sub() reader.PlaySound("BeepScanError")))
    End Sub

    <Fact>
    Public Sub AssemblyVersionIsTheLibrarysVersion()
        Assert.Equal(GetType(RFIDReader).Assembly.GetName().Version.ToString(), New RFIDReader().AssemblyVersion())
    End Sub

End Class
