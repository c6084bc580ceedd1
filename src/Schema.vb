' Converts database schemas between XML and Database objects, reads a live SQL Server schema
' through modDatabase helpers, and turns the gap between a current and a target schema into SQL
' statements. Upgrade generation runs in two steps: AdjustDatabaseSchema derives a required schema
' from the target that never narrows local columns, then BuildDatabaseUpgradeScript diffs the
' current schema against it table by table and column by column. Names are matched ignoring case,
' the first match wins, and every statement gets a trailing semicolon. Tables and columns present
' only in the current schema never get a statement. All members are shared and keep no state
' between calls.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Text
Imports DatabaseUpgrade.modDatabase

Public MustInherit Class Schema

  ''' <summary>
  ''' Every load overload parses its input into an XmlDocument and hands it to Database.Load, so
  ''' malformed input fails with the XmlDocument exception before any table is built.
  ''' </summary>
  Public Shared Function LoadSchema(ByVal xdSchema As XmlDocument) As Database
    LoadSchema = Database.Load(xdSchema)
  End Function

  ''' <summary>
  ''' Takes XML text, whereas LoadSchemaFromFile passes its string to XmlDocument.Load as a path or
  ''' URL.
  ''' </summary>
  Public Shared Function LoadSchemaFromString(ByVal strSchemaXml As String) As Database
    Dim xdSchema As XmlDocument = New XmlDocument
    xdSchema.LoadXml(strSchemaXml)
    LoadSchemaFromString = Database.Load(xdSchema)
  End Function

  Public Shared Function LoadSchema(ByVal sStream As Stream) As Database
    Dim xdSchema As XmlDocument = New XmlDocument
    xdSchema.Load(sStream)
    LoadSchema = Database.Load(xdSchema)
  End Function

  Public Shared Function LoadSchema(ByVal trReader As TextReader) As Database
    Dim xdSchema As XmlDocument = New XmlDocument
    xdSchema.Load(trReader)
    LoadSchema = Database.Load(xdSchema)
  End Function

  Public Shared Function LoadSchema(ByVal xrReader As XmlReader) As Database
    Dim xdSchema As XmlDocument = New XmlDocument
    xdSchema.Load(xrReader)
    LoadSchema = Database.Load(xdSchema)
  End Function

  Public Shared Function LoadSchemaFromFile(ByVal strFile As String) As Database
    Dim xdSchema As XmlDocument = New XmlDocument
    xdSchema.Load(strFile)
    LoadSchemaFromFile = Database.Load(xdSchema)
  End Function

  ''' <summary>
  ''' Each save member builds a fresh document with Database.Save on every call and writes it to the
  ''' chosen target.
  ''' </summary>
  Public Shared Function SaveSchemaXmlDocument(dDatabase As Database) As XmlDocument
    SaveSchemaXmlDocument = dDatabase.Save
  End Function

  Public Shared Function SaveSchemaXmlString(dDatabase As Database) As String
    Dim xdSchema As XmlDocument = dDatabase.Save
    Dim ayBytes As Byte()

    ' The document is written to memory and the bytes decoded as UTF-8, so the string holds the
    ' same text SaveSchema writes to a stream.
    Using msStream As New MemoryStream
      xdSchema.Save(msStream)
      ayBytes = msStream.ToArray
    End Using

    SaveSchemaXmlString = Encoding.UTF8.GetString(ayBytes)
  End Function

  Public Shared Sub SaveSchema(dDatabase As Database, sStream As Stream)
    Dim xdSchema As XmlDocument = dDatabase.Save
    xdSchema.Save(sStream)
  End Sub

  Public Shared Sub SaveSchema(dDatabase As Database, twWriter As TextWriter)
    Dim xdSchema As XmlDocument = dDatabase.Save
    xdSchema.Save(twWriter)
  End Sub

  Public Shared Sub SaveSchema(dDatabase As Database, xwWriter As XmlWriter)
    Dim xdSchema As XmlDocument = dDatabase.Save
    xdSchema.Save(xwWriter)
  End Sub

  Public Shared Sub SaveSchemaToFile(dDatabase As Database, strFile As String)
    Dim xdSchema As XmlDocument = dDatabase.Save
    xdSchema.Save(strFile)
  End Sub

  ''' <summary>
  ''' Reads the live schema inside the given transaction, widens the target against it, then diffs;
  ''' no change log is kept here.
  ''' </summary>
  Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database) As List(Of String)

    Dim dLocal As Database = BuildDatabase(scConnection, stTransaction)
    Dim dRequired As Database = AdjustDatabaseSchema(dLocal, dNewSchema)

    GenerateUpgradeScripts = BuildDatabaseUpgradeScript(dLocal, dRequired, Nothing)

  End Function

  ''' <summary>
  ''' Diffs against an in-memory current schema instead of reading one from a connection.
  ''' </summary>
  Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, ByVal dNewSchema As Database) As List(Of String)

    Dim dRequired As Database = AdjustDatabaseSchema(dCurrentSchema, dNewSchema)

    GenerateUpgradeScripts = BuildDatabaseUpgradeScript(dCurrentSchema, dRequired, Nothing)

  End Function

  ''' <summary>
  ''' When lstChangeLog is given, added tables are appended as TABLE and added columns as
  ''' TABLE.COLUMN, both upper case, while the script is built.
  ''' </summary>
  Public Shared Function GenerateUpgradeScripts(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal dNewSchema As Database, ByVal lstChangeLog As List(Of String)) As List(Of String)

    Dim dLocal As Database = BuildDatabase(scConnection, stTransaction)
    Dim dRequired As Database = AdjustDatabaseSchema(dLocal, dNewSchema)

    GenerateUpgradeScripts = BuildDatabaseUpgradeScript(dLocal, dRequired, lstChangeLog)

  End Function

  Public Shared Function GenerateUpgradeScripts(ByVal dCurrentSchema As Database, dNewSchema As Database, lstChangeLog As List(Of String)) As List(Of String)

    Dim dRequired As Database = AdjustDatabaseSchema(dCurrentSchema, dNewSchema)

    GenerateUpgradeScripts = BuildDatabaseUpgradeScript(dCurrentSchema, dRequired, lstChangeLog)

  End Function

  ' Gets the database schema based on the tables in the current transaction
  Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Database

    Dim lstTables As List(Of String) = modDatabase.GetListOfTables(scConnection, stTransaction)

    Return GetDatabaseSchema(scConnection, stTransaction, lstTables)

  End Function

  Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lstTables As List(Of String)) As Database

    Return GetDatabaseSchema(scConnection, stTransaction, lstTables.ToArray)

  End Function

  ''' <summary>
  ''' Tables are built in array order, one per name, so a repeated name yields a repeated table.
  ''' </summary>
  Public Shared Function GetDatabaseSchema(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal astrTables As String()) As Database

    Dim dResult As Database = New Database
    Dim strTableName As String

    For Each strTableName In astrTables
      dResult.Tables.Add(BuildTable(scConnection, stTransaction, strTableName))
    Next

    Return dResult

  End Function

  ' Compares the tables in two databases to produce the 'most-inclusive' schema possible (ie. with all columns).  Intended for use to upgrade a production database to contain the most-inclusive schema in the event that other environments are not the same as live.
  Public Shared Function CombineSchema(dDatabase1 As Database, dDatabase2 As Database) As Database

    ' Only tables of dDatabase1 appear in the result: a matched table is merged by CombineTables,
    ' an unmatched one is added as the same object, and a table found only in dDatabase2 is left
    ' out.
    Dim dResult As Database = New Database

    For Each tDb1Table In dDatabase1.Tables
      Dim blnTableFound As Boolean = False

      For Each tDb2Table In dDatabase2.Tables
        If tDb2Table.TableName.Equals(tDb1Table.TableName, StringComparison.OrdinalIgnoreCase) Then
          ' Argument order matters: tDb2Table becomes tTable1 and supplies names, types and
          ' defaults of matched columns through CombineColumn, while tDb1Table fixes the table
          ' name, column list and primary keys.
          dResult.Tables.Add(CombineTables(tDb2Table, tDb1Table))
          blnTableFound = True

          Exit For
        End If
      Next

      If Not blnTableFound Then
        dResult.Tables.Add(tDb1Table)
      End If
    Next

    Return dResult

  End Function

  ' Compares the columns in two tables to produce the most inclusive table design possible (ie. it will add columns in one table that do not exist in the other table)
  Private Shared Function CombineTables(tTable1 As Table, tTable2 As Table) As Table

    ' The result lists the columns of tTable2 in their order; a column only in tTable1 is not
    ' carried over, and the primary key constraint name is not copied.
    Dim tResult As New Table

    tResult.TableName = tTable2.TableName

    For Each cDb2Column In tTable2.Columns
      Dim blnColumnFound As Boolean = False

      For Each cDb1Column In tTable1.Columns
        If cDb1Column.FieldName.Equals(cDb2Column.FieldName, StringComparison.OrdinalIgnoreCase) Then
          tResult.Columns.Add(CombineColumn(cDb1Column, cDb2Column))
          blnColumnFound = True

          Exit For
        End If
      Next

      If Not blnColumnFound Then
        tResult.Columns.Add(cDb2Column)
      End If
    Next

    tResult.PrimaryKeys.AddRange(tTable2.PrimaryKeys)

    Return tResult
  End Function

  Private Shared Function CombineColumn(cColumn1 As Column, cColumn2 As Column) As Column

    Dim cResult As New Column

    ' Types are compared as case-sensitive strings, so any difference, even decimal against money,
    ' aborts the whole combine with an exception naming the column.
    If cColumn1.FieldType <> cColumn2.FieldType Then
      Throw New Exception("Field type mismatch on column """ & cColumn1.FieldName & """")
    End If

    cResult.FieldName = cColumn1.FieldName
    cResult.FieldType = cColumn1.FieldType
    cResult.DefaultValue = cColumn1.DefaultValue

    ' Flags merge with OR: if either side allows nulls or is an identity, so does the result.
    If cColumn1.IsNullable OrElse cColumn2.IsNullable Then
      cResult.IsNullable = True
    Else
      cResult.IsNullable = False
    End If

    If cColumn1.IsIdentity OrElse cColumn2.IsIdentity Then
      cResult.IsIdentity = True
    Else
      cResult.IsIdentity = False
    End If

    ' Param1 is set only when cColumn2 has one. A -1 on either side wins over any size; otherwise
    ' the larger value is taken, so cColumn1 50 and cColumn2 100 give 100, and a missing cColumn1
    ' value gives cColumn2's.
    If cColumn2.FieldTypeParam1.HasValue Then
      If cColumn1.FieldTypeParam1.HasValue AndAlso cColumn1.FieldTypeParam1.Value = -1 Then
        cResult.FieldTypeParam1 = cColumn1.FieldTypeParam1.Value
      ElseIf cColumn2.FieldTypeParam1.Value = -1 Then
        cResult.FieldTypeParam1 = cColumn2.FieldTypeParam1.Value
      ElseIf cColumn1.FieldTypeParam1.HasValue AndAlso cColumn1.FieldTypeParam1.Value > cColumn2.FieldTypeParam1.Value Then
        cResult.FieldTypeParam1 = cColumn1.FieldTypeParam1.Value
      Else
        cResult.FieldTypeParam1 = cColumn2.FieldTypeParam1.Value
      End If
    End If

    ' Param2 likewise takes the larger value, 2 against 4 giving 4, and stays unset when cColumn2
    ' has none.
    If cColumn2.FieldTypeParam2.HasValue Then
      If cColumn1.FieldTypeParam2.HasValue AndAlso cColumn1.FieldTypeParam2.Value > cColumn2.FieldTypeParam2.Value Then
        cResult.FieldTypeParam2 = cColumn1.FieldTypeParam2.Value
      Else
        cResult.FieldTypeParam2 = cColumn2.FieldTypeParam2.Value
      End If
    End If

    Return cResult

  End Function

  ' Builds a database object (containing tables, fields and primary key)
  Private Shared Function BuildDatabase(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Database

    Dim lstTables As List(Of String) = modDatabase.GetListOfTables(scConnection, stTransaction)
    Dim strTableName As String
    Dim dResult As New Database

    For Each strTableName In lstTables
      dResult.Tables.Add(BuildTable(scConnection, stTransaction, strTableName))
    Next

    Return dResult

  End Function

  ' Builds the schema for the specified table
  Private Shared Function BuildTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strTableName As String) As Table

    ' Each row of the column DataTable becomes one Column through BuildColumn, in row order;
    ' primary key column names and the constraint name come from separate modDatabase calls.
    Dim dtColumn As DataTable = modDatabase.GetTableColumns(scConnection, stTransaction, strTableName)
    Dim drColumn As DataRow
    Dim tResult As New Table

    tResult.TableName = strTableName

    For Each drColumn In dtColumn.Rows
      tResult.Columns.Add(BuildColumn(drColumn))
    Next

    tResult.PrimaryKeys = modDatabase.GetTablePrimaryKeyColumns(scConnection, stTransaction, strTableName)
    tResult.PrimaryKeyConstraint = modDatabase.GetTablePrimaryKeyConstraint(scConnection, stTransaction, strTableName)

    Return tResult

  End Function

  ' Builds the column definition for the specified column row
  Private Shared Function BuildColumn(ByVal drColumn As DataRow) As Column

    Dim cResult As New Column

    cResult.FieldName = CStr(drColumn("name"))

    ' The lowercased type name decides which of the precision, scale and size row values are
    ' copied; a scale-only type stores its scale in Param1, and types with no parameters leave
    ' both unset.
    Select Case modDatabase.GetColumnTypeParams(CStr(drColumn("datatype")).ToLower)

      Case modDatabase.TypeParams.Precision
        cResult.FieldTypeParam1 = CInt(drColumn("precision"))

      Case modDatabase.TypeParams.PrecisionScale
        cResult.FieldTypeParam1 = CInt(drColumn("precision"))
        cResult.FieldTypeParam2 = CInt(drColumn("scale"))

      Case modDatabase.TypeParams.Scale
        cResult.FieldTypeParam1 = CInt(drColumn("scale"))

      Case modDatabase.TypeParams.Size
        cResult.FieldTypeParam1 = CInt(drColumn("size"))

      Case modDatabase.TypeParams.None
        ' No type parameters

    End Select

    ' Flags are assigned only when the row value is not DBNull; otherwise the Column's initial
    ' values stay.
    If Not drColumn.IsNull("is_nullable") Then
      cResult.IsNullable = CBool(drColumn("is_nullable"))
    End If

    If Not drColumn.IsNull("is_identity") Then
      cResult.IsIdentity = CBool(drColumn("is_identity"))
    End If

    If Not drColumn.IsNull("datatype") Then
      ' Types are stored lowercase so the case-sensitive string comparisons in CompareColumn and
      ' CombineColumn line up for types read from the server.
      cResult.FieldType = CStr(drColumn("datatype")).ToLower
    End If

    If Not drColumn.IsNull("default") Then
      Dim strDefault As String = CStr(drColumn("default"))

      ' SQL Server reports defaults wrapped in parentheses, so one pair is stripped, then one more
      ' pair of parentheses or quotes: "((0))" gives "(0)" then "0", "('abc')" gives "abc", and
      ' "(getdate())" stops at "getdate()".
      If strDefault.StartsWith("(") AndAlso strDefault.EndsWith(")") Then
        strDefault = strDefault.Substring(1, strDefault.Length - 2)
      End If

      ' AndAlso binds tighter than OrElse, so this reads as parentheses OR (quotes AND length at
      ' least 2); the length test keeps a lone quote from reaching Substring with a negative
      ' length.
      If strDefault.StartsWith("(") AndAlso strDefault.EndsWith(")") OrElse strDefault.StartsWith("'") AndAlso strDefault.EndsWith("'") AndAlso strDefault.Length >= 2 Then
        strDefault = strDefault.Substring(1, strDefault.Length - 2)
      End If

      cResult.DefaultValue = strDefault
      cResult.DefaultValueConstraintName = CStr(drColumn("default_constraint"))
    End If

    Return cResult

  End Function

  ' Builds the database upgrade script to make the schema present 'look' like the second database schema
  Private Shared Function BuildDatabaseUpgradeScript(ByVal dLocal As Database, ByVal dRequired As Database, ByVal lstChangeLog As List(Of String)) As List(Of String)

    ' The function name serves as the result variable; statements accumulate in required-table
    ' order, and a table missing locally gets a single statement from GenerateAddTable instead of
    ' per-column statements.
    BuildDatabaseUpgradeScript = New List(Of String)

    For Each tRequired As Table In dRequired.Tables
      Dim blnTableFound As Boolean = False

      For Each tLocal As Table In dLocal.Tables
        If tLocal.TableName.Equals(tRequired.TableName, StringComparison.OrdinalIgnoreCase) Then
          BuildDatabaseUpgradeScript.AddRange(BuildTableUpgradeScript(tLocal, tRequired, lstChangeLog))
          blnTableFound = True

          Exit For
        End If
      Next

      If Not blnTableFound Then
        If lstChangeLog IsNot Nothing Then
          lstChangeLog.Add(tRequired.TableName.ToUpper)
        End If

        BuildDatabaseUpgradeScript.Add(GenerateAddTable(tRequired) & ";")
      End If
    Next

  End Function

  ' Builds the upgrade script for the specified table
  Private Shared Function BuildTableUpgradeScript(ByVal tLocal As Table, ByVal tRequired As Table, ByVal lstChangeLog As List(Of String)) As List(Of String)

    Dim lstScript As List(Of String) = New List(Of String)
    Dim blnFound As Boolean

    ' Only required columns are visited, so a local column absent from tRequired produces no
    ' statement and stays in place.
    For Each cRequired As Column In tRequired.Columns
      blnFound = False

      For Each cLocal As Column In tLocal.Columns
        If cLocal.FieldName.Equals(cRequired.FieldName, StringComparison.OrdinalIgnoreCase) Then
          ' Check whether the columns are the same

          Dim blnColumnMatches As Boolean = CompareColumn(cLocal, cRequired)
          Dim blnDefaultMatches As Boolean = CompareDefaults(cLocal, cRequired)

          ' Order matters. The old default is dropped before the alter, since SQL Server refuses to
          ' alter the type of a column that a default is bound to, and the target's default is
          ' created on the altered column.
          If Not blnColumnMatches OrElse Not blnDefaultMatches Then
            ' Drop and re-add run whenever either check fails: a changed type with an unchanged
            ' default still drops and recreates that default, while a changed default alone emits
            ' no alter.
            If cLocal.DefaultValue IsNot Nothing Then
              lstScript.Add(modDatabase.GenerateDropDefaultConstraint(tLocal.TableName, cLocal) & ";")
            End If

            If Not blnColumnMatches Then
              lstScript.Add(modDatabase.GenerateAlterColumn(tRequired.TableName, cRequired) & ";")
            End If

            If cRequired.DefaultValue IsNot Nothing Then
              lstScript.Add(modDatabase.GenerateAddDefaultConstraint(tRequired.TableName, cRequired) & ";")
            End If
          End If

          blnFound = True

          Exit For
        End If
      Next

      ' A missing column gets one add statement and, with a change log, an entry such as
      ' ORDERS.TOTAL.
      If Not blnFound Then
        If lstChangeLog IsNot Nothing Then
          lstChangeLog.Add(tRequired.TableName.ToUpper & "." & cRequired.FieldName.ToUpper)
        End If

        lstScript.Add(modDatabase.GenerateAddColumn(tRequired.TableName, cRequired) & ";")
      End If
    Next

    ' Check primary keys
    Dim blnPrimaryKeyMismatch As Boolean = False

    ' The two loops compare the key lists as sets ignoring case and order, so Id, Code against
    ' code, id matches; any name missing on either side marks a mismatch.
    For Each strRequiredKeyField As String In tRequired.PrimaryKeys
      blnFound = False

      For Each strLocalKeyField As String In tLocal.PrimaryKeys
        If strLocalKeyField.Equals(strRequiredKeyField, StringComparison.OrdinalIgnoreCase) Then
          blnFound = True

          Exit For
        End If
      Next

      If Not blnFound Then
        blnPrimaryKeyMismatch = True

        Exit For
      End If
    Next

    If Not blnPrimaryKeyMismatch Then
      ' Check the inverse (ie. that there aren't primary key fields on local that shouldn't be there)

      For Each strLocalKeyField As String In tLocal.PrimaryKeys
        blnFound = False

        For Each strRequiredKeyField As String In tRequired.PrimaryKeys
          If strRequiredKeyField.Equals(strLocalKeyField, StringComparison.OrdinalIgnoreCase) Then
            blnFound = True

            Exit For
          End If
        Next

        If Not blnFound Then
          blnPrimaryKeyMismatch = True

          Exit For
        End If
      Next
    End If

    ' Key statements follow all column statements, so a newly added key column exists before the
    ' key is created; the local key is dropped only when it has columns and a new one created only
    ' when tRequired lists some.
    If blnPrimaryKeyMismatch Then
      If tLocal.PrimaryKeys IsNot Nothing AndAlso tLocal.PrimaryKeys.Count > 0 Then
        lstScript.Add(modDatabase.GenerateDropPrimaryKeyConstraint(tLocal) & ";")
      End If

      If tRequired.PrimaryKeys IsNot Nothing AndAlso tRequired.PrimaryKeys.Count > 0 Then
        lstScript.Add(modDatabase.GenerateCreatePrimaryKeyConstraint(tRequired) & ";")
      End If
    End If

    Return lstScript

  End Function

  ' Checks column datatypes (for equivalence)
  Private Shared Function CompareColumn(ByVal cLocal As Column, ByVal cRequired As Column) As Boolean

    ' We assume that decimal and money / smallmoney are the same
    If cRequired.FieldType = "decimal" AndAlso (cLocal.FieldType = "money" Or cLocal.FieldType = "smallmoney") Then
      ' decimal is ok

      ' This is to correct problems with SQL formatting the 'worth' column to 2dp's by default

    ElseIf cLocal.FieldType <> cRequired.FieldType Then
      Return False

    End If

    ' Check the properties
    If cLocal.IsIdentity <> cRequired.IsIdentity Then
      ' After AdjustColumnSchema these flags differ only when a NOT NULL column must become
      ' nullable or a local identity column is not an identity in the target; the reverse changes
      ' are never requested.
      Return False
    ElseIf cLocal.IsNullable <> cRequired.IsNullable Then
      Return False
    ElseIf cLocal.FieldTypeParam1.HasValue AndAlso cLocal.FieldTypeParam1.Value <> cRequired.FieldTypeParam1.Value Then
      ' A size is checked only when the local column has one; local 50 against required 100
      ' returns False and leads to an alter, while a larger local size never reaches here because
      ' the required side already holds it.
      Return False
    ElseIf cLocal.FieldTypeParam2.HasValue AndAlso cLocal.FieldTypeParam2.Value <> cRequired.FieldTypeParam2.Value Then
      Return False

    End If

    ' Don't check default values - we're going to drop and re-add existing default values anyway, so the existing values don't matter.

    Return True

  End Function

  ''' <summary>
  ''' Defaults match when both are missing or both are the same string with case counting; since
  ''' BuildColumn strips wrapping parentheses and quotes, a target default must be written in that
  ''' stripped form to match.
  ''' </summary>
  Private Shared Function CompareDefaults(ByVal cLocal As Column, ByVal cRequired As Column) As Boolean

    ' Check the default values
    If cLocal.DefaultValue Is Nothing AndAlso cRequired.DefaultValue IsNot Nothing Then
      Return False
    ElseIf cLocal.DefaultValue IsNot Nothing AndAlso cRequired.DefaultValue Is Nothing Then
      Return False
    ElseIf cLocal.DefaultValue Is Nothing AndAlso cRequired.DefaultValue Is Nothing Then
      Return True
    ElseIf cLocal.DefaultValue <> cRequired.DefaultValue Then
      Return False
    End If

    Return True

  End Function

  ' Compares the tables in two databases to produce the lowest common denominator (ie. a database that contains identical columns to the required database schema)
  Private Shared Function AdjustDatabaseSchema(ByVal dLocal As Database, ByVal dRequired As Database) As Database

    ' The result holds exactly the required tables in required order; unmatched ones are the same
    ' objects as in dRequired, and local-only tables are left out, which is why no table is ever
    ' dropped.
    Dim dResult As New Database

    For Each tRequiredTable In dRequired.Tables
      Dim blnTableFound As Boolean = False

      For Each tLocalTable As Table In dLocal.Tables
        If tLocalTable.TableName.Equals(tRequiredTable.TableName, StringComparison.OrdinalIgnoreCase) Then
          dResult.Tables.Add(AdjustTableSchema(tLocalTable, tRequiredTable))
          blnTableFound = True

          Exit For
        End If
      Next

      If Not blnTableFound Then
        ' Re-create the required table if its not in the local schema
        dResult.Tables.Add(tRequiredTable)
      End If
    Next

    Return dResult

  End Function

  ' Compares the columns in two tables to produce the most exclusive table design possible (ie. it won't add columns to exist in the second table)
  Private Shared Function AdjustTableSchema(ByVal tLocal As Table, ByVal tRequired As Table) As Table

    Dim tResult As New Table

    ' Column list and primary keys come only from tRequired; the local table only widens matched
    ' columns through AdjustColumnSchema.
    tResult.TableName = tRequired.TableName

    For Each cRequiredColumn In tRequired.Columns
      Dim blnColumnFound As Boolean = False

      For Each cLocalColumn In tLocal.Columns
        If cLocalColumn.FieldName.Equals(cRequiredColumn.FieldName, StringComparison.OrdinalIgnoreCase) Then
          tResult.Columns.Add(AdjustColumnSchema(cLocalColumn, cRequiredColumn))
          blnColumnFound = True

          Exit For
        End If
      Next

      If Not blnColumnFound Then
        ' Re-create the required column if its not in the local table
        tResult.Columns.Add(cRequiredColumn)
      End If
    Next

    tResult.PrimaryKeys.AddRange(tRequired.PrimaryKeys)

    Return tResult
  End Function

  ' Compares the two columns to produce the 'least common denominator' column definition
  Private Shared Function AdjustColumnSchema(ByVal cLocal As Column, ByVal cRequired As Column) As Column

    Dim cResult As New Column

    ' Name, type and default always follow the target, so a type change still surfaces in
    ' CompareColumn even though sizes only grow.
    cResult.FieldName = cRequired.FieldName
    cResult.FieldType = cRequired.FieldType
    cResult.DefaultValue = cRequired.DefaultValue

    ' Nullability only loosens: a local nullable column stays nullable even when the target says
    ' NOT NULL.
    If cLocal.IsNullable AndAlso Not cRequired.IsNullable Then
      cResult.IsNullable = True
    Else
      cResult.IsNullable = cRequired.IsNullable
    End If

    ' Identity is kept only when both sides have it, so adding identity to an existing column is
    ' never requested.
    If cLocal.IsIdentity AndAlso cRequired.IsIdentity Then
      cResult.IsIdentity = True
    Else
      cResult.IsIdentity = False
    End If

    ' Sizes never shrink: -1 on either side wins, else the larger value, so a local 200 against a
    ' target of 100 keeps 200 and produces no alter.
    If cRequired.FieldTypeParam1.HasValue Then
      If cLocal.FieldTypeParam1.HasValue AndAlso cLocal.FieldTypeParam1.Value = -1 Then
        cResult.FieldTypeParam1 = cLocal.FieldTypeParam1.Value
      ElseIf cRequired.FieldTypeParam1.Value = -1 Then
        cResult.FieldTypeParam1 = cRequired.FieldTypeParam1.Value
      ElseIf cLocal.FieldTypeParam1.HasValue AndAlso cLocal.FieldTypeParam1.Value > cRequired.FieldTypeParam1.Value Then
        cResult.FieldTypeParam1 = cLocal.FieldTypeParam1.Value
      Else
        cResult.FieldTypeParam1 = cRequired.FieldTypeParam1.Value
      End If
    End If

    If cRequired.FieldTypeParam2.HasValue Then
      If cLocal.FieldTypeParam2.HasValue AndAlso cLocal.FieldTypeParam2.Value > cRequired.FieldTypeParam2.Value Then
        cResult.FieldTypeParam2 = cLocal.FieldTypeParam2.Value
      Else
        cResult.FieldTypeParam2 = cRequired.FieldTypeParam2.Value
      End If
    End If

    Return cResult

  End Function

  ' Removes the specified table if it exists
  Public Shared Sub RemoveTableIfExists(ByVal dDatabase As Database, ByVal strTableName As String)

    ' Every table whose name matches ignoring case is removed; with no match the list is
    ' unchanged.
    Dim lstTable As New List(Of Table)

    ' We have to iterate through the table first, removing after, as otherwise we get an invalid iterator exception
    For Each tTable As Table In dDatabase.Tables
      If tTable.TableName.Equals(strTableName, StringComparison.OrdinalIgnoreCase) Then
        lstTable.Add(tTable)
      End If
    Next

    For Each tTable As Table In lstTable
      dDatabase.Tables.Remove(tTable)
    Next

  End Sub

End Class
