Imports Microsoft.Win32

Public Class HandheldTests

    <Fact>
    Public Sub OffWindowsCeTheHandheldIsThisMachine()
        Dim reader As New RFIDReader()
        Assert.Equal(Environment.MachineName, reader.GetHandheldName())
        Assert.Equal(Environment.OSVersion.Platform.ToString(), reader.GetPlatform())
        Assert.Equal(RFIDReader.ConnectionTypes.UART, reader.ConnectionType)
    End Sub

    <Fact>
    Public Sub RegistryEntriesAreCountedUntilWritten()
        Registry.LocalMachine.DeleteSubKeyTree("Drivers\USB", False)
        Dim reader As New RFIDReader()
        Assert.Equal(4, reader.REG_check_registry_entries_module_ABR200())
        Assert.True(modRegistry.registry_createEntries(RFIDReader.ReaderModelId.ABR200))
        Assert.Equal(0, reader.REG_check_registry_entries_module_ABR200())
        ' The entries of another product id differ in one value.
        Assert.Equal(1, modRegistry.check_registry_entries(RFIDReader.ReaderModelId.AIR300))
    End Sub

    <Fact>
    Public Sub UsbGetComPortFindsTheLoadedDriverOrGivesUp()
        Using entry As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active\57")
            entry.SetValue("Key", "Drivers\USB\ClientDrivers\PRIRETRA_CDC")
            entry.SetValue("Name", "COM7:")
        End Using
        Assert.Equal("COM7", modRegistry.usbGetComPort("PRIRETRA_CDC", 300))
        Registry.LocalMachine.DeleteSubKeyTree("Drivers\Active\57")
        Dim started As DateTime = DateTime.Now
        Assert.Equal("", modRegistry.usbGetComPort("PRIRETRA_CDC", 300))
        Assert.True((DateTime.Now - started).TotalMilliseconds >= 300)
    End Sub

End Class
