Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PlcStandIn

Public Class FinsTcpTests
    Inherits StandInFixture

    Public Sub New()
        ' Plc.Port is the port that FinsServer(0) took, so each test talks to its own server.
        Conn = MakeProtocol("FinsTcp", IPAddress.Parse("127.0.0.1"), Plc.Port)
    End Sub

    <Fact>
    Public Sub WordsAndBitsWrittenAreReadBack()
        Assert.Equal(0, Conn.Connect())
        Dim Words As UInt16() = Nothing
        Assert.Equal(0, Conn.WriteWords("DM", 100, 3, {1US, &H1234US, &HFFFFUS}))
        Assert.Equal(0, Conn.ReadWords("DM", 100, 3, Words))
        Assert.Equal({1US, &H1234US, &HFFFFUS}, Words)

        Dim Bits As UInt16() = Nothing
        ' FinsServer keeps bits inside words, so writing RR 5 bit 3 makes bits 2 and 3 read {0,
        ' 1}, and word 5 read 1 << 3 = &H8.
        Assert.Equal(0, Conn.WriteBits("RR", 5, 3, 1))
        Assert.Equal(0, Conn.ReadBits("RR", 5, 2, 2, Bits))
        Assert.Equal({0US, 1US}, Bits)
        Assert.Equal(0, Conn.ReadWords("RR", 5, 1, Words))
        Assert.Equal({&H8US}, Words)

        ' &H8000 sets only bit 15 of WR 10, so reading bits 14 and 15 gives {0, 1}; this is the
        ' opposite direction from the RR check, word written and bits read.
        Assert.Equal(0, Conn.WriteWords("WR", 10, 1, {&H8000US}))
        Assert.Equal(0, Conn.ReadBits("WR", 10, 14, 2, Bits))
        Assert.Equal({0US, 1US}, Bits)
    End Sub

    <Fact>
    Public Sub FailuresAreToldInTheWordsThatDataAcquisitionReads()
        ' FreeTcpPort stops its listener before returning, so nothing listens on that port and
        ' Connect must fail with a message.
        Dim Nowhere As Protocol = MakeProtocol("FinsTcp", IPAddress.Loopback, FreeTcpPort())
        Assert.Equal(-1, Nowhere.Connect())
        Assert.NotEmpty(Nowhere.GetError())

        ' A peer that takes the connection but never answers the node handshake.
        Dim Mute As New TcpListener(IPAddress.Loopback, 0)
        Mute.Start()
        ' The peer accepts and closes at once, so the connection opens but the node address
        ' request gets no reply.
        Dim Closing = Task.Run(Sub() Mute.AcceptTcpClient().Close())
        Dim Unanswered As Protocol = MakeProtocol("FinsTcp", IPAddress.Loopback, DirectCast(Mute.LocalEndpoint, IPEndPoint).Port)
        Assert.Equal(-1, Unanswered.Connect())
        Closing.Wait()
        Mute.Stop()

        Dim Words As UInt16() = Nothing
        Assert.Equal(0, Conn.Connect())
        ' FinsServer holds no area for an unknown name and answers with end code 1101; the error
        ' must be ResultCodeError, not a length error.
        Assert.Equal(-1, Conn.ReadWords("XX", 0, 1, Words))
        Assert.Equal("ResultCodeError", Conn.GetError())
        Assert.Equal(-1, Conn.WriteWords("XX", 0, 1, {1US}))
        Assert.Equal("ResultCodeError", Conn.GetError())

        ' Once Stop closes the server's sockets, the failure may show as a timeout, a receive
        ' error or a short reply, so any of the three is accepted.
        Plc.Stop()
        Assert.Equal(-1, Conn.ReadWords("DM", 0, 1, Words))
        Assert.Contains(Conn.GetError(), {"TIMEOUT", "RecvErr", "RecvLengthError"})
    End Sub

    <Fact>
    Public Sub TcpClientSyncReadsAFrameThatArrivesInPieces()
        ' "FINS", the length 6 in four bytes, then six bytes of data: 14 bytes in all.
        Dim Frame As Byte() = {&H46, &H49, &H4E, &H53, 0, 0, 0, 6, 1, 2, 3, 4, 5, 6}
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Peer = Task.Run(Sub()
                                Using Client = Listener.AcceptTcpClient()
                                    ' The pieces are 6, 4 and 4 bytes; the first ends inside the
                                    ' length field and the second inside the data. The 200 ms
                                    ' pauses make them arrive apart.
                                    For Each Piece In {Frame.Take(6), Frame.Skip(6).Take(4), Frame.Skip(10)}
                                        Client.GetStream().Write(Piece.ToArray(), 0, Piece.Count())
                                        Threading.Thread.Sleep(200)
                                    Next
                                End Using
                            End Sub)
        Dim Tcp As New TcpClientSync()
        Assert.Equal(0, Tcp.Connect(IPAddress.Loopback, DirectCast(Listener.LocalEndpoint, IPEndPoint).Port))
        Dim Received As Byte() = Nothing
        Assert.Equal(0, Tcp.RecvBinary(Received, 4, 4, 0))
        ' All 14 bytes must come back as one array, so the receive has to join the three pieces.
        Assert.Equal(Frame, Received)
        Tcp.Close()
        Peer.Wait()
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub TcpClientSyncSendsAndReceivesTextLines()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Peer = Task.Run(Sub()
                                Using Client = Listener.AcceptTcpClient(), Reader As New StreamReader(Client.GetStream()), Writer As New StreamWriter(Client.GetStream())
                                    ' The peer answers one line with its request plus " back".
                                    Writer.WriteLine(Reader.ReadLine() & " back")
                                    Writer.Flush()
                                End Using
                            End Sub)
        Dim Tcp As New TcpClientSync()
        ' The host name overload of Connect is used here, where the other tests pass an IPAddress.
        Assert.Equal(0, Tcp.Connect("localhost", DirectCast(Listener.LocalEndpoint, IPEndPoint).Port))
        Assert.Equal(0, Tcp.Send("RD 100"))
        Dim Line As String = Nothing
        Assert.Equal(0, Tcp.RecvAscii(Line))
        ' WriteLine ends the line with a newline, but the expected text has none, so RecvAscii
        ' returns the line without it.
        Assert.Equal("RD 100 back", Line)
        Tcp.Close()
        Peer.Wait()
        Listener.Stop()
    End Sub
End Class
