Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class TcpClientSync

    ''' <summary>
    ''' Last error text; GetError hands it back and resets it to empty, so each error is reported
    ''' once.
    ''' </summary>
    Private err As String = ""
    Private IpAddress As IPAddress
    Private Port As Integer

    Dim tcp As TcpClient
    Dim ns As NetworkStream
    Dim sr As StreamReader
    Dim sw As StreamWriter

    Private Shared Resource1 As New Object

    Public Sub New()
    End Sub

    Public Function GetError() As String
        Dim e As String = err
        err = ""
        Return e
    End Function

    Public Function Connect(ByVal IpAddress As IPAddress, ByVal Port As Integer) As Integer

        Try
            Me.IpAddress = IpAddress
            Me.Port = Port
            tcp = New TcpClient
            ' Stream reads that wait over 3000 ms throw an IOException wrapping a TimedOut
            ' SocketException, which the Recv methods report as TIMEOUT.
            tcp.ReceiveTimeout = 3000
            tcp.Connect(IpAddress, Port)
            ns = tcp.GetStream
            sr = New StreamReader(ns)
            sw = New StreamWriter(ns)
            Return 0
        Catch ex As Exception
            err = ex.Message
            ' Releases the half-built client so that a failed connect leaves no socket open.
            If tcp IsNot Nothing Then tcp.Close()
            Return -1
        End Try

    End Function

    Public Function Connect(ByVal HostName As String, ByVal Port As Integer) As Integer

        Try
            ' This overload resolves the host name, sets no receive timeout and does not record
            ' the address or port.
            tcp = New TcpClient(HostName, Port)
            ns = tcp.GetStream
            sr = New StreamReader(ns)
            sw = New StreamWriter(ns)
            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try

    End Function

    Public Function Send(ByVal SendData As String) As Integer

        Try
            ' WriteLine appends the writer's newline, and Flush pushes the buffered text onto the
            ' socket at once.
            sw.WriteLine(SendData)
            sw.Flush()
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
            ' Raw bytes go straight to the network stream, bypassing the text writer.
            ns.Write(SendData, 0, SendData.GetLength(0))
            ns.Flush()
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
            ' Returns the next line without its terminator; at end of stream ReadLine yields
            ' Nothing and the result is still 0.
            RecvData = sr.ReadLine
            Return 0
        Catch ex As IOException When TypeOf ex.InnerException Is SocketException AndAlso CType(ex.InnerException, SocketException).SocketErrorCode = SocketError.TimedOut
            err = "TIMEOUT"
            Return -1
        Catch ex As Exception
            err = "RecvErr"
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Reads one frame whose header is CountStartIndex bytes followed by a CountBytes-long payload
    ''' length, then replaces RecvDataRet with a new array holding the header and payload.
    ''' </summary>
    Public Function RecvBinary(ByRef RecvDataRet As Byte(), ByVal CountStartIndex As Integer, ByVal CountBytes As Integer, ByVal CountOrder As Integer) As Integer ' CountOrder = 1 => low-high, = 2 => high-low
        Dim i As Integer
        Dim k As Integer
        Dim RecvDataLen As Integer
        Dim RecvData As Byte() = New Byte(CountStartIndex + CountBytes - 1) {}

        RecvDataLen = 0

        Try
            ReadAll(RecvData, 0, CountStartIndex + CountBytes)

            ' Decodes the length: CountOrder 1 puts the low byte first, any other value the high
            ' byte. With start 2 and two bytes 01 02, order 1 gives 1 + 2*256 = 513, otherwise
            ' 258.
            For i = 0 To CountBytes - 1
                If CountOrder = 1 Then
                    RecvDataLen = RecvDataLen + CInt(RecvData(i + CountStartIndex) * 256 ^ i)
                Else
                    RecvDataLen = RecvDataLen + CInt(RecvData(i + CountStartIndex) * 256 ^ (CountBytes - 1 - i))
                End If
            Next

            ' Leaves room for 8 bytes past the payload; a 4-byte header with count 258 gives 266
            ' elements, 262 filled and 4 left zero. A header over 8 bytes overruns the array and
            ' ends as RecvErr.
            ReDim RecvDataRet(0 To RecvDataLen + 8 - 1)

            For k = 0 To CountStartIndex + CountBytes - 1
                RecvDataRet(k) = RecvData(k)
            Next

            ReadAll(RecvDataRet, CountStartIndex + CountBytes, RecvDataLen)

            ' Bytes still waiting after the frame mean the length did not match; one byte is
            ' consumed and RecvLenErr is returned, so the body runs at most once.
            While ns.DataAvailable
                ns.ReadByte()
                err = "RecvLenErr"
                Return -1
            End While

            Return 0
        Catch ex As IOException When TypeOf ex.InnerException Is SocketException AndAlso CType(ex.InnerException, SocketException).SocketErrorCode = SocketError.TimedOut
            err = "TIMEOUT"
            Return -1
        Catch ex As Exception
            err = "RecvErr"
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Reads Count bytes, over as many reads as the segments take. A stream that ends first raises
    ''' EndOfStreamException.
    ''' </summary>
    Private Sub ReadAll(Buffer As Byte(), Offset As Integer, Count As Integer)
        Do While Count > 0
            Dim n As Integer = ns.Read(Buffer, Offset, Count)
            ' A zero-byte read means the peer closed the connection; the callers' general catch
            ' reports that as RecvErr.
            If n = 0 Then Throw New EndOfStreamException()
            Offset += n
            Count -= n
        Loop
    End Sub

    Public Function Close() As Integer

        Try
            ' Any failure, including a client that was never connected, returns -1.
            tcp.Close()
            ns.Close()
            sr.Close()
            sw.Close()
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function

End Class
