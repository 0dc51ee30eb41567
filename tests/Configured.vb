Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Test helpers: a protocol class made by its configured name, as Kernel.ReadXML makes it, and free
''' loopback ports.
''' </summary>
Module Configured
    Public Function MakeProtocol(Name As String, ParamArray Arguments As Object()) As Protocol
        Return Activator.CreateInstance(Type.GetType("calteza." & Name), Arguments)
    End Function

    Public Function FreeTcpPort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreeTcpPort = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Public Function FreeUdpPort() As Integer
        Using Client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return DirectCast(Client.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function
End Module
