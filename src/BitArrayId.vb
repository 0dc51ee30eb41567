''' <summary>
''' Holds three integer ids (DeviceId, SixteenBitsGetID, BitGetID), all set by the constructor and
''' exposed as public fields.
''' </summary>
Public Class BitArrayId

    Public DeviceId As Integer
    Public SixteenBitsGetID As Integer
    Public BitGetID As Integer

    Public Sub New(ByVal DeviceId As Integer, ByVal SixteenBitsGetID As Integer, ByVal BitGetID As Integer)
        Me.DeviceId = DeviceId
        Me.SixteenBitsGetID = SixteenBitsGetID
        Me.BitGetID = BitGetID
    End Sub

End Class
