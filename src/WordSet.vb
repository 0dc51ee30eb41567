''' <summary>
''' Describes one word to be written: name, tag, type and address, a Format string for showing the
''' value, a unit, and both the integer RawData and the Single CalData.
''' </summary>
Public Class WordSet
    ' 物理的なデータの設定に関する情報を保持する　ADSでのWriteWordに相当
    Public Sub New(Name As String, Tag As String, Type As String, Address As Integer, Format As String, Unit As String)
        Me.Name = Name
        Me.Tag = Tag
        Me.Type = Type
        Me.Address = Address
        Me.Format = Format
        Me.Unit = Unit
    End Sub
    Public Name As String
    Public Tag As String
    Public Type As String
    Public Address As Integer
    Public Format As String    'double.ToStringメソッドの書式指定
    Private Unit As String
    Public RawData As Integer
    Public CalData As Single

End Class
