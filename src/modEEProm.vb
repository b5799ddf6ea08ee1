''' <summary>
''' The handheld's info EEPROM, read through WapEeprom.dll. Its one export, EepromReadInfo, copies
''' the info text (one "Field=Value" line a field, ASCII) into buffer, at most size bytes, and
''' returns the text's whole length, or a value below 0 on error. A null buffer with size 0 only
''' asks for the length.
''' </summary>
Module modEEProm
    Private Declare Ansi Function EepromReadInfo Lib "WapEeprom.dll" (ByVal buffer As Byte(), ByVal size As Integer) As Integer

    ''' <summary>
    ''' 0 when the DLL answers, below 0 when it cannot be loaded or reports an error.
    ''' </summary>
    Public Function TestEepromDll() As Integer
        Try
            Return Math.Min(EepromReadInfo(Nothing, 0), 0)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The whole info text; "" when the DLL reports an error.
    ''' </summary>
    Public Function ReadEepromInfo() As String
        Dim n As Integer = EepromReadInfo(Nothing, 0)
        If n <= 0 Then Return ""
        Dim buffer(n - 1) As Byte
        n = Math.Min(EepromReadInfo(buffer, buffer.Length), buffer.Length)
        If n <= 0 Then Return ""
        Return System.Text.Encoding.ASCII.GetString(buffer, 0, n)
    End Function

    ''' <summary>
    ''' The value of one field, such as "Manufacturer Model"; "" where the field is absent.
    ''' </summary>
    Public Function ReadEepromInfo(ByVal fieldName As String) As String
        For Each line As String In ReadEepromInfo().Split(New Char() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)
            Dim pos As Integer = line.IndexOf("="c)
            If pos > 0 AndAlso line.Substring(0, pos).Trim() = fieldName Then
                Return line.Substring(pos + 1).Trim()
            End If
        Next
        Return ""
    End Function

End Module
