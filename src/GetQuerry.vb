''' <summary>
''' Groups a type, start address and count with an integer GetItemArray; the array is kept by
''' reference, not copied.
''' </summary>
Public Class GetQuerry
    Public Type As String
    Public StartAddress As Integer
    Public Count As Integer
    Public GetItemArray As Integer()

    Public Sub New(ByVal Type As String, ByVal StartAddress As Integer, ByVal Count As Integer, ByVal GetItemArray As Integer())
        Me.Type = Type
        Me.StartAddress = StartAddress
        Me.Count = Count
        Me.GetItemArray = GetItemArray
    End Sub

End Class
