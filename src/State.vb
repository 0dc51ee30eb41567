''' <summary>
''' A State couples a name and tag with the ChangedDelegate that LogicalItem.Show calls, passing
''' itself, when this state matches, and with one condition per bit, where -1 means the bit is
''' ignored.
''' </summary>
Public Delegate Sub ChangedDelegate(LogicalItem As LogicalItem)

Public Class State
    Sub New(Name As String, Tag As String, ChangedDelegate As ChangedDelegate, Initial As Integer, BitConditionArray() As Integer)
        Me.Name = Name
        Me.Tag = Tag
        Me.ChangedDelegate = ChangedDelegate
        Me.Initial = Initial
        Me.BitConditionArray = BitConditionArray
    End Sub
    Public Name As String
    Public Tag As String
    Public ChangedDelegate As ChangedDelegate

    Public Initial As Integer
    Public BitConditionArray() As Integer

End Class
