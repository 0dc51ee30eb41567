''' <summary>
''' One computed physical value. Calc passes raw values to the Calculation's delegate and keeps the
''' result in CalData; Show then sends CalData to every display item's delegate and writes it into
''' each configured DataTable cell, so Calc must run first for fresh output. Archive logs Name and
''' CalData.
''' </summary>
Public Class RealData
    Public GraphItemNum As Integer
    Public Name As String
    Public Tag As String
    Public Calculation As Calculation
    Public DisplayItemArray() As DisplayItem
    Public DataSetItemArray() As DataSetItem
    Public Unit As String
    Public CalDataUnknown As Double

    Public CalData As Double

    Sub New(GraphItemNum As Integer, Name As String, Tag As String, Calculation As Calculation, DisplayItemArray() As DisplayItem, DataSetItemArray() As DataSetItem, Unit As String, CalDataUnknown As Double)
        Me.GraphItemNum = GraphItemNum
        Me.Name = Name
        Me.Tag = Tag
        Me.Calculation = Calculation
        Me.DisplayItemArray = DisplayItemArray      ' Realdata毎にそれぞれ0個以上のDisplay素子を持つ
        Me.DataSetItemArray = DataSetItemArray      ' Realdata毎にそれぞれ0個以上のDataSet素子を持つ
        Me.Unit = Unit
        Me.CalDataUnknown = CalDataUnknown
    End Sub

    Public Sub Calc(ValueArray() As Double)
        CalData = Calculation.CalcDelegate(ValueArray)
    End Sub
    Public Sub Show()
        For i As Integer = 0 To DisplayItemArray.GetLength(0) - 1        ' すべてのDisplayItemのShowDelegateをコールする
            DisplayItemArray(i).ShowDelegate(DisplayItemArray(i).Name, DisplayItemArray(i).Format, CalData)
        Next
        For i As Integer = 0 To DataSetItemArray.GetLength(0) - 1        ' DataSetの各セルに物理量(実数)をセットする
            ' Row and Col pick the cell in the item's DataTable that receives the Double.
            DataSetItemArray(i).DataTableName.Rows(DataSetItemArray(i).Row)(DataSetItemArray(i).Col) = CalData
        Next
        ' Graphへの書き込みは、グラフ更新処理時に全データを対象に行う

    End Sub
End Class
