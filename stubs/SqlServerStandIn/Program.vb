' Starts the SQL Server stand-in: SqlServerStandIn PORT DBFILE
Module Program
    Sub Main(args As String())
        TdsServer.Start(CInt(args(0)), args(1))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0) & ", data in " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
