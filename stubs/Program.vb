' Starts the PLC stand-in (FinsServer) on 127.0.0.1, on the port given as argument or 9600.
Module Program
    Sub Main(args As String())
        Dim Server As New FinsServer(If(args.Length > 0, Integer.Parse(args(0)), 9600))
        Console.WriteLine("PLC stand-in: FINS/TCP and FINS/UDP on 127.0.0.1:" & Server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
