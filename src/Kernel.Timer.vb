Imports System.Threading

Partial Public Class Kernel
    ''' <summary>
    ''' The timer thread that New starts. It wakes every TicksMilliSecond, raises DataAcquisition
    ''' every AcquisitionCycleMilliSecond and Archive every ArchiveCycleMilliSecond.
    ''' </summary>
    Private Sub TimerThreadTask()
        Dim AcquisitionElapsed As Integer = 0
        Dim ArchiveElapsed As Integer = 0
        Do
            Thread.Sleep(TicksMilliSecond)
            AcquisitionElapsed += TicksMilliSecond
            ArchiveElapsed += TicksMilliSecond
            If AcquisitionElapsed >= AcquisitionCycleMilliSecond Then AcquisitionElapsed = 0 : em.DataAcquisition()
            If ArchiveElapsed >= ArchiveCycleMilliSecond Then ArchiveElapsed = 0 : em.Archive()
        Loop
    End Sub
End Class
