Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.VisualBasic

Public Class UdpTermSync

    Private err As String = ""
    ''' <summary>
    ''' Connect creates this client, and every send, receive and Close uses it.
    ''' </summary>
    Private Session As UdpClient
    Private SessionThread As Thread

    Private ReceivePort As Integer
    Private SendIPAddress As IPAddress
    Private SendPort As Integer
    ''' <summary>
    ''' Built in the constructor; Receive takes it by reference and overwrites it with the sender of
    ''' each datagram.
    ''' </summary>
    Private IPEP As IPEndPoint

    Private Shared Resource1 As New Object

    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Sub New(ByVal SendIPAddress As IPAddress, ByVal SendPort As Integer, ByVal ReceivePort As Integer)
        Me.ReceivePort = ReceivePort
        IPEP = New IPEndPoint(SendIPAddress, SendPort)
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Function GetError() As String
        ' Returns the last error and clears it, so each error is read only once.
        Dim e As String = err
        err = ""
        Return e
    End Function


    Public Function Connect() As Integer

        Try
            ' Binds to local port ReceivePort; each receive waits up to 5000 ms before throwing a
            ' TimedOut SocketException.
            Session = New UdpClient(ReceivePort)
            Session.Client.ReceiveTimeout = 5000
            ' Connecting a UDP socket sets the default destination for Send and makes the socket
            ' accept datagrams only from that endpoint.
            Session.Connect(IPEP)
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function

    Public Function Send(ByVal SendData As String) As Integer

        Try
            ' ASCII encoding turns each non-ASCII character into '?'; no line terminator is added,
            ' and each call sends one datagram.
            Dim SendDataByte As Byte() = Encoding.ASCII.GetBytes(SendData)
            Session.Send(SendDataByte, SendDataByte.Length)
            Return 0
        Catch ex As IOException
            err = "IOException"
            Return -1
        Catch ex As Exception
            err = "Exception"
            Return -1
        End Try

    End Function

    Public Function Send(ByVal SendData As Byte()) As Integer

        Try
            ' Sends the whole array as a single datagram.
            Session.Send(SendData, SendData.GetLength(0))
            Return 0
        Catch ex As IOException
            err = "IOException"
            Return -1
        Catch ex As Exception
            err = "Exception"
            Return -1
        End Try

    End Function

    Public Function RecvAscii(ByRef RecvData As String) As Integer

        Try
            ' Blocks until one whole datagram arrives or the 5000 ms timeout passes.
            Dim RecvDataByte As Byte() = Session.Receive(IPEP)
            RecvData = Encoding.ASCII.GetString(RecvDataByte)
            Return 0
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
            err = "TIMEOUT"
            Return -1
        Catch ex As Exception
            err = "RecvErr"
            Return -1
        End Try

    End Function

    Public Function RecvBinary(ByRef RecvDataRet As Byte()) As Integer

        Try
            Dim RecvData As Byte() = Session.Receive(IPEP)
            ' Replaces the caller's array with a new one sized to the datagram, so an empty
            ' datagram yields a zero-length array.
            ReDim RecvDataRet(0 To RecvData.GetLength(0) - 1)
            Array.Copy(RecvData, RecvDataRet, RecvDataRet.GetLength(0))

            Return 0
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
            err = "TIMEOUT"
            Return -1
        Catch ex As Exception
            err = "RecvErr"
            Return -1
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Function Close() As Integer

        Try
            ' Returns -1 if Connect was never called, since Session is then Nothing.
            Session.Close()
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function

End Class
