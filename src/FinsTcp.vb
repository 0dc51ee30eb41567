' Talks to a controller over TCP using FINS frames. Each read or write builds a binary request,
' sends it on the shared TcpClientSync connection and checks the one reply. Connect opens the
' socket and then runs InitialCommand. Its reply supplies the node numbers that MakeHeader writes
' into every later request, so Connect must succeed before any read or write. ReadBits, ReadWords,
' WriteBits and WriteWords each take the 26-byte start from MakeHeader, append command, area,
' address and count bytes, then check the reply's length, the "FINS" magic and the end code.
' Public methods return 0 on success and -1 on failure, with the reason left for GetError.
Imports System.Net
Imports System.Net.Sockets

Public Class FinsTcp
    Inherits Protocol

    ''' <summary>
    ''' One connection serves every call; the constructor creates it but only Connect opens it.
    ''' </summary>
    Private conn As TcpClientSync ' TcpClientSync型の変数を定義
    ''' <summary>
    ''' Holds the last failure text. It is set on each failure and never cleared by a later success,
    ''' so it only describes the most recent call that returned -1.
    ''' </summary>
    Private err As String = ""
    Private Header As String = "@00"

    Private CommandReadBits1 As String = "RR"
    Private CommandReadBits2 As String = "RL"
    Private CommandReadWords As String = "RD"
    Private CommandWriteBits1 As String = "WR"
    Private CommandWriteBits2 As String = "WL"
    Private CommandWriteWords As String = "WD"

    ''' <summary>
    ''' MakeHeader copies these into bytes 16-25 of every request. Bytes 20 and 23 take ServerNodeNo
    ''' and ClientNodeNo rather than DA1 and SA1.
    ''' </summary>
    Public Const ICF As Integer = &H80
    Public Const RSV As Integer = &H0
    Public Const GCT As Integer = &H2
    Public Const DNA As Integer = &H0
    Public Const DA1 As Integer = &H3
    Public Const DA2 As Integer = &H0
    Public Const SNA As Integer = &H0
    Public Const SA1 As Integer = &HC
    Public Const SA2 As Integer = &H0
    Public Const SID As Integer = &H0

    ''' <summary>
    ''' These defaults hold until InitialCommand succeeds and overwrites them from reply bytes 19
    ''' and 23. MakeHeader reads them again for every frame it builds.
    ''' </summary>
    Private ClientNodeNo As Integer = &H0
    Private ServerNodeNo As Integer = &H1

    Private IpAddress As System.Net.IPAddress

    Private Port As Integer

    ''' <summary>
    ''' Only stores the endpoint; no socket is opened until Connect.
    ''' </summary>
    Public Sub New(IpAddress As System.Net.IPAddress, Port As Integer)
        '初期処理
        Me.IpAddress = IpAddress
        Me.Port = Port
        conn = New TcpClientSync()
    End Sub
    Public Overrides Function GetError() As String
        Return err
    End Function
    ''' <summary>
    ''' Handshake sent right after the socket opens. The 20-byte frame has a length field of 12 in
    ''' bytes 4-7, which counts the bytes after that field, command 0 in bytes 8-11, and the
    ''' requested node number in its last byte. It succeeds only on a 24-byte reply that starts with
    ''' "FINS" and carries 1 in bytes 8-11. CByte throws for a node number outside 0-255, and the
    ''' Catch turns that into InitialCommandSendErr.
    ''' </summary>
    Public Function InitialCommand(intNodeNumber As Integer) As Integer
        ':Connect() 後，送信
        Dim sendData(19) As Byte
        Dim ExpectedFrameLength As Integer
        Try

            sendData(0) = &H46 '"F"
            sendData(1) = &H49 '"I"
            sendData(2) = &H4E '"N"
            sendData(3) = &H53 '"S"
            sendData(4) = &H0
            sendData(5) = &H0
            sendData(6) = &H0
            sendData(7) = &HC
            sendData(8) = &H0
            sendData(9) = &H0
            sendData(10) = &H0
            sendData(11) = &H0
            sendData(12) = &H0
            sendData(13) = &H0
            sendData(14) = &H0
            sendData(15) = &H0
            sendData(16) = &H0
            sendData(17) = &H0
            sendData(18) = &H0
            sendData(19) = CByte(intNodeNumber)

            conn.Send(sendData)

            Dim RecvData As Byte()
            ExpectedFrameLength = &H18
            ReDim RecvData(-1)
            Dim intRet As Integer = conn.RecvBinary(RecvData, &H4, &H4, 0)
            If intRet <> 0 Then
                err = conn.GetError()
                Return -1
            End If
            If RecvData.GetLength(0) <> ExpectedFrameLength Then
                err = "RecvLengthError"
                Return -1
            End If
            If RecvData(0) <> &H46 Or RecvData(1) <> &H49 Or RecvData(2) <> &H4E Or RecvData(3) <> &H53 Then
                err = "HeaderError"
                Return -1
            End If
            If RecvData(8) <> &H0 Or RecvData(9) <> &H0 Or RecvData(10) <> &H0 Or RecvData(11) <> &H1 Then
                err = "ResultCodeError"
                Return -1
            End If
            ' The peer's node assignment replaces the defaults. From here on MakeHeader puts the
            ' server's number at byte 20 and the client's at byte 23.
            ClientNodeNo = RecvData(19)
            ServerNodeNo = RecvData(23)
            Return 0
        Catch
            err = "InitialCommandSendErr"
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 when the socket cannot open. Otherwise it returns the handshake result, so a 0
    ''' means both the socket and the node exchange succeeded.
    ''' </summary>
    Public Overrides Function Connect() As Integer
        Dim ret As Integer = conn.Connect(IpAddress, Port)
        If ret = -1 Then
            err = "PLCとの接続に失敗しました"
        Else
            ' Sends ClientNodeNo, which is 0 on the first connect. A failed handshake fails the
            ' connect and closes the socket, so no frame goes out with the default node numbers.
            ret = InitialCommand(ClientNodeNo)
            If ret <> 0 Then conn.Close()
        End If
        Return ret
    End Function

    Public Overrides Function Disconnect() As Integer
        Return conn.Close()
    End Function
    ''' <summary>
    ''' ExpectedFrameLength counts the bytes after the 8-byte prefix, and SendData is sized to that
    ''' plus 8. A read uses 26, covering indices 8-33; a write adds one byte per bit or two per
    ''' word. For example, a 3-word write gives 26 + 6 = 32, a 40-byte array ending at index 39. It
    ''' returns -1 only for a nonzero count with an unknown type, and then SendData is left
    ''' untouched.
    ''' </summary>
    Private Function MakeHeader(BitOrWord As String, WriteCount As Integer, ByRef SendData As Byte()) As Integer
        Dim ExpectedFrameLength As Integer
        If WriteCount = 0 Then
            ExpectedFrameLength = 26
        Else
            If BitOrWord.Equals("BIT") Then
                ExpectedFrameLength = 26 + WriteCount
            ElseIf BitOrWord.Equals("WORD") Then
                ExpectedFrameLength = 26 + WriteCount * 2
            Else
                err = "UnknownDeviceType"
                Return -1
            End If
        End If
        ReDim SendData((ExpectedFrameLength + 8) - 1)

        SendData(0) = &H46 '"F"
        SendData(1) = &H49 '"I"
        SendData(2) = &H4E '"N"
        SendData(3) = &H53 '"S"
        ' Pads with zeros so the four slices below always exist. For example, 32 gives
        ' "0000000020", and slices at positions 3, 5 and 7 plus the last two give the big-endian
        ' bytes 00 00 00 20. Each "&h.." string becomes a Byte through Visual Basic's implicit
        ' string conversion.
        Dim HexExpectedFrameLength As String = "00000000" & Hex(ExpectedFrameLength)
        SendData(4) = "&h" & Mid(HexExpectedFrameLength, HexExpectedFrameLength.Length - 7, 2)
        SendData(5) = "&h" & Mid(HexExpectedFrameLength, HexExpectedFrameLength.Length - 5, 2)
        SendData(6) = "&h" & Mid(HexExpectedFrameLength, HexExpectedFrameLength.Length - 3, 2)
        SendData(7) = "&h" & Right(HexExpectedFrameLength, 2)
        SendData(8) = &H0
        SendData(9) = &H0
        SendData(10) = &H0
        ' Command 2 in bytes 8-11 marks a data frame, where the handshake used 0; bytes 12-15 stay
        ' zero.
        SendData(11) = &H2
        SendData(12) = &H0
        SendData(13) = &H0
        SendData(14) = &H0
        SendData(15) = &H0
        SendData(16) = ICF
        SendData(17) = RSV
        SendData(18) = GCT
        SendData(19) = DNA
        SendData(20) = Convert.ToByte(ServerNodeNo)
        SendData(21) = DA2
        SendData(22) = SNA
        SendData(23) = Convert.ToByte(ClientNodeNo)
        SendData(24) = SA2
        SendData(25) = SID
        Return 0
    End Function

    ''' <summary>
    ''' Reads DeviceCount consecutive bits, one reply byte per bit, into RecvDataRet, which is
    ''' reallocated to exactly DeviceCount elements. A count of 0 yields an empty array.
    ''' </summary>
    Public Overrides Function ReadBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer
        Try
            Dim ExpectedFrameLength, headerRet, ReadByteCount As Integer
            Dim HexStartDevice As String
            Dim SendData(-1) As Byte
            ' With a count of 0, MakeHeader never reaches its type test, so this call always
            ' returns 0 and yields a 34-byte frame.
            headerRet = MakeHeader("BIT", 0, SendData)
            ReadByteCount = 1
            ReDim RecvDataRet(DeviceCount - 1)
            ' Bytes 26-27 carry 01 01 in reads, against 01 02 in writes. Byte 28 is chosen by
            ' DeviceName, and any other name leaves it at 0.
            SendData(26) = &H1
            SendData(27) = &H1
            If DeviceName.Equals("RR") Then
                SendData(28) = &H30
            ElseIf DeviceName.Equals("WR") Then
                SendData(28) = &H31
            ElseIf DeviceName.Equals("DM") Then
                SendData(28) = &H2
            End If
            ' Keeps the last four hex digits, high byte first. StartDevice 100 gives "000064", so
            ' bytes 29-30 are 00 64, and values above &HFFFF lose their upper part. StartBitNo 5
            ' gives "005", so byte 31 is 05.
            HexStartDevice = "0000" & Hex(StartDevice)
            SendData(29) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(30) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)
            SendData(31) = "&h" & Mid("00" & Hex(StartBitNo), ("00" & Hex(StartBitNo)).Length - 1, 2)
            HexStartDevice = "0000" & Hex(DeviceCount)
            SendData(32) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(33) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)


            conn.Send(SendData)
            ' The reply is 30 header bytes plus one byte per bit requested, so 8 bits give 38.
            ExpectedFrameLength = 30 + DeviceCount * ReadByteCount
            Dim RecvData As Byte()
            ReDim RecvData(-1)
            Dim intRet As Integer = conn.RecvBinary(RecvData, &H4, &H4, 0)
            If intRet <> 0 Then
                err = conn.GetError()
                Return -1
            End If
            ' A refused read comes back as the 30-byte header alone, told apart below by its end code.
            If RecvData.GetLength(0) <> ExpectedFrameLength And Not (RecvData.GetLength(0) = 30 AndAlso (RecvData(28) <> &H0 Or RecvData(29) <> &H0)) Then
                err = "RecvLengthError"
                Return -1
            End If
            If RecvData(0) <> &H46 Or RecvData(1) <> &H49 Or RecvData(2) <> &H4E Or RecvData(3) <> &H53 Then
                err = "HeaderError"
                Return -1
            End If
            If RecvData(28) <> &H0 Or RecvData(29) <> &H0 Then
                err = "ResultCodeError"
                Return -1
            End If
            ' The inner loop runs once because ReadByteCount is 1. Each element therefore gets the
            ' single byte at 30 + i.
            For i = 0 To DeviceCount - 1
                RecvDataRet(i) = 0
                For n = 0 To ReadByteCount - 1
                    RecvDataRet(i) += Convert.ToUInt16(RecvData(30 + i * ReadByteCount + n))
                Next
            Next
            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads DeviceCount 16-bit words into RecvDataRet, sized to exactly DeviceCount. The reply is
    ''' checked the same way as in ReadBits.
    ''' </summary>
    Public Overrides Function ReadWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer

        Try
            Dim ExpectedFrameLength, headerRet, ReadByteCount As Integer
            Dim HexStartDevice As String
            Dim SendData(-1) As Byte
            headerRet = MakeHeader("WORD", 0, SendData)
            ReadByteCount = 2
            ReDim RecvDataRet(DeviceCount - 1)
            SendData(26) = &H1
            SendData(27) = &H1
            If DeviceName.Equals("RR") Then
                SendData(28) = &HB0
            ElseIf DeviceName.Equals("WR") Then
                SendData(28) = &HB1
            ElseIf DeviceName.Equals("DM") Then
                SendData(28) = &H82
            End If
            HexStartDevice = "0000" & Hex(StartDevice)
            SendData(29) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(30) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)
            ' Word access has no bit position, so byte 31 is 0.
            SendData(31) = &H0
            HexStartDevice = "0000" & Hex(DeviceCount)
            SendData(32) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(33) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)


            conn.Send(SendData)
            ' Each word takes two reply bytes after the 30-byte header, so 10 words give 50.
            ExpectedFrameLength = 30 + DeviceCount * ReadByteCount
            Dim RecvData As Byte()
            ReDim RecvData(-1)
            Dim intRet As Integer = conn.RecvBinary(RecvData, &H4, &H4, 0)
            If intRet <> 0 Then
                err = conn.GetError()
                Return -1
            End If
            ' A refused read comes back as the 30-byte header alone, told apart below by its end code.
            If RecvData.GetLength(0) <> ExpectedFrameLength And Not (RecvData.GetLength(0) = 30 AndAlso (RecvData(28) <> &H0 Or RecvData(29) <> &H0)) Then
                err = "RecvLengthError"
                Return -1
            End If
            If RecvData(0) <> &H46 Or RecvData(1) <> &H49 Or RecvData(2) <> &H4E Or RecvData(3) <> &H53 Then
                err = "HeaderError"
                Return -1
            End If
            If RecvData(28) <> &H0 Or RecvData(29) <> &H0 Then
                err = "ResultCodeError"
                Return -1
            End If
            For i = 0 To DeviceCount - 1
                RecvDataRet(i) = 0
                For n = 0 To ReadByteCount - 1
                    ' Rebuilds each word high byte first. Bytes 12 34 give &H12 * 256 + &H34 =
                    ' 4660. The ^ operator yields a Double, which Convert.ToUInt16 narrows back.
                    RecvDataRet(i) = Convert.ToUInt16(RecvDataRet(i) + RecvData(30 + i * ReadByteCount + n) * 256 ^ (ReadByteCount - 1 - n))
                Next
            Next
            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Writes one bit; intData becomes the single value byte at index 34.
    ''' </summary>
    Public Overrides Function WriteBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, intData As Integer) As Integer
        Try
            Dim ExpectedFrameLength, headerRet, WriteByteCount As Integer
            Dim HexStartDevice As String
            Dim SendData(-1) As Byte
            headerRet = MakeHeader("BIT", 1, SendData)
            WriteByteCount = 1
            SendData(26) = &H1
            SendData(27) = &H2
            If DeviceName.Equals("RR") Then
                SendData(28) = &H30
            ElseIf DeviceName.Equals("WR") Then
                SendData(28) = &H31
            ElseIf DeviceName.Equals("DM") Then
                SendData(28) = &H2
            End If
            HexStartDevice = "0000" & Hex(StartDevice)
            SendData(29) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(30) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)
            SendData(31) = "&h" & Mid("00" & Hex(StartBitNo), ("00" & Hex(StartBitNo)).Length - 1, 2)
            SendData(32) = &H0
            ' The count is fixed at 1. CByte throws for intData outside 0-255, and the Catch
            ' reports that as the exception message.
            SendData(33) = &H1
            SendData(34) = CByte(intData)

            conn.Send(SendData)

            ' A write reply carries no data, so success and refusal are both 30 bytes, and only
            ' the end code in bytes 28-29 tells them apart.
            ExpectedFrameLength = 30
            Dim RecvData As Byte()
            ReDim RecvData(-1)
            Dim intRet As Integer = conn.RecvBinary(RecvData, &H4, &H4, 0)
            If intRet <> 0 Then
                err = conn.GetError()
                Return -1
            End If
            If RecvData.GetLength(0) <> ExpectedFrameLength Then
                err = "RecvLengthError"
                Return -1
            End If
            If RecvData(0) <> &H46 Or RecvData(1) <> &H49 Or RecvData(2) <> &H4E Or RecvData(3) <> &H53 Then
                err = "HeaderError"
                Return -1
            End If
            If RecvData(28) <> &H0 Or RecvData(29) <> &H0 Then
                err = "ResultCodeError"
                Return -1
            End If


            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Writes DeviceCount words from UInt16Data in one frame. If UInt16Data holds fewer than
    ''' DeviceCount values, the indexing throws, and the Catch reports it.
    ''' </summary>
    Public Overrides Function WriteWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, UInt16Data() As UInt16) As Integer
        Try
            Dim ExpectedFrameLength, headerRet, WriteByteCount As Integer
            Dim HexStartDevice As String
            Dim SendData(-1) As Byte
            ' "WORD" is always accepted, so this call cannot fail. A DeviceCount of 0 gives 26,
            ' the same 34-byte frame a read uses, and the data loop then does nothing.
            headerRet = MakeHeader("WORD", DeviceCount, SendData)

            WriteByteCount = 1
            SendData(26) = &H1
            SendData(27) = &H2
            If DeviceName.Equals("RR") Then
                SendData(28) = &HB0
            ElseIf DeviceName.Equals("WR") Then
                SendData(28) = &HB1
            ElseIf DeviceName.Equals("DM") Then
                SendData(28) = &H82
            End If
            HexStartDevice = "0000" & Hex(StartDevice)
            SendData(29) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(30) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)
            SendData(31) = &H0
            HexStartDevice = "0000" & Hex(DeviceCount)
            SendData(32) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 3, 2)
            SendData(33) = "&h" & Mid(HexStartDevice, HexStartDevice.Length - 1, 2)

            ' Places each word high byte first from index 34: i = 1 fills 34-35 and i = 3 fills
            ' 38-39. For example, 4660 becomes &H12 then &H34.
            For i = 1 To DeviceCount
                SendData(33 + i * 2 - 1) = Convert.ToByte(UInt16Data(i - 1) \ 256)
                SendData(33 + i * 2) = Convert.ToByte(UInt16Data(i - 1) Mod 256)
            Next
            conn.Send(SendData)

            ' The reply is header only, as in WriteBits.
            ExpectedFrameLength = 30
            Dim RecvData As Byte()
            ReDim RecvData(-1)
            Dim intRet As Integer = conn.RecvBinary(RecvData, &H4, &H4, 0)
            If intRet <> 0 Then
                err = conn.GetError()
                Return -1
            End If
            If RecvData.GetLength(0) <> ExpectedFrameLength Then
                err = "RecvLengthError"
                Return -1
            End If
            If RecvData(0) <> &H46 Or RecvData(1) <> &H49 Or RecvData(2) <> &H4E Or RecvData(3) <> &H53 Then
                err = "HeaderError"
                Return -1
            End If
            If RecvData(28) <> &H0 Or RecvData(29) <> &H0 Then
                err = "ResultCodeError"
                Return -1
            End If

            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
End Class
