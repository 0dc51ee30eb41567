Imports System.Net
Imports System.Net.Sockets
Imports PlcStandIn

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

''' <summary>
''' A PLC stand-in on a free loopback port for each test, and the connection under test.
''' </summary>
Public MustInherit Class StandInFixture
    Implements IDisposable

    Protected ReadOnly Plc As New FinsServer(0)
    Protected Conn As Protocol

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Disconnect()
        Plc.Stop()
    End Sub
End Class
