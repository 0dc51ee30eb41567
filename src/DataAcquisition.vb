' Runs one acquisition pass each time the event manager raises evtDataAcquisition. For each active
' PLC it reads bitmap and word query ranges over that PLC's connection, then unpacks them into
' per-bit values and signed 16-bit words. It keeps a per-device error flag and compares it with
' the previous pass, so it logs and restyles the status label only when a device changes between
' connected and failed. Failed devices are disconnected and reconnected. Next it fills logical
' items from mapped bits and computes real data from words or other real data, marking results
' unknown when a device they depend on failed this pass.
Imports System.Windows

Public Class DataAcquisition
    ''' <summary>
    ''' Previous pass's flag per device: -1 before the first check, 0 for connected, 1 for failed.
    ''' Each pass compares against it so messages fire only on a change.
    ''' </summary>
    Dim ErrFlagPre() As Integer
    Dim Kernel As Kernel
    Sub New(em As EventManager, Kernel As Kernel)
        Me.Kernel = Kernel
        ' Sized from PlcArray here once, so every later DeviceID index assumes PlcArray keeps this
        ' length.
        ReDim ErrFlagPre(Kernel.PlcArray.GetLength(0) - 1)
        ' Each call to EventManager.DataAcquisition runs one full pass synchronously on the
        ' caller's thread.
        AddHandler em.evtDataAcquisition, AddressOf DataAcquisition
        ' Initialize
        For DeviceID = 0 To Kernel.PlcArray.GetLength(0) - 1
            ' Starting at -1 makes the first pass log either "Connected!" or the failure message,
            ' since both 0 and 1 differ from it.
            ErrFlagPre(DeviceID) = -1
        Next
    End Sub
    ' ----- Sub ----- '
    Sub DataAcquisition()
        ' ----- 変数定義  ----- '
        ' Mapping value Storing array
        Dim BitMapBuffer(-1) As UInt16
        ' Error check flage
        Dim ErrFlag(Kernel.PlcArray.GetLength(0) - 1) As Integer
        Dim ret As Integer
        Dim num As Integer
        Dim EntryID As Integer
        For DeviceID = 0 To Kernel.PlcArray.GetLength(0) - 1
            ' Check is Conn Array  active
            If Kernel.PlcArray(DeviceID).ActiveFlag = 1 Then
                ' If the device has no queries at all, the flag stays -1. That takes the connected
                ' branch without logging while ErrFlagPre is also -1.
                ErrFlag(DeviceID) = -1 ' check flag pre-initialize 
                ' ----- Read  16bit devices specified bitget array  ----- '
                EntryID = 0
                For QuerryID = 0 To Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray.GetLength(0) - 1
                    ' Holding Kernel.Resource(DeviceID) keeps any other code that locks the same
                    ' object off this connection during the read.
                    SyncLock Kernel.Resource(DeviceID)
                        ' Items below index into BitMapBuffer after this call, and a nonzero ret
                        ' is treated as a failed read.
                        ret = Kernel.PlcArray(DeviceID).Conn.ReadWords(Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray(QuerryID).Type, Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray(QuerryID).StartAddress, Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray(QuerryID).Count, BitMapBuffer)
                    End SyncLock
                    If ret <> 0 Then
                        Dim ErrMsg As String = Kernel.PlcArray(DeviceID).Conn.GetError
                        ' Only these three error texts count as a lost link: they abort the
                        ' remaining bitmap queries and lead to a reconnect. Any other error sets
                        ' 0, so the device counts as connected and this query's entries keep their
                        ' old values.
                        If (ErrMsg.Equals("TIMEOUT") Or ErrMsg.Equals("RecvErr") Or ErrMsg.Equals("RecvLengthError")) Then
                            ErrFlag(DeviceID) = 1
                            Exit For
                        Else
                            ErrFlag(DeviceID) = 0
                        End If
                    Else
                        ' EntryID runs on across all queries. SixteenBitsGetArray must therefore
                        ' list one entry per item, in query order and then item order.
                        For ItemID = 0 To Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray(QuerryID).GetItemArray.GetLength(0) - 1
                            Dim data As UInt16
                            ' GetItemArray holds word offsets into this query's buffer; the
                            ' unpacked result goes to the running EntryID slot.
                            data = BitMapBuffer(Kernel.PlcArray(DeviceID).SixteenBitsGetQuerryArray(QuerryID).GetItemArray(ItemID))
                            ' Bit BitNo goes to Value(BitNo), least significant bit first. For
                            ' example, &H0005 gives 1 at Value(0) and Value(2), and 0 elsewhere.
                            For BitNo = 0 To 15
                                If (data And Math.Pow(2, BitNo)) = 0 Then
                                    Kernel.PlcArray(DeviceID).SixteenBitsGetArray(EntryID).Value(BitNo) = 0
                                Else
                                    Kernel.PlcArray(DeviceID).SixteenBitsGetArray(EntryID).Value(BitNo) = 1
                                End If
                            Next
                            EntryID = EntryID + 1
                        Next
                        ErrFlag(DeviceID) = 0
                    End If
                Next 'QuerryID++

                ' ----- Read specified WordGet Device  ----- '
                EntryID = 0
                ' This loop runs even when the bitmap loop ended with 1. Each query result
                ' overwrites ErrFlag, so the device's final flag comes from whichever query ran
                ' last.
                For QuerryID = 0 To Kernel.PlcArray(DeviceID).WordGetQuerryArray.GetLength(0) - 1
                    SyncLock Kernel.Resource(DeviceID)
                        ret = Kernel.PlcArray(DeviceID).Conn.ReadWords(Kernel.PlcArray(DeviceID).WordGetQuerryArray(QuerryID).Type, Kernel.PlcArray(DeviceID).WordGetQuerryArray(QuerryID).StartAddress, Kernel.PlcArray(DeviceID).WordGetQuerryArray(QuerryID).Count, BitMapBuffer)
                    End SyncLock
                    If ret <> 0 Then
                        Dim ErrMsg As String = Kernel.PlcArray(DeviceID).Conn.GetError
                        If (ErrMsg.Equals("TIMEOUT") Or ErrMsg.Equals("RecvErr") Or ErrMsg.Equals("RecvLengthError")) Then
                            ErrFlag(DeviceID) = 1
                            Exit For
                        Else
                            ErrFlag(DeviceID) = 0
                        End If
                    Else
                        For ItemID = 0 To Kernel.PlcArray(DeviceID).WordGetQuerryArray(QuerryID).GetItemArray.GetLength(0) - 1
                            ' num is an Integer loaded from an unsigned 16-bit word, so it starts
                            ' in 0..65535.
                            num = BitMapBuffer(Kernel.PlcArray(DeviceID).WordGetQuerryArray(QuerryID).GetItemArray(ItemID))
                            ' Two's-complement reinterpretation: &HFFFE (65534) becomes 65534 -
                            ' 65536 = -2, while &H7FFF stays 32767.
                            If num >= &H8000 Then
                                num = num - 65536
                            End If
                            Kernel.PlcArray(DeviceID).WordGetArray(EntryID).Value = num
                            EntryID = EntryID + 1
                        Next
                        ErrFlag(DeviceID) = 0
                    End If
                Next 'QuerryID++

                ' ----- Connection Check  ----- '
                If ErrFlag(DeviceID) = 1 Then
                    If ErrFlag(DeviceID) <> ErrFlagPre(DeviceID) Then
                        Dim LOGMSG As LOGMSG = Kernel.GetWindow(Of LOGMSG)("LOGMSG")
                        LOGMSG.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss") + " Connection failed. Re-connect at intervals of " + Kernel.AcquisitionCycleMilliSecond.ToString() + "msec...(" + Kernel.PlcArray(DeviceID).Name + ")", True)
                        ' Both the label array and the device's own label are checked for Nothing
                        ' before restyling.
                        If Kernel.ComStatus IsNot Nothing Then
                            If Kernel.ComStatus(DeviceID) IsNot Nothing Then
                                Kernel.ChangeStyle(Kernel.ComStatus(DeviceID), "LabelWithContentRedBlink")
                            End If
                        End If
                    End If
                    ' Recorded before reconnecting; the next pass's reads show whether Connect
                    ' worked, because its result isn't checked here.
                    ErrFlagPre(DeviceID) = ErrFlag(DeviceID)
                    ' re-connect
                    Kernel.PlcArray(DeviceID).Conn.Disconnect() ' connection release
                    Kernel.PlcArray(DeviceID).Conn.Connect() ' connect
                Else
                    ' Covers 1 to 0 and -1 to 0; a device with no queries stays at -1 and never
                    ' logs here.
                    If ErrFlag(DeviceID) <> ErrFlagPre(DeviceID) Then
                        Dim LOGMSG As LOGMSG = Kernel.GetWindow(Of LOGMSG)("LOGMSG")
                        LOGMSG.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss") + " Connected! (" + Kernel.PlcArray(DeviceID).Name + ")", True)
                        If Kernel.ComStatus IsNot Nothing Then
                            If Kernel.ComStatus(DeviceID) IsNot Nothing Then
                                Kernel.ChangeStyle(Kernel.ComStatus(DeviceID), "LabelWithContentGreen")
                            End If
                        End If
                    End If
                    ' ----- Mapping bit change point(for read)  ----- '
                    For SixteenBitsGetID = 0 To Kernel.PlcArray(DeviceID).SixteenBitsGetArray.GetLength(0) - 1
                        For BitGetID = 0 To Kernel.PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).BitGetArray.GetLength(0) - 1
                            Kernel.PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).BitGetArray(BitGetID).Value = Kernel.PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).Value(Kernel.PlcArray(DeviceID).SixteenBitsGetArray(SixteenBitsGetID).BitGetArray(BitGetID).BitNum)
                        Next
                    Next
                    ErrFlagPre(DeviceID) = ErrFlag(DeviceID)
                End If
            End If
        Next 'DeviceID++

        ' ----- Logical item calculation   ----- '
        For LogicalItemID = 0 To Kernel.LogicalItemArray.GetLength(0) - 1
            Dim Flag As Integer = -1
            For BitItemID = 0 To Kernel.LogicalItemArray(LogicalItemID).BitItemArray.GetLength(0) - 1
                ' Inactive devices keep ErrFlag at its default 0, so their stale bits are still
                ' copied.
                If ErrFlag(Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).BitArrayId.DeviceId) = 1 Then
                    Flag = 1
                    Exit For
                End If
                Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).Value = Kernel.PlcArray(Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).BitArrayId.DeviceId).SixteenBitsGetArray(Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).BitArrayId.SixteenBitsGetID).BitGetArray(Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).BitArrayId.BitGetID).Value
            Next
            If Flag = 1 Then
                For BitItemID = 0 To Kernel.LogicalItemArray(LogicalItemID).BitItemArray.GetLength(0) - 1
                    ' Overwrites bits already copied before the Exit For too, so the whole item
                    ' reads as unknown.
                    Kernel.LogicalItemArray(LogicalItemID).BitItemArray(BitItemID).Value = -1
                Next
            End If
            Kernel.LogicalItemArray(LogicalItemID).Show()
        Next

        ' ----- Data allocation  ----- '
        ' WordGetArray
        For RealDataID = 0 To Kernel.RealDataArray.GetLength(0) - 1
            ' An empty argument list gives a zero-length array, and Calc is still called with it.
            Dim args(Kernel.RealDataArray(RealDataID).Calculation.Argument.GetLength(0) - 1) As Double
            Dim Err As Integer = -1
            For ArgumentID = 0 To args.GetLength(0) - 1
                If Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).Type = "WordGet" Then
                    ' Only WordGet arguments check device failure; RealData arguments pass on
                    ' whatever CalData holds, including CalDataUnknown.
                    If ErrFlag(Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).DeviceId) = 1 Then
                        Err = 1
                        Exit For
                    End If
                    args(ArgumentID) = Kernel.PlcArray(Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).DeviceId).WordGetArray(Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).Id).Value
                ElseIf Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).Type = "RealData" Then
                    args(ArgumentID) = Kernel.RealDataArray(Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).Id).CalData
                Else
                    ' An unrecognised type shows a modal box on every pass and leaves that
                    ' argument at 0.
                    MessageBox.Show("Illeagal Value or RealDataArray(count3).Calculation.Argument(count2).Type: " + Kernel.RealDataArray(RealDataID).Calculation.Argument(ArgumentID).Type)
                End If
            Next

            If Err = 1 Then
                ' One failed device among the WordGet arguments skips Calc and stores the entry's
                ' unknown value instead.
                Kernel.RealDataArray(RealDataID).CalData = Kernel.RealDataArray(RealDataID).CalDataUnknown
            Else
                Kernel.RealDataArray(RealDataID).Calc(args)
            End If
            Kernel.RealDataArray(RealDataID).Show()
        Next 'RealDataID++
    End Sub
End Class
