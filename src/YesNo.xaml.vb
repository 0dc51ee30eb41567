''' <summary>
''' Shows a confirmation dialog with a caption and a message. When the first button is pressed, it
''' writes to the Target bit through Kernel.SetBit according to Type: "Set" writes 1 and "Reset"
''' writes 0. "SetReset" writes 1 then 0, and "ResetSet" writes 0 then 1. Any other Type writes
''' nothing, and either button closes the dialog.
''' </summary>
Public Class YesNo
    Private TitleBar As String
    Private Msg As String
    Private Target As String
    Private Kernel As Kernel
    Private Type As String

    Private Sub AddMsg(ByVal msg As String, ByVal flag As Boolean)
        Kernel.GetWindow(Of LOGMSG)("LOGMSG").AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & msg, True)
    End Sub

    Sub New(ByVal Kernel As Kernel, ByVal TitleBar As String, ByVal Msg As String, ByVal Target As String, ByVal Type As String)
        InitializeComponent()
        Me.Kernel = Kernel
        Me.Title = TitleBar
        Me.Type = Type
        Me.Label1.Content = Msg
        Me.Target = Target
    End Sub


    Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If Type = "Set" Then Kernel.SetBit({Target}, &H1, True)
        If Type = "Reset" Then Kernel.SetBit({Target}, &H0, True)
        If Type = "SetReset" Then Kernel.SetBit({Target}, &H1, True) : Kernel.SetBit({Target}, &H0, True)
        If Type = "ResetSet" Then Kernel.SetBit({Target}, &H0, True) : Kernel.SetBit({Target}, &H1, True)
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
