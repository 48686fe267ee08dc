' SQL Server stand-in (not a real SQL Server): start it with a port and a T-SQL schema script.
' It listens on 127.0.0.1 only and runs until it is stopped.
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe <port> <schema.sql>")
            Environment.Exit(2)
        End If
        Dim server As New TdsServer(Integer.Parse(args(0)), args(1))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
