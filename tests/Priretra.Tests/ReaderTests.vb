Imports System.IO

<Collection("reader stand-in")>
Public Class ReaderTests
    Implements IDisposable

    Private ReadOnly standIn As ReaderStandInFixture
    Private ReadOnly opened As New List(Of RFIDReader)

    Public Sub New(ByVal fixture As ReaderStandInFixture)
        standIn = fixture
    End Sub

    Private Function OpenReader(Optional ByVal model As RFIDReader.ReaderModelId = RFIDReader.ReaderModelId.DEFAULT_READER) As RFIDReader
        Dim reader As New RFIDReader(model)
        reader.PortName = standIn.HostPort
        ' DO_NOT_CATCH makes an open failure throw and fail the test, instead of leaving the port
        ' quietly closed.
        reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.DO_NOT_CATCH
        reader.PortOpen = True
        opened.Add(reader)
        Return reader
    End Function

    ''' <summary>
    ''' Closes the readers a test left open, so they read nothing meant for the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each reader As RFIDReader In opened
            reader.PortOpen = False
        Next
    End Sub

    ''' <summary>
    ''' Gives the stand-in each line and returns the tags that reached TagdataReceived.
    ''' </summary>
    Private Function TagsAfter(ByVal reader As RFIDReader, ByVal ParamArray lines() As String) As List(Of RFIDReader.TAGINFOPTYPE)
        Dim tags As New List(Of RFIDReader.TAGINFOPTYPE)
        Dim handler As RFIDReader.TagdataReceivedEventHandler = Sub(tag)
                                                                    SyncLock tags
                                                                        tags.Add(tag)
                                                                    End SyncLock
                                                                End Sub
        AddHandler reader.TagdataReceived, handler
        For Each line As String In lines
            standIn.Input(line)
        Next
        ' Waits up to five seconds for the first tag, then 300 ms more. A tag from a later line is
        ' then still counted and caught by the tests' count checks.
        Dim started As DateTime = DateTime.Now
        Do While tags.Count = 0 AndAlso (DateTime.Now - started).TotalSeconds < 5
            Threading.Thread.Sleep(20)
        Loop
        Threading.Thread.Sleep(300)
        ' Removing the handler keeps later inputs in the same test from adding to the returned
        ' list.
        RemoveHandler reader.TagdataReceived, handler
        Return tags
    End Function

    <Fact>
    Public Sub PortOpensAndClosesOnThePtyWithRtsAsPowerSupply()
        Dim plain As RFIDReader = OpenReader()
        Assert.True(plain.PortOpen)
        ' The default model leaves the supply off after opening. PowerGood follows each
        ' PowerSupply change while the port is open.
        Assert.False(plain.PowerSupply)
        Assert.False(plain.PowerGood())
        plain.PowerSupply = True
        Assert.True(plain.PowerGood())
        plain.PowerSupply = False
        Assert.False(plain.PowerGood())
        plain.PortOpen = False
        Assert.False(plain.PortOpen)

        Dim powered As RFIDReader = OpenReader(RFIDReader.ReaderModelId.AIR200)
        ' AIR200 switches the supply on at open and off at close. Asking PowerGood on the closed
        ' port throws.
        Assert.True(powered.PowerControlAuto)
        Assert.True(powered.PowerSupply)
        Assert.True(powered.PowerGood())
        powered.PortOpen = False
        Assert.False(powered.PortOpen)
        Assert.False(powered.PowerSupply)
        Assert.Throws(Of InvalidOperationException)(Function() powered.PowerGood())
    End Sub

    <Fact>
    Public Sub AMissingPortThrowsOrFailsQuietlyByMode()
        Dim reader As New RFIDReader(Path.Combine(Path.GetTempPath(), "no-such-port"))
        reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.DO_NOT_CATCH
        ' The exception derives from IOException. With CATCH_NO_ERROR_MESSAGE the same failure
        ' raises nothing and leaves PortOpen False.
        Assert.ThrowsAny(Of IOException)(Sub() reader.PortOpen = True)
        reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.CATCH_NO_ERROR_MESSAGE
        reader.PortOpen = True
        Assert.False(reader.PortOpen)
    End Sub

    <Fact>
    Public Sub BinaryFdxFrameIsDecoded()
        Dim reader As RFIDReader = OpenReader()
        Dim messages As Integer = 0
        AddHandler reader.MsgReceived, Sub() Threading.Interlocked.Increment(messages)
        ' The assertions show what the input fields become: type 5, country 999, the national ID,
        ' antenna 2 and animal flag 1. They arrive as one binary frame that raises a single
        ' MsgReceived.
        Dim tags As List(Of RFIDReader.TAGINFOPTYPE) = TagsAfter(reader, "bin 5 999 123456789012 2 1")
        Assert.Equal(1, tags.Count)
        Assert.Equal(1, messages)
        Assert.Equal("FDX-B", reader.TagTypeString())
        Assert.Equal(CByte(5), reader.TagTypeB())
        Assert.Equal(999, reader.TagCountryCode())
        Assert.Equal(1, reader.TagAnimalFlag())
        Assert.Equal(123456789012L, tags(0).NationalID)
        Assert.Equal(CByte(2), tags(0).AntennaNumber)
        ' The number string holds 13 id bytes as 26 hex characters, the same form the IsoTags
        ' tests feed to strToHex16.
        Assert.Equal(26, reader.TagNumberString().Length)
        Assert.Equal(Chr(2) & "1000000999123456789012" & vbCrLf, tags(0).TagNumberString_Iso24631(2, False))
        ' ClearTagInfo resets the reader's current tag: the type goes back to NOTRANSPONDER and
        ' the country to -1.
        reader.ClearTagInfo()
        Assert.Equal(CByte(RFIDReader.TransponderType.NOTRANSPONDER), reader.TagTypeB())
        Assert.Equal(-1, reader.TagCountryCode())
    End Sub

    <Fact>
    Public Sub AsciiFrameGivesTheNumberAsSent()
        Dim reader As RFIDReader = OpenReader()
        ' The number comes back exactly as the text frame carried it, and the frame's last field
        ' becomes the antenna number.
        Dim tags As List(Of RFIDReader.TAGINFOPTYPE) = TagsAfter(reader, "ascii 982000123456789 1 3")
        Assert.Equal(1, tags.Count)
        Assert.Equal("982000123456789", reader.TagNumberString())
        Assert.Equal("HDX", reader.TagTypeString())
        Assert.Equal(CByte(3), tags(0).AntennaNumber)
        ' The animal flag stays at -1. The ISO 24631 text is the raw number, as for a record
        ' without a 64-bit value.
        Assert.Equal(-1, reader.TagAnimalFlag())
        Assert.Equal("982000123456789", tags(0).TagNumberString_Iso24631())
    End Sub

    <Theory>
    <InlineData(RFIDReader.ReaderOutputFormat.SCP, "0123456789")>
    <InlineData(RFIDReader.ReaderOutputFormat.SHORT_ASCII_15, "982000123456789")>
    <InlineData(RFIDReader.ReaderOutputFormat.SHORT_ASCII_16, "0982000123456789")>
    <InlineData(RFIDReader.ReaderOutputFormat.NLIS, "982 000123456789")>
    <InlineData(RFIDReader.ReaderOutputFormat.ISO24631, ChrW(2) & "1000000999123456789012")>
    Public Sub FramelessLineIsTakenUnderItsFormatAndUnknown(ByVal format As RFIDReader.ReaderOutputFormat, ByVal text As String)
        Dim reader As RFIDReader = OpenReader()
        ' Each sample is tried on one reader under its own format and under UNKNOWN. Both must
        ' accept the line and give type UNKNOWN.
        For Each checked As RFIDReader.ReaderOutputFormat In {format, RFIDReader.ReaderOutputFormat.UNKNOWN}
            reader.CheckReaderOutputFormat = checked
            ' A line with a letter for its last digit is dropped; the line after it is taken.
            Dim tags As List(Of RFIDReader.TAGINFOPTYPE) = TagsAfter(reader, "line " & text.Remove(text.Length - 1) & "X", "line " & text)
            Assert.Equal(1, tags.Count)
            Assert.Equal(text, tags(0).TagNumberString)
            Assert.Equal(CByte(RFIDReader.TransponderType.UNKNOWN), tags(0).TagType)
        Next
        ' Under another format, only that format's line is taken and this one dropped.
        Dim other As String = If(format = RFIDReader.ReaderOutputFormat.SCP, "982000123456789", "0123456789")
        ' SCP and SHORT_ASCII_15 serve as each other's other format. The SCP sample is checked
        ' against a 15-digit line, and every other sample against the SCP one.
        reader.CheckReaderOutputFormat = If(format = RFIDReader.ReaderOutputFormat.SCP, RFIDReader.ReaderOutputFormat.SHORT_ASCII_15, RFIDReader.ReaderOutputFormat.SCP)
        Dim taken As List(Of RFIDReader.TAGINFOPTYPE) = TagsAfter(reader, "line " & other, "line " & text)
        Assert.Equal(1, taken.Count)
        Assert.Equal(other, taken(0).TagNumberString)
    End Sub

    <Fact>
    Public Sub SilenceTimesOutAfterEveryAttemptAndDropsTagFrames()
        Dim reader As RFIDReader = OpenReader()
        reader.DST = 5
        reader.CommMaxAttempts = 2
        reader.CommMaxTimeToConsider = 0.6
        Dim tags As New List(Of RFIDReader.TAGINFOPTYPE)
        AddHandler reader.TagdataReceived, Sub(tag) tags.Add(tag)
        Dim presenter As New Threading.Thread(Sub() standIn.Input("bin 5 999 5 1"))
        presenter.Start()
        Dim version As String = Nothing
        Assert.False(reader.GetVersion(version))
        presenter.Join()
        Assert.Equal(RFIDReader.ErrorConstants.TIMEOUT, reader.LastError())
        Assert.Equal(2, standIn.PrintedCount("rx 09 for device 5, not answered"))
        Assert.Empty(tags)
    End Sub

    <Fact>
    Public Sub NakSetsLastErrorAndGetDataReturnsThePayload()
        Dim reader As RFIDReader = OpenReader()
        reader.CommMaxAttempts = 1
        Assert.False(reader.ExecuteCommand(&H77))
        Assert.Equal(RFIDReader.ErrorConstants.NAK_RECEIVED, reader.LastError())
        Assert.Equal(0, reader.MsgCount)

        Dim data() As Byte = Nothing
        ' GetData returns only the answer's payload, here eight ASCII digits. MsgStringHex shows
        ' the same bytes in hex.
        Assert.True(reader.GetData(data, RFIDReader.MessageId.GET_SNR))
        Assert.Equal(Text.Encoding.ASCII.GetBytes("00000001"), data)
        Assert.Equal(CByte(RFIDReader.MessageId.GET_SNR), reader.MsgId)
        Assert.Equal("3030303030303031", reader.MsgStringHex())
    End Sub

    <Fact>
    Public Sub GetVersionAndGetSnrAreAnswered()
        Dim reader As RFIDReader = OpenReader()
        Dim version As String = Nothing, snr As String = Nothing
        Assert.True(reader.GetVersion(version))
        Assert.Equal("ReaderStandIn 1.0", version)
        Assert.True(reader.GetSNR(snr))
        Assert.Equal("00000001", snr)
    End Sub

    <Fact>
    Public Sub SetCfgRoundTripsAndSavesOnlyOnAir200AndAsr400()
        Dim reader As RFIDReader = OpenReader()
        Dim value As Byte
        Assert.True(reader.SetCfg(&H10, 42))
        Assert.True(reader.GetCfg(&H10, value))
        Assert.Equal(CByte(42), value)
        Assert.Equal(0, standIn.PrintedCount("rx 2A"))
        reader.SelectedReaderModel = RFIDReader.ReaderModelId.AIR200
        Assert.True(reader.SetCfg(&H10, 43, False))
        Assert.Equal(0, standIn.PrintedCount("rx 2A"))
        reader.SelectedReaderModel = RFIDReader.ReaderModelId.ASR400
        Assert.True(reader.SetCfg(&H10, 44))
        Assert.Equal(1, standIn.PrintedCount("rx 2A"))
    End Sub

    <Fact>
    Public Sub SetCfgPlusRoundTrips()
        Dim reader As RFIDReader = OpenReader()
        Dim values As New List(Of KeyValuePair(Of Integer, Integer)) From {
            New KeyValuePair(Of Integer, Integer)(5, 300), New KeyValuePair(Of Integer, Integer)(7, -2)}
        Assert.True(reader.SetCfgPlus(values))
        Assert.Equal(values, reader.GetCfgPlus({5, 7}))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AdvWritesReadsAndLocksTheTransponderInTheField(ByVal hdx As Boolean)
        Dim reader As RFIDReader = OpenReader()
        reader.CommMaxAttempts = 1
        ' The input presents one transponder, type 6 for FDX or 7 for HDX, and every later command
        ' in the test addresses it.
        standIn.Input(If(hdx, "bin 7 250 1000 1", "bin 6 250 1000 1"))
        Dim uid() As Byte = If(hdx, reader.Adv_read_uid_hdx(), reader.Adv_read_uid_fdx())
        ' Country code 250 and national ID 1000 in 48 bits, most significant byte first.
        Assert.Equal(New Byte() {&H3E, &H80, 0, 0, &H3, &HE8}, uid)
        ' Each lambda picks the FDX or HDX command, so one test body checks both kinds.
        Dim write = Function(block As Byte, data() As Byte) If(hdx, reader.Adv_write_block_hdx(block, uid, data), reader.Adv_write_block_fdx(block, uid, data))
        Dim read = Function(block As Byte, count As Byte, id() As Byte) If(hdx, reader.Adv_read_data_hdx(block, count, id), reader.Adv_read_data_fdx(block, count, id))
        Dim lock = Function(block As Byte) If(hdx, reader.Adv_lock_block_hdx(block, uid), reader.Adv_lock_block_fdx(block, uid))

        Assert.Equal(0, write(3, {1, 2, 3, 4}))
        Assert.Equal(0, write(4, {5, 6, 7, 8}))
        ' Reading two blocks from block 3 joins the four-byte blocks 3 and 4.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, read(3, 2, uid))
        Assert.Equal(0, lock(3))
        ' A write to a locked block returns -1, leaves the NAK in LastError, and keeps the block's
        ' old data.
        Assert.Equal(-1, write(3, {9, 9, 9, 9}))
        Assert.Equal(RFIDReader.ErrorConstants.NAK_RECEIVED, reader.LastError())
        Assert.Equal(New Byte() {1, 2, 3, 4}, read(3, 1, uid))
        ' An id that does not match the transponder in the field reads nothing.
        Assert.Empty(read(3, 1, {0, 0, 0, 0, 0, 1}))
        ' The command for the other kind of transponder finds none.
        Assert.Empty(If(hdx, reader.Adv_read_uid_fdx(), reader.Adv_read_uid_hdx()))
    End Sub

    <Fact>
    Public Sub AsrDiagnosticsReadAPhaseAbove128AsNegative()
        Dim reader As RFIDReader = OpenReader()
        reader.CommMaxAttempts = 1
        ' The phase is set to 200. Read as a signed byte it is 200 - 256 = -56, in both the device
        ' check and the antenna status.
        standIn.Input("phase 200")
        Dim check As New RFIDReader.ASR_struct_Device_Check
        Assert.True(reader.ASR_Device_Check(check))
        Assert.Equal(1200, check.inputVoltage)
        Assert.Equal(1150, check.transmitterVoltage)
        Assert.Equal(350, check.antennaVoltage)
        Assert.Equal(-56, check.phase)
        Dim status As New RFIDReader.ASR_struct_AntennaStatus
        Assert.True(reader.ASR_Get_AntennaStatus(status))
        Assert.Equal(350, status.antennaVoltage)
        Assert.Equal(-56, status.phase)
        Assert.Equal(CByte(&H20), status.cp_fdx)
        Assert.Equal(CByte(&H18), status.cp_hdx)
        ' Asking for antenna 2's status fails. Fast autotuning then brings the phase to 0.
        Assert.False(reader.ASR_Get_AntennaStatus(status, 2))
        Assert.True(reader.ASR_Start_FastAutotuning())
        Assert.True(reader.ASR_Device_Check(check))
        Assert.Equal(0, check.phase)
    End Sub

    <Fact>
    Public Sub StartSignalSendsItsTimesBigEndian()
        Dim reader As RFIDReader = OpenReader()
        ' Each time goes out as two bytes, high byte first: 1000 becomes 03 E8 and 250 becomes 00
        ' FA. The mask byte 06 follows.
        Assert.True(reader.StartSignal(1000, 250, RFIDReader.SignalMask.SM_LED_GREEN Or RFIDReader.SignalMask.SM_LED_BLUE))
        Assert.True(standIn.Printed("rx 50 03 E8 00 FA 06"))
    End Sub

End Class
