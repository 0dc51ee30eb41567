''' <summary>
''' Turns a set of bit readings into one named state. Show checks the States in array order and
''' takes the first whose conditions all hold, a condition of -1 meaning that bit is ignored; it
''' then calls that State's delegate with this item and stores the index in PreStatusId. When none
''' match, the last State's delegate runs as the fallback and PreStatusId is set back to -1.
''' </summary>
Public Class LogicalItem
    Public BitItemArray() As BitItem
    Public StateArray() As State
    Public CurrentStatusId As Integer
    Public PreStatusId As Integer
    Private err As String
    Public ht As Hashtable
    Sub New(BitItemArray() As BitItem,StateArray() As State)
        Me.BitItemArray = BitItemArray
        Me.StateArray = StateArray
        CurrentStatusId = -1
        PreStatusId = -1
        ht = New Hashtable
        For i As Integer = 0 to StateArray.GetLength(0) - 1
            ' Hashtable.Add throws on a repeated key, so State tags must be distinct within one
            ' item.
            ht.Add(StateArray(i).Tag, i)      ' 状態のTagをキーにインデックスを登録
        Next
    End Sub
    Public Function GetError()As String ' 直近のエラーメッセージを返す
        Return err
    End Function
    
    Public Function Show() As Integer
        ' 条件がすべて一致する最初の状態を判定する
        CurrentStatusId = -1
        For i As Integer = 0 To StateArray.GetLength(0) - 1
            ' 個別の状態を判定
            Dim Flag As Integer = 0         ' 個別初期化
            For j As Integer = 0 To StateArray(i).BitConditionArray.GetLength(0) - 1
                ' 個別の状態を構成するすべてのbit状態を判定
                If StateArray(i).BitConditionArray(j) <> -1 Then
                    ' 関心のあるビットのみ判定対象とする
                    If StateArray(i).BitConditionArray(j) <> BitItemArray(j).Value Then
                        Flag = 1
                        Exit For                ' 条件が一致しない時、この状態をやめて次の状態を調査する
                    End If
                End If
            Next
            If Flag = 0 Then
                ' すべての条件が一致した状態
                CurrentStatusId = i
                Exit For
            End If
        Next
        If CurrentStatusId <> -1 Then
            ' 真となる状態があったら、その状態で実行
            StateArray(CurrentStatusId).ChangedDelegate(Me)
            PreStatusId = CurrentStatusId
            Return 0
        Else
            ' 真となる状態がなかった場合、UNKNOWNで処理
            StateArray(StateArray.GetLength(0) - 1).ChangedDelegate(Me)
            PreStatusId = -1
            Return -1
        End If
    End Function
End Class
