''' <summary>
''' Holds one argument as a type and tag plus two integer ids, with DeviceId starting at -1.
''' </summary>
Public Class Argument

    Public Type As String
    Public Tag As String
    Public DeviceId As Integer = -1
    Public Id As Integer

    Public Sub New(ByVal Type As String, ByVal Tag As String)
        Me.Type = Type
        Me.Tag = Tag
    End Sub

End Class
