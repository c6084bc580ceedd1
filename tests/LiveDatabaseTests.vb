Imports DatabaseUpgrade

''' <summary>
''' Jobs 3 and 4, through the real client against the SQL Server stand-in from stubs/, started on a
''' free loopback port for each test.
''' </summary>
Public Class LiveDatabaseTests
  Implements IDisposable

  ''' <summary>
  ''' Port 0 lets the server take a free loopback port, which is read back through Port. xUnit
  ''' builds a new class instance per test, so each test gets its own server, started in the
  ''' constructor and stopped in Dispose.
  ''' </summary>
  Private ReadOnly tsServer As New SqlServerStandIn.TdsServer(0)

  Public Sub New()
    tsServer.Start()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    tsServer.Stop()
  End Sub

  Private Function Open() As SqlConnection
    Dim scConnection As New SqlConnection($"Server=127.0.0.1,{tsServer.Port};Database=master;User ID=test;Password=test;Encrypt=false")
    scConnection.Open()
    Return scConnection
  End Function

  ''' <summary>
  ''' SqlClient rejects a command on a connection with an open local transaction unless that
  ''' transaction is passed, so every statement goes through here with it.
  ''' </summary>
  Private Shared Sub Run(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strSql As String)
    Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' The tables cover bracketed names, a name with a space, MAX and precision types, a default and
  ''' a DATETIME2 with no precision. They also cover a key listed in another order than its columns
  ''' and a table with no key. The second call sends two statements in one batch.
  ''' </summary>
  Private Shared Sub CreateTables(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    Run(scConnection, stTransaction, "CREATE TABLE Customer (Id INT NOT NULL IDENTITY(1,1), [Name] NVARCHAR(50) NOT NULL, Notes nvarchar(MAX), " &
        "Balance DECIMAL(18,2) NOT NULL, Status NVARCHAR(10) NULL DEFAULT 'abc', Created DATETIME2, PRIMARY KEY CLUSTERED (Id))")
    Run(scConnection, stTransaction, "CREATE TABLE [Order Line] ([OrderId] [INT] NOT NULL, [Line] [INT] NOT NULL, PRIMARY KEY ([Line], [OrderId]));" &
        "CREATE TABLE Other (Id INT)")
  End Sub

  <Fact>
  Public Sub GetDatabaseSchemaReadsTheTablesOfTheDatabase()
    Using scConnection As SqlConnection = Open()
      Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
        CreateTables(scConnection, stTransaction)

        Dim dSchema As Database = Schema.GetDatabaseSchema(scConnection, stTransaction)

        ' Reading back lower-cases types, stores MAX as -1 and fills in DATETIME2's default
        ' precision of 7. It strips the quotes from the default 'abc' and keeps key columns in
        ' constraint order (Line,OrderId) rather than column order.
        Assert.Equal("Customer key(Id)" & vbLf &
                     "  Id int   null=False id=True default=-" & vbLf &
                     "  Name nvarchar 50  null=False id=False default=-" & vbLf &
                     "  Notes nvarchar -1  null=True id=False default=-" & vbLf &
                     "  Balance decimal 18 2 null=False id=False default=-" & vbLf &
                     "  Status nvarchar 10  null=True id=False default=abc" & vbLf &
                     "  Created datetime2 7  null=True id=False default=-" & vbLf &
                     "Order Line key(Line,OrderId)" & vbLf &
                     "  OrderId int   null=False id=False default=-" & vbLf &
                     "  Line int   null=False id=False default=-" & vbLf &
                     "Other key()" & vbLf &
                     "  Id int   null=True id=False default=-", SchemaXmlTests.Describe(dSchema))
        ' The optional name list limits the read to those tables.
        Assert.Equal({"Order Line"}, Schema.GetDatabaseSchema(scConnection, stTransaction, New List(Of String) From {"Order Line"}).Tables.Select(Function(tTable) tTable.TableName))
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub UpgradeScriptsRunInTheTransactionAndReachTheTarget()
    Dim dTarget As Database
    Dim dBefore As Database
    Using scConnection As SqlConnection = Open()
      Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
        CreateTables(scConnection, stTransaction)
        ' The commit makes the tables visible to the later connection.
        stTransaction.Commit()
      End Using
      ' This transaction only reads and is rolled back on dispose. Reading twice gives a before
      ' copy, whose server-made constraint names the expected scripts quote, and a separate copy
      ' to edit.
      Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
        dBefore = Schema.GetDatabaseSchema(scConnection, stTransaction)
        dTarget = Schema.GetDatabaseSchema(scConnection, stTransaction)
      End Using
    End Using
    ' On Customer, Name widens from 50 to 100, Status's default changes from abc to xyz, and a
    ' nullable Email is added. The Order Line key loses Line, and the Price table is new.
    dTarget.Tables(0).Columns(1).FieldTypeParam1 = 100
    dTarget.Tables(0).Columns(4).DefaultValue = "xyz"
    dTarget.Tables(0).Columns.Add(New Column With {.FieldName = "Email", .FieldType = "nvarchar", .FieldTypeParam1 = 200, .IsNullable = True})
    dTarget.Tables(1).PrimaryKeys.Remove("Line")
    dTarget.Tables.Add(SchemaXmlTests.TwoTableSchema().Tables(1))
    Dim lstChangeLog As New List(Of String)

    Using scConnection As SqlConnection = Open()
      Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
        Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(scConnection, stTransaction, dTarget, lstChangeLog)

        ' Unchanged columns and the Other table produce nothing. A changed default is dropped by
        ' its constraint name and added again without altering the column.
        Assert.Equal({
          "ALTER TABLE [Customer] ALTER COLUMN [Name] [NVARCHAR](100) NOT NULL;",
          $"ALTER TABLE [Customer] DROP CONSTRAINT [{dBefore.Tables(0).Columns(4).DefaultValueConstraintName}];",
          "ALTER TABLE [Customer] ADD DEFAULT 'xyz' FOR [Status];",
          "ALTER TABLE [Customer] ADD [Email] [NVARCHAR](200) NULL;",
          $"ALTER TABLE [Order Line] DROP CONSTRAINT [{dBefore.Tables(1).PrimaryKeyConstraint}];",
          "ALTER TABLE [Order Line] ADD PRIMARY KEY ([OrderId] ASC);",
          "CREATE TABLE [Price] ([Region] [CHAR](2) NOT NULL, [Code] [NVARCHAR](MAX) NOT NULL, [Amount] [DECIMAL](18,2) NOT NULL, PRIMARY KEY CLUSTERED ([Region] ASC, [Code] ASC));"},
          lstScripts)
        ' Only the added column and the new table are logged, upper-cased as TABLE.COLUMN and
        ' TABLE.
        Assert.Equal({"CUSTOMER.EMAIL", "PRICE"}, lstChangeLog)

        ' Scripts run in the transaction they were generated in and are committed only after all
        ' of them succeed.
        For Each strScript As String In lstScripts
          Run(scConnection, stTransaction, strScript)
        Next
        stTransaction.Commit()
      End Using
      Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
        ' A fresh read after the commit must match the target, so no scripts remain.
        Assert.Empty(Schema.GenerateUpgradeScripts(scConnection, stTransaction, dTarget))
      End Using
    End Using
  End Sub

End Class
