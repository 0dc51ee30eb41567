' PLC stand-in: a device, not rebuilt. A plain FINS server on 127.0.0.1 that keeps word memory for
' the CIO, WR and DM areas and answers memory area read (01 01) and write (01 02), over FINS/TCP
' (with its node address request) and over FINS/UDP on the same port number, so that FinsTcp and
' FinsUdp have a PLC to talk to. Start: dotnet run --project stubs/PlcStandIn.vbproj -- [port]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class FinsServer
    Public Const ServerNode As Byte = 1
    ''' <summary>
    ''' Word memory per word area code. A bit area code reads and writes the bits of the word area
    ''' it names in BitAreas, so a bit written is seen in the word and the other way round.
    ''' </summary>
    Private ReadOnly Words As New Dictionary(Of Byte, UInt16()) From {{&HB0, New UInt16(65535) {}}, {&HB1, New UInt16(65535) {}}, {&H82, New UInt16(65535) {}}}
    Private Shared ReadOnly BitAreas As New Dictionary(Of Byte, Byte) From {{&H30, &HB0}, {&H31, &HB1}, {&H2, &H82}}
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Udp As UdpClient
    Private ReadOnly Clients As New List(Of TcpClient)
    Private NextClientNode As Integer = ServerNode
    Private Stopped As Boolean
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' Port 0 takes a free port; Port then holds the one in use by both TCP and UDP.
    ''' </summary>
    Public Sub New(Port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, Me.Port))
        StartThread(AddressOf AcceptLoop)
        StartThread(AddressOf UdpLoop)
    End Sub

    Private Shared Sub StartThread(Task As ThreadStart)
        Dim t As New Thread(Task)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Closes the listener, the UDP socket and every open TCP connection.
    ''' </summary>
    Public Sub [Stop]()
        Stopped = True
        Listener.Stop()
        Udp.Close()
        SyncLock Clients
            For Each Client In Clients : Client.Close() : Next
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                SyncLock Clients : Clients.Add(Client) : End SyncLock
                StartThread(Sub() Serve(Client))
            Loop
        Catch ex As Exception When Stopped
        End Try
    End Sub

    ''' <summary>
    ''' One FINS/TCP connection: "FINS", the length of what follows, the command, the error code
    ''' and the data. Command 0 asks for node addresses, command 2 carries a FINS frame.
    ''' </summary>
    Private Sub Serve(Client As TcpClient)
        Dim Stream As NetworkStream = Client.GetStream()
        Try
            Do
                Dim Head As Byte() = ReadExactly(Stream, 8)
                If Head Is Nothing Then Exit Do
                Dim Body As Byte() = ReadExactly(Stream, (CInt(Head(4)) << 24) Or (CInt(Head(5)) << 16) Or Word16(Head, 6))
                If Body Is Nothing Then Exit Do
                Dim Reply As Byte()
                If Body(3) = 0 Then
                    ' The client asks for its node number in byte 19 of the frame; 0 lets the
                    ' server choose one.
                    Dim ClientNode As Byte = Body(11)
                    If ClientNode = 0 Then ClientNode = CByte(2 + (Interlocked.Increment(NextClientNode) - 2) Mod 253)
                    Reply = TcpFrame(1, {0, 0, 0, ClientNode, 0, 0, 0, ServerNode})
                ElseIf Body(3) = 2 Then
                    Reply = TcpFrame(2, Answer(Body.Skip(8).ToArray()))
                Else
                    Exit Do
                End If
                Stream.Write(Reply, 0, Reply.Length)
            Loop
        Catch ex As Exception
            ' The connection was closed, by the client or by Stop, or sent a frame too short.
        Finally
            Client.Close()
        End Try
    End Sub

    Private Shared Function ReadExactly(Stream As Stream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim n As Integer = Stream.Read(Buffer, Done, Count - Done)
            If n = 0 Then Return Nothing
            Done += n
        End While
        Return Buffer
    End Function

    ''' <summary>
    ''' Two bytes, high byte first, as one number.
    ''' </summary>
    Private Shared Function Word16(Bytes As Byte(), Index As Integer) As Integer
        Return CInt(Bytes(Index)) * 256 + Bytes(Index + 1)
    End Function

    Private Shared Function TcpFrame(Command As Byte, Data As Byte()) As Byte()
        Dim Length As Integer = 8 + Data.Length
        Dim Head As Byte() = {&H46, &H49, &H4E, &H53, CByte(Length >> 24), CByte((Length >> 16) And &HFF), CByte((Length >> 8) And &HFF), CByte(Length And &HFF), 0, 0, 0, Command, 0, 0, 0, 0}
        Return Head.Concat(Data).ToArray()
    End Function

    ''' <summary>
    ''' FINS/UDP: each datagram is a FINS frame, answered to its sender.
    ''' </summary>
    Private Sub UdpLoop()
        Do
            Try
                Dim Sender As New IPEndPoint(IPAddress.Any, 0)
                Dim Request As Byte() = Udp.Receive(Sender)
                Dim Reply As Byte() = Answer(Request)
                Udp.Send(Reply, Reply.Length, Sender)
            Catch ex As Exception When Stopped
                Exit Do
            Catch ex As Exception
                ' A datagram too short to answer is dropped.
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Answers one FINS frame (10-byte header, command code, area, address, bit, count, data) with
    ''' the response header, the command code, the end code and, for a read, the data: one byte a
    ''' bit or two bytes a word, high byte first.
    ''' </summary>
    Public Function Answer(Request As Byte()) As Byte()
        Dim Code As Integer = Word16(Request, 10)
        Dim Area As Byte = Request(12)
        Dim IsBit As Boolean = BitAreas.ContainsKey(Area)
        Dim First As Integer = Word16(Request, 13)
        If IsBit Then First = First * 16 + Request(15)
        Dim Count As Integer = Word16(Request, 16)
        Dim Memory As UInt16() = Nothing
        Dim EndCode As Integer = 0
        Dim Data As New List(Of Byte)
        If Code <> &H101 And Code <> &H102 Then
            EndCode = &H401         ' command not supported
        ElseIf Not Words.TryGetValue(If(IsBit, BitAreas(Area), Area), Memory) Then
            EndCode = &H1101        ' no such area
        ElseIf First + Count > Memory.Length * If(IsBit, 16, 1) Then
            EndCode = &H1103        ' address out of range
        ElseIf Code = &H102 And Request.Length < 18 + Count * If(IsBit, 1, 2) Then
            EndCode = &H1001        ' command too short for its count
        Else
            SyncLock Memory
                For i As Integer = 0 To Count - 1
                    If IsBit Then
                        Dim Word As Integer = (First + i) \ 16
                        Dim Mask As Integer = 1 << ((First + i) Mod 16)
                        If Code = &H101 Then
                            Data.Add(If((Memory(Word) And Mask) = 0, CByte(0), CByte(1)))
                        ElseIf Request(18 + i) = 0 Then
                            Memory(Word) = CUShort(Memory(Word) And Not Mask)
                        Else
                            Memory(Word) = CUShort(Memory(Word) Or Mask)
                        End If
                    ElseIf Code = &H101 Then
                        Data.Add(CByte(Memory(First + i) >> 8))
                        Data.Add(CByte(Memory(First + i) And &HFF))
                    Else
                        Memory(First + i) = CUShort(Word16(Request, 18 + 2 * i))
                    End If
                Next
            End SyncLock
        End If
        ' Response: ICF with the response bit, destination and source swapped, the same SID.
        Dim Reply As New List(Of Byte) From {&HC0, 0, Request(2), Request(6), Request(7), Request(8), Request(3), Request(4), Request(5), Request(9), Request(10), Request(11), CByte(EndCode >> 8), CByte(EndCode And &HFF)}
        Reply.AddRange(Data)
        Return Reply.ToArray()
    End Function
End Class
