Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Stand-in for the animal-ID RFID reader device on the far end of the serial line (one end of a
''' pseudo-terminal pair, given as the argument). It reads the host's frames as RFIDReader.txFrame
''' builds them and answers them as RFIDReader's receive path reads them: an ACK frame with the
''' command id and the payload, or a NAK frame for a command it does not know or cannot do. Frames
''' for another device selector (DST not &amp;HFF and not its address 1) get no answer. It keeps
''' its configuration registers, the measured phase of its one antenna and the block memory of
''' each transponder presented to it.
''' A line on standard input presents a tag or changes what the reader measures:
'''   bin TYPE COUNTRY NATIONALID [ANTENNA [ANIMALFLAG]]   ID_OUTPUT frame, 13-byte ISO 11784 id;
'''                                                        the tag stays in the field for ADV commands
'''   ascii NUMBER TYPE [ANTENNA]                          ID_OUTPUT frame, ASCII number
'''   line TEXT                                            TEXT and CR LF, without a frame
'''   phase N                                              the antenna's phase, 0 to 255
''' It prints each frame it receives (rx) and sends (tx) as hex, and each input line it has handled.
''' Given the host's end of the pair as a second argument, it acts as the USB reader: while it runs
''' it is listed the way Windows CE's device manager lists a loaded driver, at
''' HKLM\Drivers\Active\&lt;nn&gt; with a Key that ends in PRIRETRA_CDC and the Name "&lt;host end&gt;:".
''' </summary>
Module ReaderStandIn

    Const STX As Byte = &H2
    Const ETX As Byte = &H3
    Const DLE As Byte = &H10
    Const ACK As Byte = &H6
    Const NAK As Byte = &H15
    Const Address As Byte = &H1
    Const BlockCount As Integer = 32

    Private Class Transponder
        Public Hdx As Boolean
        Public Uid(5) As Byte
        Public Blocks(BlockCount * 4 - 1) As Byte
        Public Locked(BlockCount - 1) As Boolean
    End Class

    Private port As FileStream
    Private ReadOnly sendLock As New Object
    Private ReadOnly registers As New Dictionary(Of Byte, Integer)
    Private ReadOnly transponders As New Dictionary(Of String, Transponder)
    Private inField As Transponder
    Private version As String = "ReaderStandIn 1.0"
    Private serialNumber As String = "00000001"
    Private inputVoltage As Integer = 1200
    Private transmitterVoltage As Integer = 1150
    Private antennaVoltage As Integer = 350
    Private phase As Byte = 0
    Private cpFdx As Byte = &H20
    Private cpHdx As Byte = &H18

    Sub Main(ByVal args() As String)
        Dim input As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        port = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim receiver As New Threading.Thread(Sub() ReceiveFrames(input))
        receiver.IsBackground = True
        receiver.Start()
        If args.Length > 1 Then ListAsUsbDriver(args(1))
        Console.WriteLine("ready on " & args(0))
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            HandleInput(line)
            Console.WriteLine("< " & line)
            line = Console.ReadLine()
        Loop
    End Sub

    Private Sub ListAsUsbDriver(ByVal hostPort As String)
        Dim n As Integer = 1
        Do While Registry.LocalMachine.OpenSubKey("Drivers\Active\" & n.ToString("00")) IsNot Nothing
            n += 1
        Loop
        Dim entry As String = "Drivers\Active\" & n.ToString("00")
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(entry)
            key.SetValue("Key", "Drivers\USB\ClientDrivers\PRIRETRA_CDC")
            key.SetValue("Name", hostPort & ":")
        End Using
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Registry.LocalMachine.DeleteSubKeyTree(entry, False)
    End Sub

    Private Sub HandleInput(ByVal line As String)
        Dim p() As String = line.Split(" "c)
        Select Case p(0)
            Case "bin"
                Dim type As Byte = CByte(p(1))
                Dim code As UInt64 = (CULng(Arg(p, 5)) << 63) Or (CULng(p(2)) << 38) Or CULng(p(3))
                Dim frame As New List(Of Byte) From {&H23, &HE}
                frame.AddRange(BitConverter.GetBytes(code))
                frame.AddRange(New Byte(4) {})
                frame.Add(2)
                frame.Add(CByte(Arg(p, 4) << 4 Or type))
                Present(type, code)
                Send(frame.ToArray())
            Case "ascii"
                Dim frame As New List(Of Byte) From {&H23, CByte(p(1).Length + 1)}
                frame.AddRange(Text.Encoding.ASCII.GetBytes(p(1)))
                frame.Add(3)
                frame.AddRange(Text.Encoding.ASCII.GetBytes((Arg(p, 3) << 4 Or CInt(p(2))).ToString("X2")))
                Send(frame.ToArray())
            Case "line"
                Write(Text.Encoding.ASCII.GetBytes(line.Substring(5) & vbCrLf))
            Case "phase"
                phase = CByte(p(1))
            Case Else
                Console.WriteLine("unknown input: " & line)
        End Select
    End Sub

    Private Function Arg(ByVal p() As String, ByVal index As Integer) As Integer
        If index < p.Length Then Return CInt(p(index))
        Return 0
    End Function

    ''' <summary>
    ''' The transponder's UID is the country code and national ID, the low 48 bits of its code,
    ''' most significant byte first. A transponder presented again keeps its memory.
    ''' </summary>
    Private Sub Present(ByVal type As Byte, ByVal code As UInt64)
        Dim key As String = type & ":" & (code And &HFFFFFFFFFFFFUL)
        If Not transponders.ContainsKey(key) Then
            Dim tag As New Transponder
            tag.Hdx = (type = 1 OrElse type = 7)
            For i As Integer = 0 To 5
                tag.Uid(i) = CByte((code >> (8 * (5 - i))) And &HFFUL)
            Next
            transponders(key) = tag
        End If
        inField = transponders(key)
    End Sub

    Private Sub ReceiveFrames(ByVal input As FileStream)
        Dim frame As New List(Of Byte)
        Dim inFrame, escaped As Boolean
        Dim crc As Byte
        Do
            Dim r As Integer = -1
            Try
                r = input.ReadByte()
            Catch ex As IOException
            End Try
            If r < 0 Then
                Console.WriteLine("the line is gone")
                Environment.Exit(0)
            End If
            Dim b As Byte = CByte(r)
            If b = STX AndAlso Not escaped Then
                frame.Clear()
                frame.Add(b)
                crc = 0
                CalcCRC8(crc, b)
                inFrame = True
            ElseIf Not inFrame Then
            ElseIf b = DLE AndAlso Not escaped Then
                escaped = True
                CalcCRC8(crc, b)
            ElseIf b = ETX AndAlso Not escaped Then
                inFrame = False
                If crc = 0 AndAlso frame.Count >= 5 Then HandleFrame(frame.ToArray())
            Else
                escaped = False
                frame.Add(b)
                CalcCRC8(crc, b)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' frame holds STX, DST, SRC, the command bytes and the CRC, with the escape DLEs removed.
    ''' </summary>
    Private Sub HandleFrame(ByVal frame() As Byte)
        Dim cmd(frame.Length - 5) As Byte
        Array.Copy(frame, 3, cmd, 0, cmd.Length)
        If frame(1) <> &HFF AndAlso frame(1) <> Address Then
            Console.WriteLine("rx " & HexText(cmd) & " for device " & frame(1) & ", not answered")
            Return
        End If
        Console.WriteLine("rx " & HexText(cmd))
        Dim payload() As Byte = Nothing
        Try
            payload = Answer(cmd)
        Catch ex As IndexOutOfRangeException
            ' A command too short for its parameters.
        End Try
        Dim reply As New List(Of Byte)
        If payload Is Nothing Then
            reply.Add(NAK)
            reply.Add(cmd(0))
        Else
            reply.Add(ACK)
            reply.Add(cmd(0))
            reply.AddRange(payload)
        End If
        Send(reply.ToArray(), frame(2))
    End Sub

    ''' <summary>
    ''' The ACK payload for a command, or Nothing for a NAK.
    ''' </summary>
    Private Function Answer(ByVal cmd() As Byte) As Byte()
        Select Case cmd(0)
            Case &H9
                Return Text.Encoding.ASCII.GetBytes(version)
            Case &HA
                Return Text.Encoding.ASCII.GetBytes(serialNumber)
            Case &H28
                registers(cmd(1)) = cmd(2)
                Return New Byte() {}
            Case &H29
                Return New Byte() {CByte(Register(cmd(1)) And &HFF)}
            Case &H2A
                Console.WriteLine("registers saved")
                Return New Byte() {}
            Case &H2B
                ' Records of [length, register, value big-endian], closed by a 0.
                Dim i As Integer = 1
                Dim values As New Dictionary(Of Byte, Integer)
                Do While cmd(i) >= 3
                    Dim value As Integer = 0
                    For n As Integer = i + 2 To i + cmd(i) - 1
                        value = (value << 8) Or cmd(n)
                    Next
                    values(cmd(i + 1)) = value
                    i += cmd(i)
                Loop
                For Each v As KeyValuePair(Of Byte, Integer) In values
                    registers(v.Key) = v.Value
                Next
                Return New Byte() {}
            Case &H2C
                Dim records As New List(Of Byte)
                For i As Integer = 1 To cmd.Length - 1
                    records.Add(6)
                    records.Add(cmd(i))
                    records.AddRange(BigEndian(Register(cmd(i)), 4))
                Next
                records.Add(0)
                Return records.ToArray()
            Case &H50
                If cmd.Length <> 6 Then Return Nothing
                Console.WriteLine("signal for " & (cmd(1) * 256 + cmd(2)) & " ms, toggling every " & (cmd(3) * 256 + cmd(4)) & " ms, mask " & cmd(5))
                Return New Byte() {}
            Case &H51
                Return BigEndian(inputVoltage, 2).Concat(BigEndian(transmitterVoltage, 2)).Concat(BigEndian(antennaVoltage, 2)).Concat({phase}).ToArray()
            Case &H8F
                If cmd(1) <> 1 Then Return Nothing
                Return BigEndian(antennaVoltage, 2).Concat({phase, cpFdx, cpHdx, CByte(0)}).ToArray()
            Case &H88
                ' Tuning brings the antenna's phase back to 0.
                phase = 0
                Return New Byte() {}
            Case &HD0, &HD1
                Return Advanced(cmd)
        End Select
        Return Nothing
    End Function

    Private Function BigEndian(ByVal value As Integer, ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        For i As Integer = 0 To count - 1
            bytes(i) = CByte((value >> (8 * (count - 1 - i))) And &HFF)
        Next
        Return bytes
    End Function

    Private Function Register(ByVal number As Byte) As Integer
        Dim value As Integer = 0
        registers.TryGetValue(number, value)
        Return value
    End Function

    ''' <summary>
    ''' ADV commands on the transponder in the field: &amp;HD0 needs an FDX one, &amp;HD1 an HDX one.
    ''' Sub-commands: &amp;H02 read UID, &amp;H12 read blocks, &amp;H14 write a block, &amp;H16 lock a
    ''' block; all but &amp;H02 name the UID, and a wrong UID, a block out of range or a locked
    ''' block gets a NAK.
    ''' </summary>
    Private Function Advanced(ByVal cmd() As Byte) As Byte()
        Dim tag As Transponder = inField
        If tag Is Nothing OrElse tag.Hdx <> (cmd(0) = &HD1) Then Return Nothing
        Dim reply As New List(Of Byte) From {cmd(1)}
        If cmd(1) = &H2 Then
            reply.AddRange(tag.Uid)
            Return reply.ToArray()
        End If
        For i As Integer = 0 To 5
            If cmd(2 + i) <> tag.Uid(i) Then Return Nothing
        Next
        Dim index As Integer = cmd(8)
        Select Case cmd(1)
            Case &H12
                If index + cmd(9) > BlockCount Then Return Nothing
                reply.AddRange(tag.Blocks.Skip(index * 4).Take(cmd(9) * 4))
            Case &H14
                If index >= BlockCount OrElse tag.Locked(index) OrElse cmd.Length <> 13 Then Return Nothing
                Array.Copy(cmd, 9, tag.Blocks, index * 4, 4)
            Case &H16
                If index >= BlockCount Then Return Nothing
                tag.Locked(index) = True
            Case Else
                Return Nothing
        End Select
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Sends STX, DST, SRC, the bytes with a DLE before each STX, ETX or DLE, the CRC (after a DLE
    ''' folded into it when it is one of these) and ETX, the way RFIDReader.txFrame frames.
    ''' </summary>
    Private Sub Send(ByVal bytes() As Byte, Optional ByVal dst As Byte = &HF0)
        Dim frame As New List(Of Byte) From {STX, dst, Address}
        For Each b As Byte In bytes
            If b = STX OrElse b = ETX OrElse b = DLE Then frame.Add(DLE)
            frame.Add(b)
        Next
        Dim crc As Byte = 0
        For Each b As Byte In frame
            CalcCRC8(crc, b)
        Next
        If crc = STX OrElse crc = ETX OrElse crc = DLE Then
            frame.Add(DLE)
            CalcCRC8(crc, DLE)
        End If
        frame.Add(crc)
        frame.Add(ETX)
        Console.WriteLine("tx " & HexText(bytes))
        Write(frame.ToArray())
    End Sub

    Private Sub Write(ByVal bytes() As Byte)
        SyncLock sendLock
            port.Write(bytes, 0, bytes.Length)
            port.Flush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' CRC-8, least significant bit first, from 0: CRC = (CRC \ 2) Xor &amp;HB8 when bit 0 of
    ''' CRC Xor b is set, else CRC \ 2, for each of b's 8 bits.
    ''' </summary>
    Private Sub CalcCRC8(ByRef crc As Byte, ByVal b As Byte)
        For n As Integer = 0 To 7
            If ((crc Xor b) And 1) <> 0 Then
                crc = (crc >> 1) Xor &HB8
            Else
                crc >>= 1
            End If
            b >>= 1
        Next
    End Sub

    Private Function HexText(ByVal bytes() As Byte) As String
        Return BitConverter.ToString(bytes).Replace("-", " ")
    End Function

End Module
