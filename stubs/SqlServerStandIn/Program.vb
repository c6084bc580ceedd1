' A stand-in for SQL Server, for running the library here, where SQL Server can't be had. It speaks
' enough TDS on 127.0.0.1 for System.Data.SqlClient, accepts any login, and keeps one database in
' memory: the statements the library writes and the catalog queries it reads. It is not SQL Server.
Module Program

  Sub Main(ByVal astrArgs As String())
    Dim intPort As Integer
    If astrArgs.Length <> 1 OrElse Not Integer.TryParse(astrArgs(0), intPort) Then
      Console.Error.WriteLine("usage: dotnet run --project stubs/SqlServerStandIn -- <port>")
      Environment.Exit(2)
    End If

    Dim tsServer As New TdsServer(intPort)
    tsServer.Start()
    Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{tsServer.Port}")
    Thread.Sleep(Timeout.Infinite)
  End Sub

End Module
