Imports DatabaseUpgrade

''' <summary>
''' Job 5: upgrade scripts between two schemas, and the rules they are built by.
''' </summary>
Public Class UpgradeScriptTests

  ''' <summary>
  ''' Wraps one table in a database and names its key constraint PK_ plus the table name, as a
  ''' schema read from a server would carry, so a key change has a name to drop. Empty key and
  ''' column lists are both allowed.
  ''' </summary>
  Private Shared Function OneTable(ByVal strName As String, ByVal astrKeys As String(), ParamArray acColumns As Column()) As Database
    Dim tTable As New Table With {.TableName = strName, .PrimaryKeyConstraint = "PK_" & strName}
    tTable.Columns.AddRange(acColumns)
    tTable.PrimaryKeys.AddRange(astrKeys)
    Dim dResult As New Database
    dResult.Tables.Add(tTable)
    Return dResult
  End Function

  <Fact>
  Public Sub ScriptsAndChangeLogBringCurrentSchemaToTarget()
    ' The current table differs from the target in several ways at once. Name is narrower, and
    ' Status has a smaller size, no nulls and another default. Note differs only in its default,
    ' Email is missing, and the key lacks Name.
    Dim dCurrent As Database = OneTable("Customer", {"Id"},
      New Column With {.FieldName = "Id", .FieldType = "int", .IsIdentity = True},
      New Column With {.FieldName = "Name", .FieldType = "nvarchar", .FieldTypeParam1 = 50},
      New Column With {.FieldName = "Status", .FieldType = "nvarchar", .FieldTypeParam1 = 10, .DefaultValue = "new", .DefaultValueConstraintName = "DF_Status"},
      New Column With {.FieldName = "Note", .FieldType = "nvarchar", .FieldTypeParam1 = 10, .IsNullable = True, .DefaultValue = "-", .DefaultValueConstraintName = "DF_Note"})
    Dim dTarget As Database = SchemaXmlTests.TwoTableSchema()
    dTarget.Tables(0).Columns(1).FieldTypeParam1 = 100
    dTarget.Tables(0).Columns(2).FieldTypeParam1 = 20
    dTarget.Tables(0).Columns(2).DefaultValue = "open"
    dTarget.Tables(0).Columns.Add(New Column With {.FieldName = "Note", .FieldType = "nvarchar", .FieldTypeParam1 = 10, .IsNullable = True, .DefaultValue = "none"})
    dTarget.Tables(0).Columns.Add(New Column With {.FieldName = "Email", .FieldType = "nvarchar", .FieldTypeParam1 = 200, .IsNullable = True})
    dTarget.Tables(0).PrimaryKeys.Add("Name")
    Dim lstChangeLog As New List(Of String)

    Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(dCurrent, dTarget, lstChangeLog)

    ' Here, column changes come in target column order, before added columns, then the key, then
    ' the new table. Status is altered between dropping and re-adding its default. Note's
    ' definition matches, so only its default is replaced. ALTER COLUMN states NULL or NOT NULL
    ' from the target.
    Assert.Equal({
      "ALTER TABLE [Customer] ALTER COLUMN [Name] [NVARCHAR](100) NOT NULL;",
      "ALTER TABLE [Customer] DROP CONSTRAINT [DF_Status];",
      "ALTER TABLE [Customer] ALTER COLUMN [Status] [NVARCHAR](20) NULL;",
      "ALTER TABLE [Customer] ADD DEFAULT 'open' FOR [Status];",
      "ALTER TABLE [Customer] DROP CONSTRAINT [DF_Note];",
      "ALTER TABLE [Customer] ADD DEFAULT 'none' FOR [Note];",
      "ALTER TABLE [Customer] ADD [Email] [NVARCHAR](200) NULL;",
      "ALTER TABLE [Customer] DROP CONSTRAINT [PK_Customer];",
      "ALTER TABLE [Customer] ADD PRIMARY KEY ([Id] ASC, [Name] ASC);",
      "CREATE TABLE [Price] ([Region] [CHAR](2) NOT NULL, [Code] [NVARCHAR](MAX) NOT NULL, [Amount] [DECIMAL](18,2) NOT NULL, PRIMARY KEY CLUSTERED ([Region] ASC, [Code] ASC));"},
      lstScripts)
    ' Altered columns and changed keys are not logged; only the added Email and the created Price
    ' are.
    Assert.Equal({"CUSTOMER.EMAIL", "PRICE"}, lstChangeLog)
    ' Two equal schemas yield an empty list.
    Assert.Empty(Schema.GenerateUpgradeScripts(SchemaXmlTests.TwoTableSchema(), SchemaXmlTests.TwoTableSchema()))
  End Sub

  <Fact>
  Public Sub LocalColumnIsNotNarrowed()
    ' A larger or MAX local size and a nullable local column stay as they are, and money
    ' counts as decimal; a local table the target does not name is left alone.
    Dim dCurrent As Database = OneTable("T", {},
      New Column With {.FieldName = "A", .FieldType = "nvarchar", .FieldTypeParam1 = 100, .IsNullable = True},
      New Column With {.FieldName = "B", .FieldType = "varchar", .FieldTypeParam1 = -1},
      New Column With {.FieldName = "C", .FieldType = "money"})
    ' Other exists only locally and gets no drop script.
    dCurrent.Tables.Add(New Table With {.TableName = "Other"})
    ' Target names are lower-case, so tables and columns match ignoring case. A (nullable, 100)
    ' stays over a 50 target, B's MAX stays over 8000, and money matches decimal(19,4).
    Dim dTarget As Database = OneTable("t", {},
      New Column With {.FieldName = "a", .FieldType = "nvarchar", .FieldTypeParam1 = 50},
      New Column With {.FieldName = "b", .FieldType = "varchar", .FieldTypeParam1 = 8000},
      New Column With {.FieldName = "c", .FieldType = "decimal", .FieldTypeParam1 = 19, .FieldTypeParam2 = 4})

    Assert.Empty(Schema.GenerateUpgradeScripts(dCurrent, dTarget))
  End Sub

  <Fact>
  Public Sub ColumnDefinitionChangesAreAltered()
    ' Another type, identity on one side only, or a narrower local size each alter the column;
    ' a bound default is dropped first and created again.
    Dim dCurrent As Database = OneTable("T", {},
      New Column With {.FieldName = "A", .FieldType = "int", .DefaultValue = "0", .DefaultValueConstraintName = "DF_A"},
      New Column With {.FieldName = "B", .FieldType = "int", .IsIdentity = True},
      New Column With {.FieldName = "C", .FieldType = "decimal", .FieldTypeParam1 = 10, .FieldTypeParam2 = 2})
    Dim dTarget As Database = OneTable("T", {},
      New Column With {.FieldName = "A", .FieldType = "bigint", .DefaultValue = "0"},
      New Column With {.FieldName = "B", .FieldType = "int"},
      New Column With {.FieldName = "C", .FieldType = "decimal", .FieldTypeParam1 = 10, .FieldTypeParam2 = 4})

    ' For A, the alter comes only after DF_A is gone, since SQL Server refuses to alter a column a
    ' default constraint depends on, and a new unnamed default follows. The altered B carries no
    ' IDENTITY clause. C is altered for scale alone, 2 against 4, with precision 10 on both sides.
    Assert.Equal({
      "ALTER TABLE [T] DROP CONSTRAINT [DF_A];",
      "ALTER TABLE [T] ALTER COLUMN [A] [BIGINT] NOT NULL;",
      "ALTER TABLE [T] ADD DEFAULT '0' FOR [A];",
      "ALTER TABLE [T] ALTER COLUMN [B] [INT] NOT NULL;",
      "ALTER TABLE [T] ALTER COLUMN [C] [DECIMAL](10,4) NOT NULL;"},
      Schema.GenerateUpgradeScripts(dCurrent, dTarget))
  End Sub

  <Fact>
  Public Sub PrimaryKeysCompareAsSetsIgnoringCase()
    ' Keys compare as sets ignoring case, so Id, Code against code, ID gives nothing. A different
    ' set drops the old constraint and adds the new key. An empty target only drops, and an empty
    ' current only adds, with no drop although PK_T is set.
    Dim dCurrent As Database = OneTable("T", {"Id", "Code"})
    Assert.Empty(Schema.GenerateUpgradeScripts(dCurrent, OneTable("T", {"code", "ID"})))
    Assert.Equal({"ALTER TABLE [T] DROP CONSTRAINT [PK_T];", "ALTER TABLE [T] ADD PRIMARY KEY ([Id] ASC);"},
                 Schema.GenerateUpgradeScripts(dCurrent, OneTable("T", {"Id"})))
    Assert.Equal({"ALTER TABLE [T] DROP CONSTRAINT [PK_T];"}, Schema.GenerateUpgradeScripts(dCurrent, OneTable("T", {})))
    Assert.Equal({"ALTER TABLE [T] ADD PRIMARY KEY ([Id] ASC);"}, Schema.GenerateUpgradeScripts(OneTable("T", {}), OneTable("T", {"Id"})))
  End Sub

  <Fact>
  Public Sub AddedColumnsAndTablesEscapeNamesAndDefaults()
    ' NOT NULL goes with a default or an identity only when a column is added, since the table may
    ' have rows.
    Dim dTarget As Database = OneTable("a]b", {"x]y"},
      New Column With {.FieldName = "x]y", .FieldType = "int", .IsIdentity = True},
      New Column With {.FieldName = "Who", .FieldType = "nvarchar", .FieldTypeParam1 = 20, .DefaultValue = "O'Brien"},
      New Column With {.FieldName = "Plain", .FieldType = "int"})

    ' Names are bracketed with ] doubled, and the quote in the default is doubled. Inside CREATE
    ' TABLE every column, Plain included, is NOT NULL as the target says.
    Assert.Equal({"CREATE TABLE [a]]b] ([x]]y] [INT] NOT NULL IDENTITY(1,1), [Who] [NVARCHAR](20) NOT NULL DEFAULT 'O''Brien', [Plain] [INT] NOT NULL, PRIMARY KEY CLUSTERED ([x]]y] ASC));"},
                 Schema.GenerateUpgradeScripts(New Database, dTarget))
    ' The key x]y already matches, so only columns are added. Plain has neither a default nor an
    ' identity, so it is added as NULL.
    Assert.Equal({"ALTER TABLE [a]]b] ADD [x]]y] [INT] NOT NULL IDENTITY(1,1);", "ALTER TABLE [a]]b] ADD [Who] [NVARCHAR](20) NOT NULL DEFAULT 'O''Brien';",
                  "ALTER TABLE [a]]b] ADD [Plain] [INT] NULL;"},
                 Schema.GenerateUpgradeScripts(OneTable("a]b", {"x]y"}), dTarget))
  End Sub

End Class
