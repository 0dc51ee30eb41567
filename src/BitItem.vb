''' <summary>
''' Stores an id, type and tag for one bit item; only Tag, Value (starting at -1) and BitArrayId are
''' public.
''' </summary>
Public Class BitItem

    Dim id As Integer
    Dim Type As String
    Public Tag As String
    Public Value As Integer = -1
    Public BitArrayId As BitArrayId

    Public Sub New(ByVal id As Integer, ByVal Type As String, ByVal Tag As String)
        Me.id = id
        Me.Type = Type
        Me.Tag = Tag
    End Sub
End Class
