Public Class LogicalItemTests
    ''' <summary>
    ''' What each handler saw: the state's tag and the item's PreStatusId at the call.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)

    Private Function Handler(Tag As String) As ChangedDelegate
        Return Sub(Item As LogicalItem) Seen.Add(Tag & ":" & Item.PreStatusId)
    End Function

    ''' <summary>
    ''' A valve as Kernel.ReadXML builds it from System.xml: one BitItem, then the states with one
    ''' condition slot per BitItem, -1 where a bit is not checked.
    ''' </summary>
    Private Function Valve(ParamArray States As (Tag As String, Condition As Integer)()) As LogicalItem
        Dim BitItems As BitItem() = {New BitItem(0, "BitGet", "VALVE001_ST")}
        BitItems(0).BitArrayId = New BitArrayId(0, 0, 0)
        Dim StateArray As State() = States.Select(Function(s) New State(s.Tag, s.Tag, Handler(s.Tag), -1, {s.Condition})).ToArray()
        Return New LogicalItem(BitItems, StateArray)
    End Function

    <Fact>
    Public Sub ShowRunsTheFirstMatchingStateWithThePreviousOneInPreStatusId()
        Dim Item As LogicalItem = Valve(("VALVE001_OPEN", 1), ("VALVE001_CLOSE", 0), ("VALVE001_UNKNOWN", -1))
        For Each Value In {1, 0, -1}
            Item.BitItemArray(0).Value = Value
            Assert.Equal(0, Item.Show())
        Next
        Assert.Equal({"VALVE001_OPEN:-1", "VALVE001_CLOSE:0", "VALVE001_UNKNOWN:1"}, Seen)
        Assert.Equal(2, Item.CurrentStatusId)
        Assert.Equal(2, Item.PreStatusId)
    End Sub

    <Fact>
    Public Sub ShowWithNoMatchRunsTheLastStateAndForgetsThePreviousOne()
        Dim Item As LogicalItem = Valve(("VALVE001_OPEN", 1), ("VALVE001_CLOSE", 0))
        Item.BitItemArray(0).Value = 1
        Item.Show()
        Item.BitItemArray(0).Value = -1
        Assert.Equal(-1, Item.Show())
        Assert.Equal({"VALVE001_OPEN:-1", "VALVE001_CLOSE:0"}, Seen)
        Assert.Equal(-1, Item.CurrentStatusId)
        Assert.Equal(-1, Item.PreStatusId)
    End Sub
End Class
