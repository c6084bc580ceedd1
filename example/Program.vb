' The library's example. With a connection string it prints the database's schema as XML; with a
' schema file too, it upgrades the database to that schema in one transaction.
Module Program

  Function Main(ByVal astrArgs As String()) As Integer
    Dim scConnection As SqlConnection = Nothing
    Try
      ' Only one or two arguments build a connection. Any other count leaves scConnection Nothing,
      ' and so does a malformed string, which SqlConnection rejects with ArgumentException; both
      ' cases then reach the usage line below.
      If astrArgs.Length = 1 OrElse astrArgs.Length = 2 Then scConnection = New SqlConnection(astrArgs(0))
    Catch ex As ArgumentException
      ' Not a connection string: the usage line follows.
    End Try
    ' Returns exit code 2 for bad usage, which the caller can tell apart from 1 for a database
    ' error and 0 for success.
    If scConnection Is Nothing OrElse (astrArgs.Length = 2 AndAlso Not File.Exists(astrArgs(1))) Then
      Console.Error.WriteLine("usage: dotnet run --project example -- ""<connection string>"" [<schema.xml>]")
      Return 2
    End If

    Using scConnection
      Dim stTransaction As SqlTransaction = Nothing
      Try
        scConnection.Open()
        ' Reading and upgrading both run inside this one transaction, so an upgrade is committed
        ' whole or not at all.
        stTransaction = scConnection.BeginTransaction()
        If astrArgs.Length = 1 Then
          Console.WriteLine(Schema.SaveSchemaXmlString(Schema.GetDatabaseSchema(scConnection, stTransaction)))
        Else
          Upgrade(scConnection, stTransaction, astrArgs(1))
        End If
        stTransaction.Commit()
        Return 0
      Catch ex As SqlException
        Console.Error.WriteLine("Database error: " & ex.Message)
        ' stTransaction is still Nothing when Open or BeginTransaction failed, and then there is
        ' nothing to roll back.
        If stTransaction IsNot Nothing Then stTransaction.Rollback()
        Return 1
      End Try
    End Using
  End Function

  Private Sub Upgrade(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strSchemaFile As String)
    Dim lstChangeLog As New List(Of String)
    ' lstChangeLog is handed to GenerateUpgradeScripts and is only printed here, after that call
    ' returns.
    Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(scConnection, stTransaction, Schema.LoadSchemaFromFile(strSchemaFile), lstChangeLog)
    ' Returning early still lets Main commit, and that commit is of an empty transaction.
    If lstScripts.Count = 0 Then
      Console.WriteLine("The database already has this schema: nothing to do.")
      Return
    End If

    For Each strChange As String In lstChangeLog
      Console.WriteLine("new: " & strChange)
    Next
    For Each strScript As String In lstScripts
      Console.WriteLine(strScript)
      ' Each script runs on the shared transaction in list order. A failing script raises
      ' SqlException, which Main catches and answers by rolling back every earlier script.
      Using scCommand As New SqlCommand(strScript, scConnection, stTransaction)
        scCommand.ExecuteNonQuery()
      End Using
    Next
    Console.WriteLine($"{lstScripts.Count} scripts run; committing.")
  End Sub

End Module
