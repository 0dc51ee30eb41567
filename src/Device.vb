''' <summary>
''' Base for devices: a name, an active flag and a protocol connection.
''' </summary>
Public Class Device
    Public Name As String
    Public ActiveFlag As Integer

    Public Conn As Protocol
End Class
