''' <summary>
''' Describes one bit by number, name and tag; Value starts at 0, and the constructor leaves
''' SixteenBitsGetID for callers to set.
''' </summary>
Public Class BitGet

    Public BitNum As Integer
    Public Name As String
    Public Tag As String
    Public Value As Integer = 0
    Public SixteenBitsGetID As Integer
    Public Sub New(ByVal BitNum As Integer, ByVal Name As String, ByVal Tag As String)
        Me.BitNum = BitNum
        Me.Name = Name
        Me.Tag = Tag
    End Sub

End Class
