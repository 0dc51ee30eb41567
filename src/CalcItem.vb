''' <summary>
''' Holds a local name, tag, source-device strings and function for one calculated value; the
''' constructor copies the source array, so later edits to the caller's array leave it alone, and
''' WordGetID stays Nothing.
''' </summary>
Public Class CalcItem
    Public LocalName As String
    Public Tag As String
    Public SourceDeviceArray As String()
    Public Func As String
    Public WordGetID As Integer()

    Public Sub New(ByVal LocalName As String, ByVal Tag As String, ByVal SourceDeviceArray As String(), ByVal Func As String)
        Me.LocalName = LocalName
        Me.Tag = Tag
        ReDim Me.SourceDeviceArray(0 To SourceDeviceArray.GetLength(0) - 1)
        Array.Copy(SourceDeviceArray, Me.SourceDeviceArray, SourceDeviceArray.GetLength(0))
        Me.Func = Func
    End Sub
End Class
