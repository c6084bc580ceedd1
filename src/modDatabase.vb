' Reads SQL Server metadata about tables, columns and primary keys, and builds T-SQL DDL text from
' Table and Column descriptors. Each read function runs one query on the caller's connection and
' transaction, with a 15-second timeout. The Generate functions only build strings and execute
' nothing. Identifiers go in square brackets through EscapeName, and default values go in single
' quotes with embedded quotes doubled. The type-argument formatting is repeated in
' GenerateAddColumn, GenerateAlterColumn and GenerateAddTable, so a change to one usually belongs
' in all three.
Imports System.Data
Imports System.Data.SqlClient

Module modDatabase
	''' <summary>
	''' Seconds, applied to each metadata query in this module.
	''' </summary>
	Private Const BUILD_COMMAND_TIMEOUT As Integer = 15

	''' <summary>
	''' Gets a list of tables.
	''' </summary>
	''' <param name="scConnection">SQL connection.</param>
	''' <param name="stTransaction">Transaction.</param>
	''' <returns></returns>
	Friend Function GetListOfTables(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As List(Of String)
		Dim tables As New List(Of String)()
		Dim drTable As SqlDataReader

		' xtype 'U' selects user tables. Only bare names are returned, without schema, and the
		' list is empty when there are none.
		Dim strQuery As String = "SELECT name FROM sysobjects WHERE xtype='U'"
		Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
			scCommand.CommandTimeout = modDatabase.BUILD_COMMAND_TIMEOUT
			drTable = scCommand.ExecuteReader()
			If drTable.HasRows Then
				Do While drTable.Read()
					tables.Add(drTable(0))
				Loop
			End If
			drTable.Close()
		End Using

		Return tables
	End Function

	''' <summary>
	''' Get table columns.
	''' </summary>
	''' <param name="scConnection">SQL connection.</param>
	''' <param name="stTransaction">Transaction.</param>
	''' <returns></returns>
	Friend Function GetTableColumns(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strTableName As String) As DataTable
		' Takes the data type, maximum length and default text from INFORMATION_SCHEMA.COLUMNS,
		' and the default's constraint name from sys.default_constraints. The LEFT JOIN leaves
		' default_constraint NULL for columns without a default. CHARACTER_MAXIMUM_LENGTH is -1
		' for MAX types, which matches the -1 that the generators turn into (MAX).
		Dim strQuery As String = "SELECT c.[name], c.[precision], c.[scale], isc.[CHARACTER_MAXIMUM_LENGTH] AS size, c.[is_nullable], c.[is_identity], isc.[DATA_TYPE] AS datatype, isc.[COLUMN_DEFAULT] AS [default], dc.[name] AS [default_constraint]
FROM sys.columns c
INNER JOIN INFORMATION_SCHEMA.COLUMNS isc ON isc.[TABLE_NAME] = @TableName AND isc.[COLUMN_NAME] = c.[name]
LEFT JOIN sys.indexes i ON i.[object_id] = c.[object_id] AND i.[index_id] = c.[column_id]
LEFT JOIN sys.default_constraints dc ON dc.[object_id] = c.[default_object_id]
WHERE c.[object_id] = OBJECT_ID(@TableName);"
		Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
			scCommand.CommandTimeout = modDatabase.BUILD_COMMAND_TIMEOUT
			' The table name travels as a parameter rather than as query text, so it needs no
			' escaping here.
			scCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using saDataAdapter As New SqlDataAdapter(scCommand)
				Dim resultTable As New DataTable()
				' The result has one row per column and no rows when OBJECT_ID finds no such
				' table. Fill leaves an already open connection open.
				saDataAdapter.Fill(resultTable)

				Return resultTable
			End Using
		End Using
	End Function

	''' <summary>
	''' Get table primary key columns.
	''' </summary>
	''' <param name="scConnection">SQL connection.</param>
	''' <param name="stTransaction">Transaction.</param>
	''' <param name="strTableName">Table name.</param>
	''' <returns></returns>
	Friend Function GetTablePrimaryKeyColumns(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strTableName As String) As List(Of String)
		Dim res As New List(Of String)()

		' Limited to schema dbo. With no ORDER BY, the order of the returned key columns is
		' whatever the server produces.
		Dim strQuery As String = "SELECT ccu.[COLUMN_NAME]
