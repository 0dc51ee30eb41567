''' <summary>
''' A Device holding one PLC's access tables: word reads with their read queries, word writes,
''' 16-bit reads with their own queries, and bit commands, all stored unchanged by the constructor.
''' Archive walks each PLC's SixteenBitsGetArray in order to name and log every bit.
''' </summary>
Public Class PLC
    Inherits Device
    Sub New(Name As String, ActiveFlag As Integer, Conn As Protocol, WordGetArray() As WordGet, WordGetQuerryArray() As GetQuerry, WordSetArray() As WordSet, SixteenBitsGetArray() As SixteenBitsGet, SixteenBitsGetQuerryArray() As GetQuerry, BitSetArray() As BitSet)
        Me.Name = Name
        Me.ActiveFlag = ActiveFlag
        Me.Conn = Conn
        Me.WordGetArray = WordGetArray
        Me.WordGetQuerryArray = WordGetQuerryArray
        Me.WordSetArray = WordSetArray
        Me.SixteenBitsGetArray = SixteenBitsGetArray
        Me.SixteenBitsGetQuerryArray = SixteenBitsGetQuerryArray
        Me.BitSetArray = BitSetArray
    End Sub

    Public WordGetArray() As WordGet                ' ADSにおけるaddressesTable
    Public WordGetQuerryArray() As GetQuerry        ' ADSにおけるReadQuerry
    Public WordSetArray() As WordSet                ' ADSにおけるaddressesTable
    Public SixteenBitsGetArray() As SixteenBitsGet
    Public SixteenBitsGetQuerryArray() As GetQuerry ' ADSにおけるReadQuerry

    Public BitSetArray() As BitSet                  ' ADSにおけるcommandsTable


End Class
