Imports System.Windows

''' <summary>
''' Polls every active controller, tracks each one's connection state across calls, then evaluates
''' logical items and calculated values from the data just read.
''' </summary>
Public Class DataAcquisition
    ''' <summary>
    ''' Connection state from the previous call, per controller: 1 means lost, any other value means
    ''' connected. Starting at -1 makes the first failure log, and turns the indicator red.
    ''' </summary>
    Dim ErrFlagPre() As Integer
    Dim Kernel As Kernel
    Sub New(em As EventManager, Kernel As Kernel)
        Me.Kernel = Kernel
        ReDim ErrFlagPre(Kernel.PlcArray.GetLength(0) - 1)
        AddHandler em.evtDataAcquisition, AddressOf DataAcquisition
        ' Initialize
        For Count1 = 0 To Kernel.PlcArray.GetLength(0) - 1
            ErrFlagPre(Count1) = -1
        Next
    End Sub
    ' ----- Sub ----- '
    Sub DataAcquisition()
        ' ----- 変数定義  ----- '
        ' Mapping value Storing array
        Dim BitMapBuffer(-1) As UInt16
        Dim count4 As Integer = 1
        ' Error check flage
        Dim ErrFlag(Kernel.PlcArray.GetLength(0) - 1) As Integer
        Dim ret As Integer
        Dim num As Integer
        Dim count5 As Integer
        For count1 = 0 To Kernel.PlcArray.GetLength(0) - 1
            ' Check is Conn Array  active
            If Kernel.PlcArray(count1).ActiveFlag = 1 Then
                ErrFlag(count1) = -1 ' check flag pre-initialize 
                ' ----- Read  16bit devices specified bitget array  ----- '
                count5 = 0
                For count2 = 0 To Kernel.PlcArray(count1).SixteenBitsGetQuerryArray.GetLength(0) - 1
                    ' Holding Kernel.Resource(count1) keeps any other code that locks the same
                    ' object off this connection during the read.
                    SyncLock Kernel.Resource(count1)
                        ret = Kernel.PlcArray(count1).Conn.ReadWords(Kernel.PlcArray(count1).SixteenBitsGetQuerryArray(count2).Type, Kernel.PlcArray(count1).SixteenBitsGetQuerryArray(count2).StartAddress, Kernel.PlcArray(count1).SixteenBitsGetQuerryArray(count2).Count, BitMapBuffer)
                    End SyncLock
                    If ret <> 0 Then
                        Dim ErrMsg As String = Kernel.PlcArray(count1).Conn.GetError
                        ' Only these three errors count as connection loss and stop the remaining
                        ' bit queries. Any other error is treated as connected and leaves the
                        ' targets of that query unchanged.
                        If (ErrMsg.Equals("TIMEOUT") Or ErrMsg.Equals("RecvErr") Or ErrMsg.Equals("RecvLengthError")) Then
                            ErrFlag(count1) = 1
                            Exit For
                        Else
                            ErrFlag(count1) = 0
                        End If
                    Else
                        ' count5 runs on across all queries. SixteenBitsGetArray must therefore
                        ' list one entry per item, in query order and then item order.
                        For count3 = 0 To Kernel.PlcArray(count1).SixteenBitsGetQuerryArray(count2).GetItemArray.GetLength(0) - 1
                            Dim data As UInt16
                            ' GetItemArray holds word offsets into the block just read, not device
                            ' addresses.
                            data = BitMapBuffer(Kernel.PlcArray(count1).SixteenBitsGetQuerryArray(count2).GetItemArray(count3))
                            ' Bit count4 goes to Value(count4), least significant bit first. For
                            ' example, &H0005 gives 1 at Value(0) and Value(2), and 0 elsewhere.
                            For count4 = 0 To 15
                                If (data And Math.Pow(2, count4)) = 0 Then
                                    Kernel.PlcArray(count1).SixteenBitsGetArray(count5).Value(count4) = 0
                                Else
                                    Kernel.PlcArray(count1).SixteenBitsGetArray(count5).Value(count4) = 1
                                End If
                            Next
                            count5 = count5 + 1
                        Next
                        ErrFlag(count1) = 0
                    End If
                Next 'count2++

                ' ----- Read specified WordGet Device  ----- '
                count5 = 0
                For count2 = 0 To Kernel.PlcArray(count1).WordGetQuerryArray.GetLength(0) - 1
                    SyncLock Kernel.Resource(count1)
                        ret = Kernel.PlcArray(count1).Conn.ReadWords(Kernel.PlcArray(count1).WordGetQuerryArray(count2).Type, Kernel.PlcArray(count1).WordGetQuerryArray(count2).StartAddress, Kernel.PlcArray(count1).WordGetQuerryArray(count2).Count, BitMapBuffer)
                    End SyncLock
                    If ret <> 0 Then
                        Dim ErrMsg As String = Kernel.PlcArray(count1).Conn.GetError
                        If (ErrMsg.Equals("TIMEOUT") Or ErrMsg.Equals("RecvErr") Or ErrMsg.Equals("RecvLengthError")) Then
                            ErrFlag(count1) = 1
                            Exit For
                        Else
                            ErrFlag(count1) = 0
                        End If
                    Else
                        For count3 = 0 To Kernel.PlcArray(count1).WordGetQuerryArray(count2).GetItemArray.GetLength(0) - 1
                            num = BitMapBuffer(Kernel.PlcArray(count1).WordGetQuerryArray(count2).GetItemArray(count3))
                            ' Reads the unsigned word as a signed 16-bit value. For example,
                            ' &HFFFF (65535) becomes -1 and &H8000 becomes -32768.
                            If num >= &H8000 Then
                                num = num - 65536
                            End If
                            Kernel.PlcArray(count1).WordGetArray(count5).Value = num
                            count5 = count5 + 1
                        Next
                        ErrFlag(count1) = 0
                    End If
                Next 'count2++

                ' ----- Connection Check  ----- '
                If ErrFlag(count1) = 1 Then
                    If ErrFlag(count1) <> ErrFlagPre(count1) Then
                        Dim LOGMSG As LOGMSG = Kernel.GetWindow(Of LOGMSG)("LOGMSG")
                        LOGMSG.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss") + " Connection failed. Re-connect at intervals of " + Kernel.AcquisitionCycleMilliSecond.ToString() + "msec...(" + Kernel.PlcArray(count1).Name + ")", True)
                        ' ComStatus or any of its entries may be Nothing. The style is changed
                        ' only where a label exists.
                        If Kernel.ComStatus IsNot Nothing Then
                            If Kernel.ComStatus(count1) IsNot Nothing Then
                                Kernel.ChangeStyle(Kernel.ComStatus(count1), "LabelWithContentRedBlink")
                            End If
                        End If
                    End If
                    ErrFlagPre(count1) = ErrFlag(count1)
                    ' re-connect
                    Kernel.PlcArray(count1).Conn.Disconnect() ' connection release
                    Kernel.PlcArray(count1).Conn.Connect() ' connect
                Else
                    If ErrFlag(count1) <> ErrFlagPre(count1) Then
                        Dim LOGMSG As LOGMSG = Kernel.GetWindow(Of LOGMSG)("LOGMSG")
                        LOGMSG.AddMsg(DateTime.Now.ToString("yyyyMMdd HH:mm:ss") + " Connected! (" + Kernel.PlcArray(count1).Name + ")", True)
                        If Kernel.ComStatus IsNot Nothing Then
                            If Kernel.ComStatus(count1) IsNot Nothing Then
                                Kernel.ChangeStyle(Kernel.ComStatus(count1), "LabelWithContentGreen")
                            End If
                        End If
                    End If
                    ' ----- Mapping bit change point(for read)  ----- '
                    For count2 = 0 To Kernel.PlcArray(count1).SixteenBitsGetArray.GetLength(0) - 1
                        For count3 = 0 To Kernel.PlcArray(count1).SixteenBitsGetArray(count2).BitGetArray.GetLength(0) - 1
                            Kernel.PlcArray(count1).SixteenBitsGetArray(count2).BitGetArray(count3).Value = Kernel.PlcArray(count1).SixteenBitsGetArray(count2).Value(Kernel.PlcArray(count1).SixteenBitsGetArray(count2).BitGetArray(count3).BitNum)
                        Next
                    Next
                    ErrFlagPre(count1) = ErrFlag(count1)
                End If
            End If
        Next 'count1++

        ' ----- Logical item calculation   ----- '
        For count4 = 0 To Kernel.LogicalItemArray.GetLength(0) - 1
            Dim Flag As Integer = -1
            For count5 = 0 To Kernel.LogicalItemArray(count4).BitItemArray.GetLength(0) - 1
                ' DeviceId indexes both ErrFlag and PlcArray, so it must lie within PlcArray.
                If ErrFlag(Kernel.LogicalItemArray(count4).BitItemArray(count5).BitArrayId.DeviceId) = 1 Then
                    Flag = 1
                    Exit For
                End If
                Kernel.LogicalItemArray(count4).BitItemArray(count5).Value = Kernel.PlcArray(Kernel.LogicalItemArray(count4).BitItemArray(count5).BitArrayId.DeviceId).SixteenBitsGetArray(Kernel.LogicalItemArray(count4).BitItemArray(count5).BitArrayId.SixteenBitsGetID).BitGetArray(Kernel.LogicalItemArray(count4).BitItemArray(count5).BitArrayId.BitGetID).Value
            Next
            ' If any bit's controller failed, every bit of the item is set to -1. This includes
            ' bits that were already copied before the failed one.
            If Flag = 1 Then
                For count5 = 0 To Kernel.LogicalItemArray(count4).BitItemArray.GetLength(0) - 1
                    Kernel.LogicalItemArray(count4).BitItemArray(count5).Value = -1
                Next
            End If
            Kernel.LogicalItemArray(count4).Show()
        Next

        ' ----- Data allocation  ----- '
        ' WordGetArray
        For count3 = 0 To Kernel.RealDataArray.GetLength(0) - 1
            ' An item with no arguments gets an empty array and is still calculated.
            Dim args(Kernel.RealDataArray(count3).Calculation.Argument.GetLength(0) - 1) As Double
            Dim Err As Integer = -1
            For count2 = 0 To args.GetLength(0) - 1
                If Kernel.RealDataArray(count3).Calculation.Argument(count2).Type = "WordGet" Then
                    If ErrFlag(Kernel.RealDataArray(count3).Calculation.Argument(count2).DeviceId) = 1 Then
                        Err = 1
                        Exit For
                    End If
                    args(count2) = Kernel.PlcArray(Kernel.RealDataArray(count3).Calculation.Argument(count2).DeviceId).WordGetArray(Kernel.RealDataArray(count3).Calculation.Argument(count2).Id).Value
                ElseIf Kernel.RealDataArray(count3).Calculation.Argument(count2).Type = "RealData" Then
                    ' This reads whatever CalData holds now. Entries earlier in RealDataArray give
                    ' this call's value, later ones the previous call's. It is not checked against
                    ' ErrFlag, so a CalDataUnknown value passes through as a number.
                    args(count2) = Kernel.RealDataArray(Kernel.RealDataArray(count3).Calculation.Argument(count2).Id).CalData
                Else
                    ' The message appears on every call, and this argument stays 0.
                    MessageBox.Show("Illeagal Value or RealDataArray(count3).Calculation.Argument(count2).Type: " + Kernel.RealDataArray(count3).Calculation.Argument(count2).Type)
                End If
            Next

            ' One failed WordGet controller is enough to store CalDataUnknown instead of
            ' calculating.
            If Err = 1 Then
                Kernel.RealDataArray(count3).CalData = Kernel.RealDataArray(count3).CalDataUnknown
            Else
                Kernel.RealDataArray(count3).Calc(args)
            End If
            Kernel.RealDataArray(count3).Show()
        Next 'count3++
    End Sub
End Class
