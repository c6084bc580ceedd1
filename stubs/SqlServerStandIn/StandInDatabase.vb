''' <summary>
''' Part of the SQL Server stand-in: one database held in memory, with user tables in dbo. It runs
''' CREATE TABLE and ALTER TABLE statements and answers the library's catalog queries, which it
''' tells apart by the catalog they read.
''' </summary>
Public Class StandInDatabase
  Private ReadOnly lstTables As New List(Of StandInTable)
  ''' <summary>
  ''' Generated constraint names come from this counter, which starts at a fixed value. They
  ''' therefore differ from the names SQL Server would give.
  ''' </summary>
  Private intLastObjectId As Integer = &H3A000000

  Public Function Snapshot() As List(Of StandInTable)
    Return lstTables.ConvertAll(Function(tTable) tTable.Copy())
  End Function

  Public Sub Restore(ByVal lstSnapshot As List(Of StandInTable))
    lstTables.Clear()
    lstTables.AddRange(lstSnapshot)
  End Sub

  ''' <summary>
  ''' Runs a batch. A SELECT returns its rows; statements return Nothing. A statement that fails
  ''' throws StandInException and leaves the database as the statements before it left it.
  ''' </summary>
  Public Function Execute(ByVal strSql As String, ByVal dicParameters As Dictionary(Of String, String)) As QueryResult
    Dim srReader As New SqlReader(strSql)

    If srReader.Accept("SELECT") Then
      ' Here a SELECT is not run as written, as SQL Server would run it. It is answered by which
      ' catalog name its lowered text contains, and any other SELECT fails with 208.
      Return RunCatalogQuery(strSql.ToLowerInvariant(), dicParameters)
    End If

    Do Until srReader.AtEnd
      If srReader.Accept("CREATE") Then
        srReader.Expect("TABLE")
        CreateTable(srReader)
      ElseIf srReader.Accept("ALTER") Then
        srReader.Expect("TABLE")
        AlterTable(srReader)
      Else
        ' This stub understands only CREATE TABLE and ALTER TABLE. SQL Server would run any other
        ' statement, but here it fails with error 102.
        Throw srReader.SyntaxError()
      End If
      Do While srReader.Accept(";")
      Loop
    Loop

    Return Nothing
  End Function

  Private Function RunCatalogQuery(ByVal strSql As String, ByVal dicParameters As Dictionary(Of String, String)) As QueryResult
    If strSql.Contains("sysobjects") Then
      Dim qrTables As New QueryResult({"name"}, {GetType(String)})
      For Each tTable As StandInTable In lstTables
        qrTables.Rows.Add({tTable.Name})
      Next
      Return qrTables
    End If

    Dim strTableName As String = Nothing
    If Not dicParameters.TryGetValue("@TableName", strTableName) Then
      Throw New StandInException(137, "Must declare the scalar variable ""@TableName"".")
    End If
    Dim tFound As StandInTable = If(strTableName Is Nothing, Nothing, FindTable(strTableName))

    If strSql.Contains("sys.columns") AndAlso strSql.Contains("information_schema.columns") Then
      Dim qrColumns As New QueryResult(
        {"name", "precision", "scale", "size", "is_nullable", "is_identity", "datatype", "default", "default_constraint"},
        {GetType(String), GetType(Byte), GetType(Byte), GetType(Integer), GetType(Boolean), GetType(Boolean), GetType(String), GetType(String), GetType(String)})
      If tFound IsNot Nothing Then
        For Each cColumn As StandInColumn In tFound.Columns
          qrColumns.Rows.Add({cColumn.Name, CByte(If(cColumn.Precision, 0)), CByte(If(cColumn.Scale, 0)), cColumn.Length,
                              cColumn.IsNullable, cColumn.IsIdentity, cColumn.DataType, cColumn.DefaultText, cColumn.DefaultName})
        Next
      End If
      Return qrColumns
    ElseIf strSql.Contains("constraint_column_usage") Then
      Dim qrKeyColumns As New QueryResult({"COLUMN_NAME"}, {GetType(String)})
      If tFound IsNot Nothing Then
        For Each strColumn As String In tFound.PrimaryKeyColumns
          qrKeyColumns.Rows.Add({strColumn})
        Next
      End If
      Return qrKeyColumns
    ElseIf strSql.Contains("table_constraints") Then
      Dim qrKey As New QueryResult({"CONSTRAINT_NAME"}, {GetType(String)})
      If tFound IsNot Nothing AndAlso tFound.PrimaryKeyName IsNot Nothing Then
        qrKey.Rows.Add({tFound.PrimaryKeyName})
      End If
      Return qrKey
    End If

    Throw New StandInException(208, "The stand-in answers only the catalog queries of the library.")
  End Function

  Private Sub CreateTable(ByVal srReader As SqlReader)
    Dim tTable As New StandInTable With {.Name = srReader.ReadName()}
    If FindTable(tTable.Name) IsNot Nothing Then
      Throw New StandInException(2714, $"There is already an object named '{tTable.Name}' in the database.")
    End If

    srReader.Expect("(")
    Do
      If srReader.IsKeyword("PRIMARY") Then
        AddPrimaryKey(tTable, srReader)
      Else
        AddColumn(tTable, srReader)
      End If
    Loop While srReader.Accept(",")
    srReader.Expect(")")

    lstTables.Add(tTable)
  End Sub

  Private Sub AlterTable(ByVal srReader As SqlReader)
    Dim strTableName As String = srReader.ReadName()
    Dim tTable As StandInTable = FindTable(strTableName)
    If tTable Is Nothing Then
      Throw New StandInException(4902, $"Cannot find the object ""{strTableName}"" because it does not exist or you do not have permissions.")
    End If

    If srReader.Accept("ADD") Then
      If srReader.IsKeyword("PRIMARY") Then
        AddPrimaryKey(tTable, srReader)
      ElseIf srReader.Accept("DEFAULT") Then
        Dim strDefault As String = ReadDefault(srReader)
        srReader.Expect("FOR")
        Dim cColumn As StandInColumn = FindColumn(tTable, srReader.ReadName())
        If cColumn.DefaultName IsNot Nothing Then
          Throw New StandInException(1781, "Column already has a DEFAULT bound to it.")
        End If
        cColumn.DefaultText = strDefault
        cColumn.DefaultName = NewConstraintName($"DF__{tTable.Name}__{cColumn.Name}", 8)
      Else
        AddColumn(tTable, srReader)
      End If

    ElseIf srReader.Accept("ALTER") Then
      ' The new definition keeps the column's name and its default constraint.
      srReader.Expect("COLUMN")
      Dim cNew As StandInColumn = ReadColumnDefinition(tTable, srReader)
      If cNew.DefaultText IsNot Nothing Then
        Throw New StandInException(156, "Incorrect syntax near the keyword 'DEFAULT'.")
      End If
      Dim cOld As StandInColumn = FindColumn(tTable, cNew.Name)
      cNew.Name = cOld.Name
      cNew.DefaultText = cOld.DefaultText
      cNew.DefaultName = cOld.DefaultName
      ' Tables hold no rows here, so a type change never fails on existing data, unlike in SQL
      ' Server.
      tTable.Columns(tTable.Columns.IndexOf(cOld)) = cNew

    ElseIf srReader.Accept("DROP") Then
      srReader.Expect("CONSTRAINT")
      Dim strConstraint As String = srReader.ReadName()
      If strConstraint.Equals(tTable.PrimaryKeyName, StringComparison.OrdinalIgnoreCase) Then
        tTable.PrimaryKeyName = Nothing
        tTable.PrimaryKeyColumns.Clear()
      Else
        Dim cColumn As StandInColumn = tTable.Columns.Find(Function(cEach) strConstraint.Equals(cEach.DefaultName, StringComparison.OrdinalIgnoreCase))
        If cColumn Is Nothing Then
          Throw New StandInException(3728, $"'{strConstraint}' is not a constraint.")
        End If
        cColumn.DefaultText = Nothing
        cColumn.DefaultName = Nothing
      End If

    Else
      Throw srReader.SyntaxError()
    End If
  End Sub

  Private Sub AddColumn(ByVal tTable As StandInTable, ByVal srReader As SqlReader)
    Dim cColumn As StandInColumn = ReadColumnDefinition(tTable, srReader)
    If tTable.Columns.Exists(Function(cEach) cEach.Name.Equals(cColumn.Name, StringComparison.OrdinalIgnoreCase)) Then
      Throw New StandInException(2705, $"Column names in each table must be unique. Column name '{cColumn.Name}' in table '{tTable.Name}' is specified more than once.")
    End If
    tTable.Columns.Add(cColumn)
  End Sub

  ''' <summary>
  ''' Reads "name type[(n|MAX|p,s)]" and then NULL, NOT NULL, DEFAULT literal and IDENTITY[(seed,
  ''' increment)] in any order. A column with neither NULL nor NOT NULL is nullable.
  ''' </summary>
  Private Function ReadColumnDefinition(ByVal tTable As StandInTable, ByVal srReader As SqlReader) As StandInColumn
    Dim cColumn As New StandInColumn With {.Name = srReader.ReadName(), .DataType = srReader.ReadName().ToLowerInvariant(), .IsNullable = True}

    Dim lstArguments As New List(Of Integer)
    If srReader.Accept("(") Then
      Do
        lstArguments.Add(If(srReader.Accept("MAX"), -1, srReader.ReadInteger()))
      Loop While srReader.Accept(",")
      srReader.Expect(")")
    End If

    ' As in SQL Server: a length defaults to 1, decimal to (18,0), a time scale to 7.
    Select Case cColumn.DataType
      Case "char", "varchar", "nchar", "nvarchar", "binary", "varbinary"
        cColumn.Length = If(lstArguments.Count > 0, lstArguments(0), 1)
      Case "decimal", "numeric"
        cColumn.Precision = If(lstArguments.Count > 0, lstArguments(0), 18)
        cColumn.Scale = If(lstArguments.Count > 1, lstArguments(1), 0)
      Case "datetime2", "datetimeoffset", "time"
        cColumn.Scale = If(lstArguments.Count > 0, lstArguments(0), 7)
    End Select

    Do
      If srReader.Accept("NULL") Then
        cColumn.IsNullable = True
      ElseIf srReader.Accept("NOT") Then
        srReader.Expect("NULL")
        cColumn.IsNullable = False
      ElseIf srReader.Accept("DEFAULT") Then
        cColumn.DefaultText = ReadDefault(srReader)
        cColumn.DefaultName = NewConstraintName($"DF__{tTable.Name}__{cColumn.Name}", 8)
      ElseIf srReader.Accept("IDENTITY") Then
        cColumn.IsIdentity = True
        If srReader.Accept("(") Then
          ' The seed and increment are parsed and then dropped. SQL Server keeps them for the
          ' column.
          srReader.ReadInteger()
          srReader.Expect(",")
          srReader.ReadInteger()
          srReader.Expect(")")
        End If
      Else
        Return cColumn
      End If
    Loop
  End Function

  ''' <summary>
  ''' Reads "PRIMARY KEY [CLUSTERED|NONCLUSTERED] (col [ASC|DESC], ...)" and gives the table its key.
  ''' </summary>
  Private Sub AddPrimaryKey(ByVal tTable As StandInTable, ByVal srReader As SqlReader)
    srReader.Expect("PRIMARY")
    srReader.Expect("KEY")
    ' CLUSTERED, NONCLUSTERED, ASC and DESC are accepted and ignored in this stub. SQL Server
    ' records them on the index.
    If Not srReader.Accept("CLUSTERED") Then srReader.Accept("NONCLUSTERED")
    srReader.Expect("(")
    Dim lstColumns As New List(Of String)
    Do
      lstColumns.Add(FindColumn(tTable, srReader.ReadName()).Name)
      If Not srReader.Accept("ASC") Then srReader.Accept("DESC")
    Loop While srReader.Accept(",")
    srReader.Expect(")")

    If tTable.PrimaryKeyName IsNot Nothing Then
      Throw New StandInException(1779, $"Table '{tTable.Name}' already has a primary key defined on it.")
    End If
    tTable.PrimaryKeyName = NewConstraintName($"PK__{tTable.Name}", 16)
    tTable.PrimaryKeyColumns.AddRange(lstColumns)
  End Sub

  ''' <summary>
  ''' Reads a string or number literal and returns it as SQL Server shows a default: 'abc' as
  ''' ('abc'), 0 as ((0)).
  ''' </summary>
  Private Shared Function ReadDefault(ByVal srReader As SqlReader) As String
    Dim strString As String = srReader.ReadString()
    If strString IsNot Nothing Then
      Return $"('{strString.Replace("'", "''")}')"
    End If
    Return $"(({srReader.ReadInteger()}))"
  End Function

  ''' <summary>
  ''' Names a constraint as SQL Server does when none is given: the prefix, then a number in hex.
  ''' </summary>
  Private Function NewConstraintName(ByVal strPrefix As String, ByVal intDigits As Integer) As String
    intLastObjectId += 1
    Return strPrefix & "__" & intLastObjectId.ToString("X" & intDigits)
  End Function

  Private Function FindTable(ByVal strName As String) As StandInTable
    Return lstTables.Find(Function(tTable) tTable.Name.Equals(strName, StringComparison.OrdinalIgnoreCase))
  End Function

  Private Shared Function FindColumn(ByVal tTable As StandInTable, ByVal strName As String) As StandInColumn
    Dim cColumn As StandInColumn = tTable.Columns.Find(Function(cEach) cEach.Name.Equals(strName, StringComparison.OrdinalIgnoreCase))
    If cColumn Is Nothing Then
      Throw New StandInException(207, $"Invalid column name '{strName}'.")
    End If
    Return cColumn
  End Function

End Class

Public Class StandInTable
  Public Name As String
  Public Columns As New List(Of StandInColumn)
  Public PrimaryKeyName As String
  Public PrimaryKeyColumns As New List(Of String)

  Public Function Copy() As StandInTable
    Dim tCopy As New StandInTable With {.Name = Name, .PrimaryKeyName = PrimaryKeyName}
    tCopy.Columns.AddRange(Columns.ConvertAll(Function(cColumn) cColumn.Copy()))
    tCopy.PrimaryKeyColumns.AddRange(PrimaryKeyColumns)
    Return tCopy
  End Function
End Class

Public Class StandInColumn
  Public Name As String
  Public DataType As String
  Public Length As Integer?
  Public Precision As Integer?
  Public Scale As Integer?
  Public IsNullable As Boolean
  Public IsIdentity As Boolean
  Public DefaultText As String
  Public DefaultName As String

  Public Function Copy() As StandInColumn
    Return DirectCast(MemberwiseClone(), StandInColumn)
  End Function
End Class

Public Class QueryResult
  Public ReadOnly Names As String()
  Public ReadOnly Types As Type()
  Public ReadOnly Rows As New List(Of Object())

  Public Sub New(ByVal astrNames As String(), ByVal atTypes As Type())
    Names = astrNames
    Types = atTypes
  End Sub
End Class

''' <summary>
''' An error that the client gets as an ERROR token and raises as SqlException.
''' </summary>
Public Class StandInException
  Inherits Exception
  Public ReadOnly Number As Integer

  Public Sub New(ByVal intNumber As Integer, ByVal strMessage As String)
    MyBase.New(strMessage)
    Number = intNumber
  End Sub