FROM information_schema.table_constraints tc
INNER JOIN information_schema.constraint_column_usage ccu ON ccu.[CONSTRAINT_NAME] = tc.[CONSTRAINT_NAME] AND ccu.[TABLE_NAME] = tc.[TABLE_NAME] AND ccu.[TABLE_SCHEMA] = tc.[TABLE_SCHEMA]
WHERE tc.[CONSTRAINT_TYPE] = 'PRIMARY KEY' AND tc.[TABLE_SCHEMA] = 'dbo' AND tc.[TABLE_NAME] = @TableName;"
		Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
			scCommand.CommandTimeout = modDatabase.BUILD_COMMAND_TIMEOUT
			scCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using drReader As SqlDataReader = scCommand.ExecuteReader()
				Do While drReader.Read()
					' The list is empty when the table has no primary key or is not in dbo.
					res.Add(drReader(0))
				Loop
			End Using
		End Using

		Return res
	End Function

	''' <summary>
	''' Get table primary key constraint name.
	''' </summary>
	''' <param name="scConnection">SQL connection.</param>
	''' <param name="stTransaction">Transaction.</param>
	''' <param name="strTableName">Table name.</param>
	''' <returns></returns>
	Friend Function GetTablePrimaryKeyConstraint(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal strTableName As String) As String
		Dim strConstraintName As String = Nothing

		' A table has at most one primary key, so the first row is enough. Nothing is returned
		' when there is none.
		Dim strQuery As String = "SELECT [CONSTRAINT_NAME]
FROM information_schema.table_constraints
WHERE [CONSTRAINT_TYPE] = 'PRIMARY KEY' AND [TABLE_SCHEMA] = 'dbo' AND [TABLE_NAME] = @TableName;"
		Using scCommand As New SqlCommand(strQuery, scConnection, stTransaction)
			scCommand.CommandTimeout = modDatabase.BUILD_COMMAND_TIMEOUT
			scCommand.Parameters.AddWithValue("@TableName", strTableName)

			Using drReader As SqlDataReader = scCommand.ExecuteReader()
				If drReader.Read() Then
					strConstraintName = drReader(0)
				End If
			End Using
		End Using

		Return strConstraintName
	End Function

	''' <summary>
	''' Describes which parenthesized arguments a type name takes when it is declared.
	''' </summary>
	Friend Enum TypeParams
		None
		Size ' Nvarchar, etc.
		Precision ' Not used now
		Scale ' Datetime2, datetimeoffset, etc.
		PrecisionScale ' Decimal
	End Enum

	''' <summary>
	''' Matching is case-insensitive, e.g. NVarChar gives Size, numeric gives PrecisionScale and
	''' time gives Scale. Unlisted names, including user-defined types, give None. A Nothing
	''' argument throws at ToLower.
	''' </summary>
	Friend Function GetColumnTypeParams(ByVal strDataType As String) As TypeParams
		Select Case strDataType.ToLower()
			Case "bigint" : Return TypeParams.None
			Case "binary" : Return TypeParams.Size
			Case "bit" : Return TypeParams.None
			Case "char" : Return TypeParams.Size
			Case "date" : Return TypeParams.None
			Case "datetime" : Return TypeParams.None
			Case "datetime2" : Return TypeParams.Scale
			Case "datetimeoffset" : Return TypeParams.Scale
			Case "decimal" : Return TypeParams.PrecisionScale
			Case "float" : Return TypeParams.None
			Case "geography" : Return TypeParams.None
			Case "geometry" : Return TypeParams.None
			Case "hierarchyid" : Return TypeParams.None
			Case "image" : Return TypeParams.None
			Case "int" : Return TypeParams.None
			Case "money" : Return TypeParams.None
			Case "nchar" : Return TypeParams.Size
			Case "ntext" : Return TypeParams.None
			Case "numeric" : Return TypeParams.PrecisionScale
			Case "nvarchar" : Return TypeParams.Size
			Case "real" : Return TypeParams.None
			Case "smalldatetime" : Return TypeParams.None
			Case "smallint" : Return TypeParams.None
			Case "smallmoney" : Return TypeParams.None
			Case "sql_variant" : Return TypeParams.None
			Case "text" : Return TypeParams.None
			Case "time" : Return TypeParams.Scale
			Case "timestamp" : Return TypeParams.None
			Case "tinyint" : Return TypeParams.None
			Case "uniqueidentifier" : Return TypeParams.None
			Case "varbinary" : Return TypeParams.Size
			Case "varchar" : Return TypeParams.Size
			Case "xml" : Return TypeParams.None
			Case Else : Return TypeParams.None
		End Select
	End Function

	''' <summary>
	''' Escape a name for use inside square brackets.
	''' </summary>
	''' <param name="strName">Name.</param>
	''' <returns></returns>
	Private Function EscapeName(ByVal strName As String) As String
		If strName Is Nothing Then
			Return strName
		End If
		Return strName.Replace("]", "]]")
	End Function

	''' <summary>
	''' Generate command for adding column.
	''' </summary>
	''' <param name="strTableName">Table name.</param>
	''' <param name="cColumn">Column descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateAddColumn(ByVal strTableName As String, ByVal cColumn As Column) As String
		' The type name is uppercased and bracketed like an identifier, e.g. [NVARCHAR].
		Dim strCommand As String = $"ALTER TABLE [{EscapeName(strTableName)}] ADD [{EscapeName(cColumn.FieldName)}] [{EscapeName(cColumn.FieldType.ToUpperInvariant())}]"
		' Both arguments give (p1,p2), e.g. decimal with 18 and 2 gives [DECIMAL](18,2). Param1
		' alone gives (n), or (MAX) when it is -1, so nvarchar with -1 gives [NVARCHAR](MAX). A
		' Param2 without a Param1 is ignored.
		If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
			strCommand &= $"({cColumn.FieldTypeParam1.Value},{cColumn.FieldTypeParam2.Value})"
		ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
			If cColumn.FieldTypeParam1.Value = -1 Then
				strCommand &= "(MAX)"
			Else
				strCommand &= $"({cColumn.FieldTypeParam1.Value})"
			End If
		End If

		' NOT NULL is used only with a default or an identity, because SQL Server refuses to add a
		' NOT NULL column without a default to a table that already has rows, and refuses IDENTITY on a
		' nullable column.
		If cColumn.IsNullable Then
			strCommand &= " NULL"
		ElseIf Not cColumn.DefaultValue Is Nothing OrElse cColumn.IsIdentity Then
			strCommand &= " NOT NULL"
		Else
			strCommand &= " NULL"
		End If

		' The default is always written as a quoted string literal, e.g. O'Neil becomes DEFAULT
		' 'O''Neil', and SQL Server converts it to the column type.
		If Not cColumn.DefaultValue Is Nothing Then
			strCommand &= $" DEFAULT '{cColumn.DefaultValue.Replace("'", "''")}'"
		End If

		' Seed and increment are fixed at 1.
		If cColumn.IsIdentity Then
			strCommand &= " IDENTITY(1,1)"
		End If

		Return strCommand
	End Function

	''' <summary>
	''' Generate command for alter column.
	''' </summary>
	''' <param name="strTableName">Table name.</param>
	''' <param name="cColumn">Column descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateAlterColumn(ByVal strTableName As String, ByVal cColumn As Column) As String
		' T-SQL ALTER COLUMN cannot set a default, so defaults are changed through
		' GenerateDropDefaultConstraint and GenerateAddDefaultConstraint instead.
		Dim strCommand As String = $"ALTER TABLE [{EscapeName(strTableName)}] ALTER COLUMN [{EscapeName(cColumn.FieldName)}] [{EscapeName(cColumn.FieldType.ToUpperInvariant())}]"
		If cColumn.FieldTypeParam1.HasValue And cColumn.FieldTypeParam2.HasValue Then
			strCommand &= $"({cColumn.FieldTypeParam1.Value},{cColumn.FieldTypeParam2.Value})"
		ElseIf cColumn.FieldTypeParam1.HasValue And Not cColumn.FieldTypeParam2.HasValue Then
			If cColumn.FieldTypeParam1.Value = -1 Then
				strCommand &= "(MAX)"
			Else
				strCommand &= $"({cColumn.FieldTypeParam1.Value})"
			End If
		End If

		' Unlike GenerateAddColumn, NOT NULL is written whenever IsNullable is false, and the
		' server refuses it while existing rows hold NULL in the column.
		If cColumn.IsNullable Then
			strCommand &= " NULL"
		Else
			strCommand &= " NOT NULL"
		End If

		If cColumn.IsIdentity Then
			strCommand &= " IDENTITY(1,1)"
		End If

		Return strCommand
	End Function

	''' <summary>
	''' Generate command for adding table.
	''' </summary>
	''' <param name="tTable">Table descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateAddTable(ByVal tTable As Table) As String
		' Builds one CREATE TABLE statement: the column definitions and then an optional clustered
		' key, joined by commas. For example, Id int identity with key Id gives CREATE TABLE [T]
		' ([ID] [INT] NOT NULL IDENTITY(1,1), PRIMARY KEY CLUSTERED ([ID] ASC)) when the column is
		' named ID.
		Dim strColumn As String
		Dim lstElements As New List(Of String)()
		For Each c As Column In tTable.Columns
			strColumn = $"[{EscapeName(c.FieldName)}] [{EscapeName(c.FieldType.ToUpperInvariant())}]"
			If c.FieldTypeParam1.HasValue And c.FieldTypeParam2.HasValue Then
				strColumn &= $"({c.FieldTypeParam1.Value},{c.FieldTypeParam2.Value})"
			ElseIf c.FieldTypeParam1.HasValue And Not c.FieldTypeParam2.HasValue Then
				If c.FieldTypeParam1.Value = -1 Then
					strColumn &= "(MAX)"
				Else
					strColumn &= $"({c.FieldTypeParam1.Value})"
				End If
			End If

			If c.IsNullable Then
				strColumn &= " NULL"
			Else
				strColumn &= " NOT NULL"
			End If

			If Not c.DefaultValue Is Nothing Then
				strColumn &= $" DEFAULT '{c.DefaultValue.Replace("'", "''")}'"
			End If

			If c.IsIdentity Then
				strColumn &= " IDENTITY(1,1)"
			End If

			lstElements.Add(strColumn)
		Next

		Dim lstPrimaryKeys As New List(Of String)()
		' Keys keep list order and are all ascending. No constraint name is given, so the server
		' generates one, which GetTablePrimaryKeyConstraint can read back.
		For Each pk As String In tTable.PrimaryKeys
			lstPrimaryKeys.Add($"[{EscapeName(pk)}] ASC")
		Next
		If lstPrimaryKeys.Count > 0 Then
			lstElements.Add($"PRIMARY KEY CLUSTERED ({String.Join(", ", lstPrimaryKeys)})")
		End If

		Return $"CREATE TABLE [{EscapeName(tTable.TableName)}] ({String.Join(", ", lstElements)})"
	End Function

	''' <summary>
	''' Generate command for dropping primary key constraint.
	''' </summary>
	''' <param name="tTable">Table descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateDropPrimaryKeyConstraint(ByVal tTable As Table) As String
		' PrimaryKeyConstraint is not set by Table.Load. If it is Nothing, the constraint brackets
		' are left empty.
		Return $"ALTER TABLE [{EscapeName(tTable.TableName)}] DROP CONSTRAINT [{EscapeName(tTable.PrimaryKeyConstraint)}]"
	End Function

	''' <summary>
	''' Generate command for creating primary key constraint.
	''' </summary>
	''' <param name="tTable">Table descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateCreatePrimaryKeyConstraint(ByVal tTable As Table) As String
		' Builds the same key list as GenerateAddTable but without CLUSTERED and without a
		' constraint name. An empty PrimaryKeys list yields ADD PRIMARY KEY ().
		Dim lstPrimaryKeys As New List(Of String)()
		For Each pk As String In tTable.PrimaryKeys
			lstPrimaryKeys.Add($"[{EscapeName(pk)}] ASC")
		Next
		Return $"ALTER TABLE [{EscapeName(tTable.TableName)}] ADD PRIMARY KEY ({String.Join(", ", lstPrimaryKeys)})"
	End Function

	''' <summary>
	''' Generate command for dropping default constraint.
	''' </summary>
	''' <param name="strTableName"></param>
	''' <param name="cColumn">Column descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateDropDefaultConstraint(ByVal strTableName As String, ByVal cColumn As Column) As String
		' Defaults added by these generators get server-assigned names, so the name must be read
		' back before dropping, e.g. from the default_constraint column of GetTableColumns.
		Return $"ALTER TABLE [{EscapeName(strTableName)}] DROP CONSTRAINT [{EscapeName(cColumn.DefaultValueConstraintName)}]"
	End Function

	''' <summary>
	''' Generate command for adding default constraint.
	''' </summary>
	''' <param name="strTableName"></param>
	''' <param name="cColumn">Column descriptor.</param>
	''' <returns></returns>
	Friend Function GenerateAddDefaultConstraint(ByVal strTableName As String, ByVal cColumn As Column) As String
		' Adds an unnamed DEFAULT ... FOR constraint. DefaultValue must not be Nothing, because
		' Replace is called on it.
		Return $"ALTER TABLE [{EscapeName(strTableName)}] ADD DEFAULT '{cColumn.DefaultValue.Replace("'", "''")}' FOR [{EscapeName(cColumn.FieldName)}]"
	End Function
End Module
