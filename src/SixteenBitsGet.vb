''' <summary>
''' Describes one 16-bit word read at Address by Type; Value has sixteen slots, indices 0 to 15, and
''' BitGetArray lists the named bits that Archive logs.
''' </summary>
Public Class SixteenBitsGet
    ' 物理的な16ビットデータの取得に関する情報を保持する　ADSでのREADWORDに相当
    Sub New(Type As String, address As UInt32, BitGetArray() As BitGet)
        Me.Type = Type
        Me.Address = address
        Me.BitGetArray = BitGetArray
    End Sub

    Public Type As String
    Public Address As UInt32
    Public Value(15) As Integer
    Public BitGetArray() As BitGet

    '-------------------------------------------------------------------------------
End Class
