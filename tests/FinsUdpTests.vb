Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports PlcStandIn

Public Class FinsUdpTests
    Inherits StandInFixture

    Public Sub New()
        ' FinsUdp is made with the server's port as DestPort, a free RecvPort, client node 2 and
        ' server node 1, the same number as FinsServer.ServerNode.
        Conn = MakeProtocol("FinsUdp", IPAddress.Parse("127.0.0.1"), Plc.Port, FreeUdpPort(), 2, 1)
    End Sub

    <Fact>
    Public Sub WordsAndBitsWrittenAreReadBack()
        Assert.Equal(0, Conn.Connect())
        Dim Words As UInt16() = Nothing
        Assert.Equal(0, Conn.WriteWords("DM", 200, 3, {7US, &HABCDUS, 0US}))
        Assert.Equal(0, Conn.ReadWords("DM", 200, 3, Words))
        Assert.Equal({7US, &HABCDUS, 0US}, Words)

        Dim Bits As UInt16() = Nothing
        ' Bit 15 of WR 10 alone is &H8000 when read as a word.
        Assert.Equal(0, Conn.WriteBits("WR", 10, 15, 1))
        Assert.Equal(0, Conn.ReadBits("WR", 10, 14, 2, Bits))
        Assert.Equal({0US, 1US}, Bits)
        Assert.Equal(0, Conn.ReadWords("WR", 10, 1, Words))
        Assert.Equal({&H8000US}, Words)
    End Sub

    <Fact>
    Public Sub FailuresAreToldInTheWordsThatDataAcquisitionReads()
        Dim Words As UInt16() = Nothing
        Assert.Equal(0, Conn.Connect())
        ' "XX" gives area code 0, so FinsServer replies with only 14 bytes and end code 1101.
        ' Exchange lets the short length through because the end code is not 0000, then reports
        ' ResultCodeError.
        Assert.Equal(-1, Conn.ReadWords("XX", 0, 1, Words))
        Assert.Equal("ResultCodeError", Conn.GetError())

        Plc.Stop()
        Assert.Equal(-1, Conn.ReadWords("DM", 0, 1, Words))
        Assert.Contains(Conn.GetError(), {"TIMEOUT", "RecvErr", "RecvLengthError"})
    End Sub

    <Fact>
    Public Sub UdpTermSyncSendsAndReceivesText()
        Using Peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' Messages go to Peer's port, and Peer replies to whatever endpoint the request came
            ' from.
            Dim Udp As New UdpTermSync(IPAddress.Loopback, DirectCast(Peer.Client.LocalEndPoint, IPEndPoint).Port, FreeUdpPort())
            Assert.Equal(0, Udp.Connect())
            Assert.Equal(0, Udp.Send("RD 100"))
            Dim Sender As New IPEndPoint(IPAddress.Any, 0)
            Dim Request As Byte() = Peer.Receive(Sender)
            ' The reply is the request text with " back" added.
            Dim Reply As Byte() = Encoding.ASCII.GetBytes(Encoding.ASCII.GetString(Request) & " back")
            Peer.Send(Reply, Reply.Length, Sender)
            Dim Text As String = Nothing
            Assert.Equal(0, Udp.RecvAscii(Text))
            Assert.Equal("RD 100 back", Text)
            Udp.Close()
        End Using
    End Sub
End Class
