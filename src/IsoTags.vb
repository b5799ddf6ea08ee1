''' <summary>
''' The ISO 11784 animal code of a binary tag read: its 64-bit value and the fields in it.
''' </summary>
Module IsoTags

    ''' <summary>
    ''' hex is GetHex's text of the id bytes as the reader sends them, least significant byte
    ''' first. Returns the first 8 bytes in reverse order, most significant first, as 16 upper-case
    ''' hex digits.
    ''' </summary>
    Public Function strToHex16(ByVal hex As String) As String
        Dim s As String = ""
        For i As Integer = 7 To 0 Step -1
            s = s & hex.Substring(i * 2, 2)
        Next
        Return s.ToUpper()
    End Function

    ''' <summary>
    ''' Splits the 64-bit code: national ID bits 0-37, country code 38-47, data block flag 48,
    ''' reserved zone 49-54, user information field 55-59, retagging counter 60-62, animal flag 63.
    ''' </summary>
    Public Sub hexToIso(ByVal hex16 As String, ByRef CCD As Decimal, ByRef NIC As Decimal, ByRef Ani As Integer, ByRef RTC As Integer, ByRef UIF As Integer, ByRef RES As Integer, ByRef NBF As Integer)
        Dim v As UInt64 = UInt64.Parse(hex16, System.Globalization.NumberStyles.HexNumber)
        NIC = v And &H3FFFFFFFFFUL
        CCD = (v >> 38) And &H3FFUL
        NBF = CInt((v >> 48) And &H1UL)
        RES = CInt((v >> 49) And &H3FUL)
        UIF = CInt((v >> 55) And &H1FUL)
        RTC = CInt((v >> 60) And &H7UL)
        Ani = CInt(v >> 63)
    End Sub

End Module
