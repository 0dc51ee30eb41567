''' <summary>
''' A window with a message and two labelled buttons that write PLC bits through Kernel.SetBit, plus
''' a button that only closes it. The single-target constructor makes button 1 write 1 and button 2
''' write 0 to that ID. The array constructor copies the first two IDs, and each button writes 1 to
''' its own ID. When DblCheckFlag is True, a click opens a YesNo window asking whether to apply the
''' button's label to the message, instead of writing directly. Every button click closes this
''' window; AddMsg timestamps text for the log window.
''' </summary>
Public Class TwoButtons
    ' ----- 変数定義  ----- 
    Private TitleBar As String
    Private Msg As String
    Private BtnLabel1 As String
    Private BtnLabel2 As String
    Private Target As String = Nothing
    Private TargetArray(1) As String
    Private Kernel As Kernel
    Private DblCheckFlag As Boolean
    Private Mode As String
    ' ----- Publics　Sub ----- 
    Private Sub AddMsg(msg As String, flag As Boolean)
        Dim LOGMSG As LOGMSG = Kernel.GetWindow(Of LOGMSG)("LOGMSG")
        LOGMSG.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") + msg, True)
    End Sub
    ' ----- 初期化変数 ----- 
    Sub Init(Kernel As Kernel, TitleBar As String, Msg As String, BtnLabel1 As String, BtnLabel2 As String, DblCheckFlag As Boolean)
        Me.Kernel = Kernel
        Me.Title = TitleBar
        Me.Msg = Msg
        Me.Label1.Content = Msg
        Me.BtnLabel1 = BtnLabel1
        Me.Button1.Content = BtnLabel1
        Me.BtnLabel2 = BtnLabel2
        Me.Button2.Content = BtnLabel2
        Me.DblCheckFlag = DblCheckFlag
    End Sub
    ' ----- コンストラクタ  ----- 
    Sub New(Kernel As Kernel, TitleBar As String, Msg As String, BtnLabel1 As String, BtnLabel2 As String, Target As String, DblCheckFlag As Boolean)
        InitializeComponent() 'これは乗っけておこう
        Init(Kernel, TitleBar, Msg, BtnLabel1, BtnLabel2, DblCheckFlag)
        ' 特有 
        Me.Target = Target
        Me.Mode = "SwitchByOneID"
    End Sub
    Sub New(Kernel As Kernel, TitleBar As String, Msg As String, BtnLabel1 As String, BtnLabel2 As String, TargetArray() As String, DblCheckFlag As Boolean)
        InitializeComponent() 'これは乗っけておこう
        Init(Kernel, TitleBar, Msg, BtnLabel1, BtnLabel2, DblCheckFlag)
        ' 特有 
        Array.Copy(TargetArray, Me.TargetArray, 2)
        Mode = "SwitchByTwoID"
    End Sub
    ' ----- クリックイベント  ----- 
    Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If Mode = "SwitchByOneID" Then
            If DblCheckFlag = True Then
                Dim btn As New YesNo(Kernel, Title, "[" & Msg & "]を[" & BtnLabel1 & "]しますか？", Target, "Set")
                btn.Show()
            Else
                Kernel.SetBit({Target}, 1, True)
            End If
        ElseIf Mode = "SwitchByTwoID" Then
            If DblCheckFlag = True Then
                Dim btn As New YesNo(Kernel, Title, "[" & Msg & "]を[" & BtnLabel1 & "]しますか？", TargetArray(0), "Set")
                btn.Show()
            Else
                Kernel.SetBit({TargetArray(0)}, 1, True)
            End If
        End If
        Me.Close()
    End Sub
    Private Sub Button2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
        If Mode = "SwitchByOneID" Then
            If DblCheckFlag = True Then
                Dim btn As New YesNo(Kernel, Title, "[" & Msg & "]を[" & BtnLabel2 & "]しますか？", Target, "Reset")
                btn.Show()
            Else
                Kernel.SetBit({Target}, 0, True)
            End If
        ElseIf Mode = "SwitchByTwoID" Then
            If DblCheckFlag = True Then
                Dim btn As New YesNo(Kernel, Title, "[" & Msg & "]を[" & BtnLabel2 & "]しますか？", TargetArray(1), "Set")
                btn.Show()
            Else
                Kernel.SetBit({TargetArray(1)}, 1, True)
            End If
        End If
        Me.Close()
    End Sub
    Private Sub Button4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button4.Click
        Me.Close()
    End Sub
End Class
