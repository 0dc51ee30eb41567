''' <summary>
''' Describes one word read by type and address, with a display name, a tag and an integer Value for
''' the result.
''' </summary>
Public Class WordGet
    Sub New(Type As String, Address As UInt32, Name As String, Tag As String)
        Me.Type = Type
        Me.Address = Address
        Me.Name = Name
        Me.Tag = Tag
    End Sub
    Public Type As String
    Public Address As UInt32
    Public Name As String
    Public Tag As String

    Public Value As Integer
End Class
