''' <summary>
''' Points at one cell by a DataSet, a DataTable and column and row indices, keeping the references
''' as passed without copying them.
''' </summary>
Public Class DataSetItem
    Public DataSetName As DataSet
    Public DataTableName As DataTable
    Public Col As Integer
    Public Row As Integer

    Public Sub New(ByVal DataSetName As DataSet, ByVal DataTableName As DataTable, ByVal Col As Integer, ByVal Row As Integer)
        Me.DataSetName = DataSetName
        Me.DataTableName = DataTableName
        Me.Col = Col
        Me.Row = Row
    End Sub

End Class
