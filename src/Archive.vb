' Appends one CSV row per archive event to a daily log file in each configured folder, covering
' every RealData value and every PLC bit. The constructor subscribes ArchiveData to the
' EventManager's evtArchive event and sizes a per-folder flag array from the Kernel's folder list,
' so that list must be filled on the Kernel before construction. When a day's file is first
' created, a header row is written by the same column walk the data row uses, so names and values
' line up. A missing folder raises a message box once; other write errors go to the LOGMSG window.
Imports System.IO
Imports System.Windows

Public Class Archive

    ''' <summary>
    ''' Same array object as Kernel.DataLogFolderArray; its indices match those of
    ''' DirectoryNotFoundFlag.
    ''' </summary>
    Dim DataLogFolderArray() As String
    ''' <summary>
    ''' One flag per folder, True while that folder is known to be missing.
    ''' </summary>
    Dim DirectoryNotFoundFlag() As Boolean

    Private Kernel As Kernel

    Public Sub New(em As EventManager, ker As Kernel)

        Kernel = ker

        ' イベントにサブスクライブする
        AddHandler em.evtArchive, AddressOf Me.ArchiveData

        ' 必要な変数を定義
        DataLogFolderArray = Kernel.DataLogFolderArray
        ' New Boolean elements start False, so the first missing-folder error for each folder
        ' shows its box.
        ReDim DirectoryNotFoundFlag(DataLogFolderArray.GetLength(0) - 1)

    End Sub
    ''' <summary>
    ''' Runs on each evtArchive raise; the Try inside the folder loop keeps a failure in one folder
    ''' from stopping the rest.
    ''' </summary>
    Private Sub ArchiveData()

        Dim datalog As String
        Dim FileName As String

        Dim fs As FileStream = Nothing
        Dim wtr As StreamWriter = Nothing
        For i As Integer = 0 To DataLogFolderArray.GetLength(0) - 1

            Try
                ' The date in the name starts a new file each calendar day: LOG, then the
                ' eight-digit year, month and day, then .csv.
                FileName = Path.Combine(DataLogFolderArray(i), "LOG" & DateTime.Now.ToString("yyyyMMdd") & ".csv")    ' データのアーカイブファイル名
                ' Whether the file exists decides both the FileMode and whether a header is
                ' written; FileShare.ReadWrite lets other readers open the file while it is being
                ' written.
                If File.Exists(FileName) = False Then
                    ' ファイルが存在しない場合
                    fs = New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    ' Both branches use Shift_JIS so that appended rows keep the encoding of the
                    ' header written when the file was made.
                    wtr = New StreamWriter(fs, Text.Encoding.GetEncoding("Shift_JIS"))
                    datalog = "Time,ShotNo,"    ' アーカイブの一行目を作成
                    ' Header names follow RealDataArray order, the same order the values are
                    ' written in below.
                    For j As Integer = 0 To Kernel.RealDataArray.GetLength(0) - 1
                        datalog += Kernel.RealDataArray(j).Name & ","
                    Next

                    For j As Integer = 0 To Kernel.PlcArray.GetLength(0) - 1
                        For k As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1
                            ' A last group with zero or one bit adds nothing here; its single bit,
                            ' if any, is written by the tail step after the loop.
                            If j = Kernel.PlcArray.GetLength(0) - 1 And k = Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1 And Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) <= 1 Then
                                ' LOG.YDATAワード列のbit31を使用する場合
                                ' ヘッダーは出力しない
                            Else
                                ' For a last group with n bits only bits 0 to n-2 get "name,"
                                ' here; e.g. bits A, B, C give "A,B," and the tail adds "C", so
                                ' the line ends without a comma.
                                If j = Kernel.PlcArray.GetLength(0) - 1 And k = Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1 Then
                                    For l As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) - 2
                                        datalog += Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray(l).Name & ","
                                    Next

                                Else
                                    For l As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) - 1
                                        datalog += Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray(l).Name & ","
                                    Next
                                End If
                            End If
                        Next
                    Next
                    ' ここで、PlcArray内の要素数をチェックする
                    If Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) > 0 Then
                        If Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray.GetLength(0) > 0 Then
                            ' Appends the final bit name with no comma, then writes the header
                            ' line.
                            datalog += Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray.GetLength(0) - 1).Name
                            ' 行末の","は出力しない
                            wtr.WriteLine(datalog)
                        Else
                            ' With an empty bit list in the last group no header is written, and
                            ' the data row below is still attempted.
                            MessageBox.Show("PlcArray(" & (Kernel.PlcArray.GetLength(0) - 1).ToString & ").WordGet16BitArray(" & (Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).ToString & ").BitGetArray Undefined")
                        End If
                    Else
                        ' Reached when the last PLC has no 16-bit groups at all.
                        MessageBox.Show("PlcArray(" & (Kernel.PlcArray.GetLength(0) - 1).ToString & ").WordGet16BitArray Undefined")
                    End If
                Else
                    ' その日のデータファイルが存在する場合
                    fs = New FileStream(FileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    wtr = New StreamWriter(fs, Text.Encoding.GetEncoding("Shift_JIS"))
                End If
                ' Each row starts with the current time to the second and the Kernel's shot
                ' number.
                datalog = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & "," & Kernel.ShotNo.ToString & ","
                ' 日時とShot番号は出力する
                ' Realdata出力
                For j As Integer = 0 To Kernel.RealDataArray.GetLength(0) - 1
                    ' Values use scientific notation with three decimals, e.g. 12.5 becomes
                    ' 1.250E01 and 0.00123 becomes 1.230E-03.
                    datalog += Kernel.RealDataArray(j).CalData.ToString("0.000E00") & ","
                Next
                ' Bitdata出力
                ' PlcArrayには、2通りある。
                ' ① bit31のlogをbit30-bit00のlogのように表示する場合
                ' ② bit31のlogをbit30-bit00のlogとは別枠で表示したい場合
                ' ①は、move15bit操作で間にいれなかった任意のセンサーをbit31に入れてあるもの
                ' ②は、予備としてPLC側でbit31に入れたもの
                For j As Integer = 0 To Kernel.PlcArray.GetLength(0) - 1                ' PlcArrayを１個ずつ処理
                    For k As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1          ' 16ビット列を1列ずつ処理
                        ' Same walk as the header loop, so each bit Value lands under its name.
                        If j = Kernel.PlcArray.GetLength(0) - 1 And k = Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1 And Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) <= 1 Then
                            ' LOG.YDATAワード列のbit31を使用する場合
                        Else
                            If j = Kernel.PlcArray.GetLength(0) - 1 And k = Kernel.PlcArray(j).SixteenBitsGetArray.GetLength(0) - 1 Then
                                For l As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) - 2  ' LOG.YDATAの各bit列
                                    datalog += Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray(l).Value.ToString & ","
                                Next

                            Else
                                For l As Integer = 0 To Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray.GetLength(0) - 1  ' 各bit列
                                    datalog += Kernel.PlcArray(j).SixteenBitsGetArray(k).BitGetArray(l).Value.ToString & ","
                                Next
                            End If
                        End If
                    Next

                Next
                ' ここで、PlcArray内の要素数をチェックする
                If Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) > 0 Then
                    If Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray.GetLength(0) > 0 Then

                        ' The last bit value closes the row without a comma, matching the header's
                        ' tail.
                        datalog += Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray(Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).BitGetArray.GetLength(0) - 1).Value.ToString
                        ' The row is written only when the last group has at least one bit;
                        ' otherwise it is dropped and the box below appears on every cycle, since
                        ' no flag limits it.
                        wtr.WriteLine(datalog)
                    Else
                        MessageBox.Show("PlcArray(" & (Kernel.PlcArray.GetLength(0) - 1).ToString & ").WordGet16BitArray(" & (Kernel.PlcArray(Kernel.PlcArray.GetLength(0) - 1).SixteenBitsGetArray.GetLength(0) - 1).ToString & ").BitGetArray が定義されていません")
                    End If
                Else
                    MessageBox.Show("PlcArray(" & (Kernel.PlcArray.GetLength(0) - 1).ToString & ").WordGet16BitArray が定義されていません")
                End If
                ' The writer is closed first so its buffer is flushed into the stream. An I/O
                ' error while flushing goes to the IOException handler below; others are ignored.
                Try
                    If wtr IsNot Nothing Then wtr.Close()
                    If fs IsNot Nothing Then fs.Close()
                Catch ex As Exception When Not TypeOf ex Is IOException
                End Try

                DirectoryNotFoundFlag(i) = False

            Catch ex As DirectoryNotFoundException
                ' The flag stays True until the next successful write, so a folder that stays
                ' missing shows one box, not one for every archive cycle.
                If DirectoryNotFoundFlag(i) = False Then
                    DirectoryNotFoundFlag(i) = True
                    ' The message names the folder path so the user can tell which folder is
                    ' missing.
                    MessageBox.Show("周期データ履歴のディレクトリが存在しません(" & DataLogFolderArray(i) & ")")
                End If
            Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is UnauthorizedAccessException
                ' DirectoryNotFoundException derives from IOException, so its Catch must stay
                ' above this one. Other I/O errors, and a folder that may not be written, go to the
                ' LOGMSG window instead of a box.
                CType(Kernel.WindowHashTable("LOGMSG"), LOGMSG).AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss ") & " 周期データ書き込み異常", False)
            End Try
        Next
    End Sub

End Class
