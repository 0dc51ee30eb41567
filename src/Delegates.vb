' Gathers the callbacks wired into the configuration: a scaling function, a value display routine
' and per-state handlers, all acting through the shared Kernel. Each VALVE001 handler passes its
' state tag, the MainWindow control and a style name to CommonAction, which restyles the controls
' and, on a real state change, adds a timestamped entry to the LOGMSG window.
Imports System.Windows

Public Class Delegates
    ' Kernelのインスタンスへの参照を保持し、表示の変更や履歴への登録を行う
    Private Kernel As Kernel

    Public Sub New(ker As Kernel)
        Kernel = ker
    End Sub

    '-------------------------------------------------------------------------------
    ' 共通関数
    Public Function GetWindow(Of T)(TagName As String) As T
        Return Kernel.GetWindow(Of T)(TagName)
    End Function
    Private Sub AddMsg(msg As String, flag As Boolean)
        GetWindow(Of LOGMSG)("LOGMSG").AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & msg, True)
    End Sub

    '-------------------------------------------------------------------------------
    ' 共通関数
    Public Sub ChangeStyle(Control As Controls.Control, Style As String)
        Kernel.ChangeStyle(Control, Style)
    End Sub
    '-------------------------------------------------------------------------------
    ' 共通関数　-物理量(実数)関数-
    Public Function fnc0_4000to0_100(ValueArray() As Double) As Double
        ' Linear scaling of the first element only: 4000 gives 100.0, 2000 gives 50.0, 0 gives
        ' 0.0.
        Return 0.0 + 0.025 * ValueArray(0)      ' 4000digit-100%
    End Function

    '-------------------------------------------------------------------------------
    ' 共通関数　-物理量(実数)表示関数-
    Public Sub ShowValueDefault(Control As UIElement, Format As String, CalData As Double)
        Kernel.ChangeText(Control, CalData.ToString(Format))
    End Sub

    '-------------------------------------------------------------------------------
    ' 共通関数　-Handler-
    Public Sub CommonAction(LogicalItem As LogicalItem, StatusTag As String,Control() As Controls.Control,ApplyStyle() As String)
        ' 関係するControlのスタイルを変更
        For i As Integer = 0 To Control.GetLength(0) - 1
            ' Control and ApplyStyle are paired by index, so ApplyStyle needs at least as many
            ' entries as Control.
            ChangeStyle(Control(i), ApplyStyle(i))
        Next
        ' 状態が変化した場合は履歴に登録
        If (LogicalItem.PreStatusId <> CInt(LogicalItem.ht(StatusTag))) And LogicalItem.PreStatusId <> -1 Then
            ' 初回のみ登録しない
            GetWindow(Of LOGMSG)("LOGMSG").AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & LogicalItem.StateArray(LogicalItem.CurrentStatusId).Name & "(" & LogicalItem.StateArray(LogicalItem.CurrentStatusId).Tag & ")", True)
        End If
    End Sub
    '-------------------------------------------------------------------------------
    ' バルブ001
    Public Sub Handler_VALVE001_OPEN(LogicalItem As LogicalItem)
        ' LogicalItem.Show updates PreStatusId only after calling the handler, so here it still
        ' holds the previous state; an entry is logged when that differs from this tag's index and
        ' is not -1, which skips the first display and the step right after an unmatched state.
        CommonAction(LogicalItem, "VALVE001_OPEN", {GetWindow(Of MainWindow)("MainWindow").Valve001}, {"ValveSimpleBlackBorderRed"})
    End Sub
    Public Sub Handler_VALVE001_CLOSE(LogicalItem As LogicalItem)
        CommonAction(LogicalItem, "VALVE001_CLOSE", {GetWindow(Of MainWindow)("MainWindow").Valve001}, {"ValveSimpleBlackBorderGreen"})
    End Sub
    Public Sub Handler_VALVE001_UNKNOWN(LogicalItem As LogicalItem)
        CommonAction(LogicalItem, "VALVE001_UNKNOWN", {GetWindow(Of MainWindow)("MainWindow").Valve001}, {"ValveSimpleBlackBorderYellow"})
    End Sub


End Class
