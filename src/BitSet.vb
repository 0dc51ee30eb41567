''' <summary>
''' Describes one bit by name, tag, type, address and bit number, all set by the constructor; Data,
''' a Single, starts at 0.
''' </summary>
Public Class BitSet
    Public Name As String
    Public Tag As String
    Public Type As String
    Public Address As Integer
    Public BitNum As Integer
    Public Data As Single = 0

    Public Sub New(ByVal Name As String, ByVal Tag As String, ByVal Type As String, ByVal Address As Integer, ByVal BitNum As Integer)
        Me.Name = Name
        Me.Tag = Tag
        Me.Type = Type
        Me.Address = Address
        Me.BitNum = BitNum
    End Sub

End Class