End Class

''' <summary>
''' Splits T-SQL into words, bracketed names, string literals and single symbols, and reads them in
''' turn. Keywords match in any case; "]]" and "''" stand for "]" and "'".
''' </summary>
Public Class SqlReader
  Private ReadOnly lstTokens As New List(Of String)
  Private intPosition As Integer

  Public Sub New(ByVal strSql As String)
    Dim intIndex As Integer = 0
    Do While intIndex < strSql.Length
      Dim chCurrent As Char = strSql(intIndex)
      If Char.IsWhiteSpace(chCurrent) Then
        intIndex += 1
      ElseIf chCurrent = "["c OrElse chCurrent = "'"c Then
        ' The token keeps its opening character, so names and strings stay apart from words.
        Dim chClose As Char = If(chCurrent = "["c, "]"c, "'"c)
        Dim sbToken As New StringBuilder(CStr(chCurrent))
        intIndex += 1
        Do
          If intIndex >= strSql.Length Then
            Throw New StandInException(105, $"Unclosed quotation mark after the character string '{sbToken.ToString().Substring(1)}'.")
          ElseIf strSql(intIndex) <> chClose Then
            sbToken.Append(strSql(intIndex))
            intIndex += 1
          ElseIf intIndex + 1 < strSql.Length AndAlso strSql(intIndex + 1) = chClose Then
            sbToken.Append(chClose)
            intIndex += 2
          Else
            intIndex += 1
            Exit Do
          End If
        Loop
        lstTokens.Add(sbToken.ToString())
      ElseIf IsWordCharacter(chCurrent) Then
        Dim intStart As Integer = intIndex
        Do While intIndex < strSql.Length AndAlso IsWordCharacter(strSql(intIndex))
          intIndex += 1
        Loop
        lstTokens.Add(strSql.Substring(intStart, intIndex - intStart))
      Else
        lstTokens.Add(CStr(chCurrent))
        intIndex += 1
      End If
    Loop
  End Sub

  Private Shared Function IsWordCharacter(ByVal chValue As Char) As Boolean
    Return Char.IsLetterOrDigit(chValue) OrElse "_@#$.".Contains(chValue)
  End Function

  Public ReadOnly Property AtEnd As Boolean
    Get
      Return intPosition >= lstTokens.Count
    End Get
  End Property

  Public Function IsKeyword(ByVal strKeyword As String) As Boolean
    Return Not AtEnd AndAlso lstTokens(intPosition).Equals(strKeyword, StringComparison.OrdinalIgnoreCase)
  End Function

  Public Function Accept(ByVal strKeyword As String) As Boolean
    If Not IsKeyword(strKeyword) Then Return False
    intPosition += 1
    Return True
  End Function

  Public Sub Expect(ByVal strKeyword As String)
    If Not Accept(strKeyword) Then Throw SyntaxError()
  End Sub

  ''' <summary>
  ''' Reads a bracketed name or a bare word.
  ''' </summary>
  Public Function ReadName() As String
    If AtEnd OrElse Not (lstTokens(intPosition).StartsWith("[") OrElse Char.IsLetter(lstTokens(intPosition)(0)) OrElse lstTokens(intPosition)(0) = "_"c) Then
      Throw SyntaxError()
    End If
    intPosition += 1
    Dim strToken As String = lstTokens(intPosition - 1)
    Return If(strToken.StartsWith("["), strToken.Substring(1), strToken)
  End Function

  ''' <summary>
  ''' Reads a string literal, or returns Nothing when the next token is not one.
  ''' </summary>
  Public Function ReadString() As String
    If AtEnd OrElse Not lstTokens(intPosition).StartsWith("'") Then Return Nothing
    intPosition += 1
    Return lstTokens(intPosition - 1).Substring(1)
  End Function

  Public Function ReadInteger() As Integer
    Dim intSign As Integer = If(Accept("-"), -1, 1)
    Dim intValue As Integer
    If AtEnd OrElse Not Integer.TryParse(lstTokens(intPosition), intValue) Then Throw SyntaxError()
    intPosition += 1
    Return intSign * intValue
  End Function

  Public Function SyntaxError() As StandInException
    Return New StandInException(102, If(AtEnd, "Incorrect syntax near the end of the batch.", $"Incorrect syntax near '{lstTokens(intPosition).TrimStart("["c)}'."))
  End Function
End Class
