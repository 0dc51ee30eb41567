' Keeps a message log window. Messages passed to AddMsg appear in a list that holds at most 500
' entries. When asked, they are also appended to a daily Shift_JIS file named MSGyyyyMMdd.csv in
' each configured log folder, and calls from other threads are first forwarded to the list's
' dispatcher. On construction the window reloads yesterday's and today's files from the first
' folder. The close command is removed from the system menu and the exit button only hides the
' window, so the same instance keeps collecting messages.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class LOGMSG
    Private kernel As Kernel
    Public OperationLogFolderArray() As String

    ''' <summary>
    ''' One flag per log folder, set once a missing-directory warning has been shown, so the message
    ''' box appears only once until a write to that folder succeeds again.
    ''' </summary>
    Private DirectoryNotFoundFlag() As Boolean

    ''' <summary>
    ''' Window size captured at initialisation, used as the base for the minimum size and for the
    ''' scale applied on resize.
    ''' </summary>
    Private OriginalWidth As Double
    Private OriginalHeight As Double

    Const MF_BYCOMMAND = 0
    Const SC_CLOSE = 61536

    Public Delegate Sub AddMsgCallback(ByVal text As String, ByVal SaveFlag As Boolean)
    ''' <summary>
    ''' Runs on the list's UI thread; when called from another thread it re-invokes itself
    ''' synchronously through the dispatcher with the same arguments, so both the list update and
    ''' the file write happen on that thread.
    ''' </summary>
    Public Sub AddMsg(ByVal text As String, ByVal SaveFlag As Boolean)
        If Me.lstMSG.Dispatcher.CheckAccess() Then
            AddListItem(text)
            If SaveFlag = True Then fncLogSave(text)
        Else
            Dim d As New AddMsgCallback(AddressOf AddMsg)
            Me.lstMSG.Dispatcher.Invoke(d, New Object() {text, SaveFlag})
        End If
    End Sub

    Public Sub New(ByVal kernel As calteza.Kernel)
        Me.kernel = kernel
        OperationLogFolderArray = kernel.OperationLogFolderArray

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Init(OperationLogFolderArray)
    End Sub

    Public Sub New(ByVal OperationLogFolderArray() As String)
        Me.OperationLogFolderArray = OperationLogFolderArray

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Init(OperationLogFolderArray)
    End Sub

    Public Sub Init(ByVal LogFolderArray() As String)
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        OriginalWidth = Me.Width
        OriginalHeight = Me.Height
        Me.MinWidth = OriginalWidth / 2
        Me.MinHeight = OriginalHeight / 2

        ' Sized to the folder array so fncLogSave can index a folder's flag with the same index it
        ' uses for the folder.
        ReDim DirectoryNotFoundFlag(LogFolderArray.GetLength(0) - 1)

        Dim fileName As String
        Dim fs As FileStream
        Dim file As System.IO.StreamReader
        Dim readStr As String
        ' With i = -1 the time moves back 86,400,000 ms, which is one day, so yesterday's file is
        ' loaded before today's and the list ends with the newest lines.
        For i As Integer = -1 To 0
            fileName = IO.Path.Combine(LogFolderArray(0), "MSG" & DateTime.Now.AddMilliseconds(i * 86400000).ToString("yyyyMMdd") & ".csv")
            If IO.File.Exists(fileName) = True Then
                fs = New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, FileShare.ReadWrite)
                file = New System.IO.StreamReader(fs, System.Text.Encoding.GetEncoding("Shift_JIS"))

                Do While True
                    Try
                        readStr = file.ReadLine()
                        ' VB compares an empty string as equal to Nothing, so reading stops at end
                        ' of file or at the first empty line.
                        If readStr = Nothing Then Exit Do
                        Me.AddListItem(readStr)
                    Catch ex As FormatException
                        Me.AddListItem(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & " 周期データ読み込み異常")
                    End Try
                Loop
                fs.Close()
            End If
        Next
    End Sub

    Private Sub btnExit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Hide()
    End Sub

    Private Function fncLogSave(ByVal data As String) As Integer
        Dim fileName As String = Nothing

        Dim fs As FileStream = Nothing
        Dim stream As StreamWriter = Nothing
        ' Writes the line to each folder in order. The first folder that fails returns -1, so
        ' later folders do not receive that message, and 0 is returned only when every folder
        ' succeeded.
        For i As Integer = 0 To OperationLogFolderArray.GetLength(0) - 1
            Try
                fileName = IO.Path.Combine(OperationLogFolderArray(i), "MSG" & DateTime.Now.ToString("yyyyMMdd") & ".csv")
                If IO.File.Exists(fileName) = False Then
                    fs = New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    stream = New StreamWriter(fs, System.Text.Encoding.GetEncoding("Shift_JIS"))
                Else
                    fs = New FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    stream = New StreamWriter(fs, System.Text.Encoding.GetEncoding("Shift_JIS"))
                End If
                stream.WriteLine(data)

                Try
                    If stream Is Nothing = False Then stream.Close()
                    If fs Is Nothing = False Then fs.Close()
                Catch ex As Exception When Not TypeOf ex Is IOException

                End Try

                ' A successful write clears the flag, so a later missing-directory error for this
                ' folder shows the message box again.
                DirectoryNotFoundFlag(i) = False
            Catch ex As DirectoryNotFoundException
                If DirectoryNotFoundFlag(i) = False Then
                    DirectoryNotFoundFlag(i) = True
                    System.Windows.MessageBox.Show("操作・状態変化履歴のディレクトリが存在しません(" & OperationLogFolderArray(i) & ")")
                End If
                Return -1
            Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is UnauthorizedAccessException
                ' 書き込み失敗はメッセージボックスを表示せず、MSGに出すだけにする
                Me.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & " 操作・状態変化履歴書込異常(" & fileName & ")", False)
                ' IO and access failures are reported in the list with SaveFlag False, so the
                ' report itself does not trigger another file write.
                Return -1
            End Try
        Next
        Return 0
    End Function

    Private Sub AddListItem(ByVal message As String)
        Me.lstMSG.Items.Add(message)
        ' Drops the oldest item after each add, keeping the list at 500 items or fewer.
        If Me.lstMSG.Items.Count > 500 Then Me.lstMSG.Items.RemoveAt(0)
        If Me.lstMSG.Items.Count > 0 Then
            If Me.chkAutoScroll.IsChecked = True Then
                Me.lstMSG.ScrollIntoView(Me.lstMSG.Items.Item(Me.lstMSG.Items.Count - 1))
            End If
        End If
    End Sub

    Private Sub Window1_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        If Me.lstMSG.Items.Count > 0 Then
            If Me.chkAutoScroll.IsChecked = True Then
                Me.lstMSG.ScrollIntoView(Me.lstMSG.Items.Item(Me.lstMSG.Items.Count - 1))
            End If
        End If
    End Sub

    <DllImport("User32", EntryPoint:="RemoveMenu")> _
    Public Shared Function RemoveMenu(ByVal hMenu As IntPtr, _
           ByVal uPosition As UInt32, _
           ByVal uFlags As UInt32) As Boolean
    End Function

    <DllImport("User32", EntryPoint:="GetSystemMenu")> _
    Public Shared Function GetSystemMenu(ByVal hWnd As IntPtr, _
           ByVal bRevert As Boolean) As IntPtr
    End Function

    <DllImport("User32", EntryPoint:="DrawMenuBar")> _
    Public Shared Function DrawMenuBar(ByVal hWnd As IntPtr) As Int64
    End Function

    Private Sub Window1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim hWnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(Me).Handle
        Dim hMenu As IntPtr = GetSystemMenu(hWnd, False)
        ' Removes the Close entry from the system menu, which also disables the title bar close
        ' button, leaving the exit button that only hides the window.
        RemoveMenu(hMenu, SC_CLOSE, MF_BYCOMMAND)
        DrawMenuBar(hWnd)
    End Sub

    Private Sub Window1_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        Dim scaleTF As New System.Windows.Media.ScaleTransform
        ' The fixed margins of 20 and 40 are excluded from the scale, and the height is then
        ' forced to follow the width scale to keep the aspect ratio. For example, with an original
        ' width of 420 and a new width of 820, ScaleX = 800 / 400 = 2, so Height becomes twice the
        ' original height.
        scaleTF.ScaleX = (Me.Width - 20) / (OriginalWidth - 20)
        scaleTF.ScaleY = (Me.Height - 40) / (OriginalHeight - 40)
        Me.Height = scaleTF.ScaleX * OriginalHeight
        CV.RenderTransform = scaleTF
    End Sub
End Class
