Imports System.Net

''' <summary>
''' FINS over UDP, through UdpTermSync. A frame is FinsTcp's without the FINS/TCP header: the FINS
''' header, the command code, area, address, bit, count and data. A reply is the header, the
''' command code, the end code and the data. Each public call returns 0 on success or -1 on
''' failure; on -1 the reason is left in err for GetError, in the same words as FinsTcp's.
''' </summary>
Public Class FinsUdp
    Inherits Protocol

    Private conn As UdpTermSync
    Private err As String = ""
    Private ClientNodeNo As Integer
    Private ServerNodeNo As Integer

    Public Sub New(IpAddress As IPAddress, DestPort As Integer, RecvPort As Integer, ClientNodeNo As Integer, ServerNodeNo As Integer)
        Me.ClientNodeNo = ClientNodeNo
        Me.ServerNodeNo = ServerNodeNo
        conn = New UdpTermSync(IpAddress, DestPort, RecvPort)
    End Sub
    Public Overrides Function GetError() As String
        Return err
    End Function
    Public Overrides Function Connect() As Integer
        Dim ret As Integer = conn.Connect()
        If ret = -1 Then err = "PLCとの接続に失敗しました"
        Return ret
    End Function
    Public Overrides Function Disconnect() As Integer
        Return conn.Close()
    End Function

    ''' <summary>
    ''' The memory area codes that FinsTcp sends: CIO (RR), WR and DM, as bits or as words. Any
    ''' other name gives 0.
    ''' </summary>
    Private Function AreaCode(DeviceName As String, Bit As Boolean) As Byte
        If DeviceName.Equals("RR") Then Return If(Bit, &H30, &HB0)
        If DeviceName.Equals("WR") Then Return If(Bit, &H31, &HB1)
        If DeviceName.Equals("DM") Then Return If(Bit, &H2, &H82)
        Return 0
    End Function

    ''' <summary>
    ''' Header, DA1 = ServerNodeNo and SA1 = ClientNodeNo, then command 01 01 (read) or 01 02
    ''' (write), area, address (two bytes, high first), bit number, count (two bytes) and data.
    ''' </summary>
    Private Function MakeFrame(Command As Byte, Area As Byte, StartDevice As Integer, StartBitNo As Integer, DeviceCount As Integer, Data As Byte()) As Byte()
        Dim Frame As Byte() = {FinsTcp.ICF, FinsTcp.RSV, FinsTcp.GCT, FinsTcp.DNA, CByte(ServerNodeNo), FinsTcp.DA2, FinsTcp.SNA, CByte(ClientNodeNo), FinsTcp.SA2, FinsTcp.SID,
                               &H1, Command, Area, CByte((StartDevice >> 8) And &HFF), CByte(StartDevice And &HFF), CByte(StartBitNo And &HFF), CByte((DeviceCount >> 8) And &HFF), CByte(DeviceCount And &HFF)}
        Return Frame.Concat(Data).ToArray()
    End Function

    ''' <summary>
    ''' Sends the frame and checks the reply: 14 bytes, then DataLength bytes of data, with end code
    ''' 0000 in bytes 12 and 13. A refused command comes back as the 14 bytes alone, with its end code.
    ''' </summary>
    Private Function Exchange(SendData As Byte(), DataLength As Integer, ByRef RecvData As Byte()) As Integer
        conn.Send(SendData)
        ReDim RecvData(-1)
        If conn.RecvBinary(RecvData) <> 0 Then
            err = conn.GetError()
            Return -1
        End If
        If RecvData.GetLength(0) <> 14 + DataLength And Not (RecvData.GetLength(0) = 14 AndAlso (RecvData(12) <> &H0 Or RecvData(13) <> &H0)) Then
            err = "RecvLengthError"
            Return -1
        End If
        If RecvData(12) <> &H0 Or RecvData(13) <> &H0 Then
            err = "ResultCodeError"
            Return -1
        End If
        Return 0
    End Function

    Public Overrides Function ReadBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer
        Try
            Dim RecvData As Byte() = Nothing
            ReDim RecvDataRet(DeviceCount - 1)
            If Exchange(MakeFrame(&H1, AreaCode(DeviceName, True), StartDevice, StartBitNo, DeviceCount, {}), DeviceCount, RecvData) <> 0 Then Return -1
            ' One byte a bit.
            For i = 0 To DeviceCount - 1 : RecvDataRet(i) = RecvData(14 + i) : Next
            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
    Public Overrides Function ReadWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer
        Try
            Dim RecvData As Byte() = Nothing
            ReDim RecvDataRet(DeviceCount - 1)
            If Exchange(MakeFrame(&H1, AreaCode(DeviceName, False), StartDevice, 0, DeviceCount, {}), DeviceCount * 2, RecvData) <> 0 Then Return -1
            ' Two bytes a word, high byte first.
            For i = 0 To DeviceCount - 1 : RecvDataRet(i) = RecvData(14 + i * 2) * 256 + RecvData(15 + i * 2) : Next
            Return 0
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
    Public Overrides Function WriteBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, intData As Integer) As Integer
        Try
            Return Exchange(MakeFrame(&H2, AreaCode(DeviceName, True), StartDevice, StartBitNo, 1, {CByte(intData)}), 0, Nothing)
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
    Public Overrides Function WriteWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, UInt16Data() As UInt16) As Integer
        Try
            Dim Data(DeviceCount * 2 - 1) As Byte
            For i = 0 To DeviceCount - 1
                Data(i * 2) = Convert.ToByte(UInt16Data(i) \ 256)
                Data(i * 2 + 1) = Convert.ToByte(UInt16Data(i) Mod 256)
            Next
            Return Exchange(MakeFrame(&H2, AreaCode(DeviceName, False), StartDevice, 0, DeviceCount, Data), 0, Nothing)
        Catch ex As Exception
            err = ex.Message
            Return -1
        End Try
    End Function
End Class
