' Stand-in for SQL Server: command line entry point.
' mono SqlServerStandIn.exe <port> <dbfile> <user> <password>   (port 0 takes a free one; it listens on 127.0.0.1 only)
Module Program
    Sub Main(args As String())
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <dbfile> <user> <password>")
            Environment.Exit(2)
        End If
        Dim s As New Server(CInt(args(0)), args(1), args(2), args(3))
        s.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & s.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
