''' <summary>
''' Checks how a tag record becomes ISO 24631 and user-defined text. The helper builds an FDX-B
''' record whose 64-bit hex comes from IsoTags.strToHex16 over the read's id bytes. The tests pass
''' that record to TagNumberString_Iso24631 and TagNumberString_udf. Without a 64-bit value, both
''' return TagNumberString unchanged, and a reader holding no tag gives empty strings.
''' </summary>
Public Class IsoTagsTests

    ' A tag as TagdataReceived hands it on after buildTagInfo decoded a binary FDX-B read.
    Private Shared Function tag(ByVal idBytesHex As String) As RFIDReader.TAGINFOPTYPE
        Dim t As New RFIDReader.TAGINFOPTYPE
        t.TagNumberString = idBytesHex
        t.TagType = RFIDReader.TransponderType.FDX_B
        t.TagNumber64BitHex = IsoTags.strToHex16(idBytesHex)
        t.TimeStamp = New DateTime(2026, 12, 15, 14, 5, 9)
        Return t
    End Function

    <Fact>
    Public Sub IdBytesGiveTheIso24631Number()
        ' Each expected hex is the first eight id bytes in reverse order: 4E 61 BC 00 C0 F9 00 80
        ' becomes 8000F9C000BC614E. The trailing zero bytes are dropped.
        Dim first As RFIDReader.TAGINFOPTYPE = tag("4E61BC00C0F900800000000000")
        Dim second As RFIDReader.TAGINFOPTYPE = tag("141A99BE1C4587220000000000")
        Assert.Equal("8000F9C000BC614E", first.TagNumber64BitHex)
        Assert.Equal("2287451CBE991A14", second.TagNumber64BitHex)
        ' With False the timestamp is left off. With the default, the twelve digits after the
        ' number are the TimeStamp as two-digit year, month, day, hour, minute and second.
        Assert.Equal(Chr(2) & "1000000999000012345678" & vbCrLf, first.TagNumberString_Iso24631(2, False))
        Assert.Equal(Chr(2) & "0205031276123456789012" & vbCrLf, second.TagNumberString_Iso24631(2, False))
        Assert.Equal("#0205031276123456789012261215140509" & vbCrLf, second.TagNumberString_Iso24631(Asc("#"c)))
    End Sub

    <Fact>
    Public Sub UserFormatExpandsEveryPlaceholder()
        Dim t As RFIDReader.TAGINFOPTYPE = tag("4E61BC00C0F900800000000000")
        ' %NIC% pads the national number to twelve digits, while %NIZ% drops the zeros. %D20%
        ' gives the 64-bit value as twenty decimal digits, and %09% inserts a tab.
        Assert.Equal("999-000012345678|12345678|09223646639896158542|8000F9C000BC614E|FDX-B" & Chr(9) & "5",
                     t.TagNumberString_udf("%CCD%-%NIC%|%NIZ%|%D20%|%HEX%|%TTA%%09%%TTN%"))
        Assert.Equal("1 0 00 00 0 261215 140509", t.TagNumberString_udf("%ABT% %RTC% %UIF% %RZO% %DBF% %RYY%%RMM%%RDD% %RHH%%RNN%%RSS%"))
    End Sub

    <Fact>
    Public Sub WithoutA64BitValueTheRawNumberComesBack()
        Dim t As New RFIDReader.TAGINFOPTYPE
        t.TagNumberString = "982000123456789"
        t.TagNumber64BitHex = ""
        Assert.Equal("982000123456789", t.TagNumberString_Iso24631())
        Assert.Equal("982000123456789", t.TagNumberString_udf("%CCD%-%NIC%"))
        Dim reader As New RFIDReader()
        Assert.Equal("", reader.TagNumberString_Iso24631())
        Assert.Equal("", reader.TagNumberString_udf("%HEX%"))
    End Sub

End Class
