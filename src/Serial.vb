Imports System.IO.Ports 'Пространство имён последовательного порта

Public Class Serial

    ''' <summary>
    ''' Connect creates this port; Send, Recv and Close all use it, so Connect must succeed before
    ''' any of them.
    ''' </summary>
    Private port As SerialPort 'Последовательный порт
    Private Const OK As Integer = 0
    Private Const LOG_ERR As Integer = -1
    ''' <summary>
    ''' Holds the message of the last failed Connect; GetError returns it without clearing it.
    ''' </summary>
    Private err As String = ""
    Private Shared Resource1 As New Object

    Public Sub New()

    End Sub


    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Function Connect() As Integer

        Try
            'Открытие последовательного порта
            port = New SerialPort("COM1", 19200, Parity.Even, 7, StopBits.Two) 'Выбор СОМ порта, скорость передачи, проверка на чётность, количество бит передачи и количество стоп бит
            ' Carriage return ends each line, so WriteLine appends CR and ReadLine returns the
            ' text up to the next CR without it.
            port.NewLine = Chr(13)
            port.ReadBufferSize = 1024 * 1
            ' In milliseconds; a ReadLine that waits longer throws TimeoutException, which Recv
            ' turns into the string TIMEOUT.
            port.ReadTimeout = 3000
            port.DtrEnable = True
            port.RtsEnable = True
            port.Open()
            Return OK

        Catch ex As Exception
            ' Any failure, such as a missing or busy COM1, returns -1 and keeps the message for
            ' GetError.
            err = ex.Message
            Return LOG_ERR
        End Try


    End Function


    Public Function GetError() As String
        Return err
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Function Send(ByVal SendData As String) As Integer

        port.WriteLine(SendData)
        Return OK

    End Function

    Public Function Recv() As String

        Dim SC_Res As String

        Try
            SC_Res = port.ReadLine()
            Return SC_Res

        Catch ex As TimeoutException
            ' Only timeouts are caught here; other read errors propagate to the caller.
            Return "TIMEOUT"
        End Try

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------------

    Public Function Close() As Integer

        Try
            port.Close()
            Return OK

        Catch ex As Exception
            ' Also returns -1 when Connect never created the port.
            Return LOG_ERR
        End Try

    End Function

End Class
