Imports Priretra

''' <summary>
''' Reads tags with RFIDReader on the serial port named by the argument: asks the reader for its
''' version and serial number, then prints each tag read until Enter is pressed.
''' </summary>
Module ReadTags

    Private WithEvents reader As RFIDReader

    Sub Main(ByVal args() As String)
        reader = New RFIDReader(args(0))
        reader.CatchPortOpenException = RFIDReader.PortOpenErrorHandling.DO_NOT_CATCH
        reader.PortOpen = True
        Dim version As String = "", snr As String = ""
        If reader.GetVersion(version) Then Console.WriteLine("reader version: " & version)
        If reader.GetSNR(snr) Then Console.WriteLine("serial number: " & snr)
        Console.WriteLine("reading tags, Enter stops")
        Console.ReadLine()
        reader.PortOpen = False
    End Sub

    Private Sub reader_TagdataReceived(ByVal tagInfo As RFIDReader.TAGINFOPTYPE) Handles reader.TagdataReceived
        Console.WriteLine(reader.TagTypeString() & " " & tagInfo.TagNumberString & " ISO 24631: " &
                          tagInfo.TagNumberString_Iso24631().Trim(Chr(2), Chr(13), Chr(10)))
    End Sub

End Module
