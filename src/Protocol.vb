''' <summary>
''' Base of the PLC connections (FinsTcp, FinsUdp). Each call returns 0 on success or -1 on failure,
''' and GetError then tells why.
''' </summary>
Public MustInherit Class Protocol
    Public MustOverride Function Connect() As Integer
    Public MustOverride Function Disconnect() As Integer
    Public MustOverride Function GetError() As String
    Public MustOverride Function ReadBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer
    Public MustOverride Function ReadWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, ByRef RecvDataRet() As UInt16) As Integer
    Public MustOverride Function WriteBits(DeviceName As String, StartDevice As Integer, StartBitNo As Integer, intData As Integer) As Integer
    Public MustOverride Function WriteWords(DeviceName As String, StartDevice As Integer, DeviceCount As Integer, UInt16Data() As UInt16) As Integer
End Class
