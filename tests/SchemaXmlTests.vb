Imports DatabaseUpgrade

''' <summary>
''' Jobs 1 and 2: schemas saved as XML and loaded back.
''' </summary>
Public Class SchemaXmlTests

  ''' <summary>
  ''' Each call builds fresh objects, so callers may edit the result freely. Customer has an
  ''' identity key and a nullable column with a default. Price has char, MAX (-1) and decimal(18,2)
  ''' columns and a two-column key in Region, Code order.
  ''' </summary>
  Friend Shared Function TwoTableSchema() As Database
    Dim dResult As New Database
    Dim tCustomer As New Table With {.TableName = "Customer"}
    tCustomer.Columns.Add(New Column With {.FieldName = "Id", .FieldType = "int", .IsIdentity = True})
    tCustomer.Columns.Add(New Column With {.FieldName = "Name", .FieldType = "nvarchar", .FieldTypeParam1 = 50})
    tCustomer.Columns.Add(New Column With {.FieldName = "Status", .FieldType = "nvarchar", .FieldTypeParam1 = 10, .IsNullable = True, .DefaultValue = "new"})
    tCustomer.PrimaryKeys.Add("Id")
    dResult.Tables.Add(tCustomer)

    Dim tPrice As New Table With {.TableName = "Price"}
    tPrice.Columns.Add(New Column With {.FieldName = "Region", .FieldType = "char", .FieldTypeParam1 = 2})
    tPrice.Columns.Add(New Column With {.FieldName = "Code", .FieldType = "nvarchar", .FieldTypeParam1 = -1})
    tPrice.Columns.Add(New Column With {.FieldName = "Amount", .FieldType = "decimal", .FieldTypeParam1 = 18, .FieldTypeParam2 = 2})
    tPrice.PrimaryKeys.AddRange({"Region", "Code"})
    dResult.Tables.Add(tPrice)
    Return dResult
  End Function

  ''' <summary>
  ''' Flattens a schema to text so a test can compare whole schemas in one assert. Each table gives
  ''' a line with its keys joined by commas, then one line per column indented two spaces. An unset
  ''' parameter prints as nothing, so int shows three spaces, and a missing default prints as a
  ''' dash. Lines are joined with LF and have no trailing break.
  ''' </summary>
  Friend Shared Function Describe(ByVal dDatabase As Database) As String
    Dim lstLines As New List(Of String)
    For Each tTable As Table In dDatabase.Tables
      lstLines.Add(tTable.TableName & " key(" & String.Join(",", tTable.PrimaryKeys) & ")")
      For Each cColumn As Column In tTable.Columns
        lstLines.Add($"  {cColumn.FieldName} {cColumn.FieldType} {cColumn.FieldTypeParam1} {cColumn.FieldTypeParam2} null={cColumn.IsNullable} id={cColumn.IsIdentity} default={If(cColumn.DefaultValue, "-")}")
      Next
    Next
    Return String.Join(vbLf, lstLines)
  End Function

  <Fact>
  Public Sub SavedSchemaLoadsBackTheSameThroughEveryForm()
    Dim dSchema As Database = TwoTableSchema()
    Dim strExpected As String = Describe(dSchema)

    ' Each save form is loaded back through its matching load and must describe the same as the
    ' original.
    Assert.Equal(strExpected, Describe(Schema.LoadSchemaFromString(Schema.SaveSchemaXmlString(dSchema))))
    Assert.Equal(strExpected, Describe(Schema.LoadSchema(Schema.SaveSchemaXmlDocument(dSchema))))

    Using msStream As New MemoryStream
      Schema.SaveSchema(dSchema, msStream)
      ' Saving leaves the stream at its end, so it is rewound before loading.
      msStream.Position = 0
      Assert.Equal(strExpected, Describe(Schema.LoadSchema(msStream)))
    End Using

    ' GetTempFileName creates an empty file, which the Finally deletes even when an assert fails.
    Dim strFile As String = Path.GetTempFileName()
    Try
      Schema.SaveSchemaToFile(dSchema, strFile)
      Assert.Equal(strExpected, Describe(Schema.LoadSchemaFromFile(strFile)))
    Finally
      File.Delete(strFile)
    End Try
  End Sub

  <Fact>
  Public Sub TurkishCultureLoadsAndScriptsTheSame()
    ' Under Turkish casing "IsNullable" lowers to a dotless i and "int" uppers to a dotted I.
    Dim dSchema As Database = TwoTableSchema()
    ' The XML and scripts are made under the original culture, so only the load and the second
    ' script run see tr-TR.
    Dim strXml As String = Schema.SaveSchemaXmlString(dSchema)
    Dim lstScripts As List(Of String) = Schema.GenerateUpgradeScripts(New Database, dSchema)
    Dim ciCulture As CultureInfo = CultureInfo.CurrentCulture
    CultureInfo.CurrentCulture = New CultureInfo("tr-TR")
    Try
      Dim dLoaded As Database = Schema.LoadSchemaFromString(strXml)
      Assert.Equal(Describe(dSchema), Describe(dLoaded))
      Assert.Equal(lstScripts, Schema.GenerateUpgradeScripts(New Database, dLoaded))
    Finally
      ' The culture is restored in Finally so later tests on the thread keep their culture.
      CultureInfo.CurrentCulture = ciCulture
    End Try
  End Sub

  <Fact>
  Public Sub HandWrittenXmlLoadsWhateverTheLetterCase()
    ' Element and attribute names vary in case, a comment sits among the tables, an unknown
    ' attribute appears and a second tables element follows. Only the first tables element is
    ' read, so Ignored never appears.
    Dim strXml As String = "<database><Tables><!-- note --><TABLE NAME=""Item"">" &
      "<columns><COLUMN fieldname=""Sku"" FIELDTYPE=""varchar"" FieldTypeParam1=""20"" isnullable=""true"" Unknown=""x"" />" &
      "<column FieldName=""Price"" FieldType=""money"" DEFAULTVALUE=""0"" IsIdentity=""FALSE"" /></columns>" &
      "<primarykeys><KEY>Sku</KEY></primarykeys></TABLE></Tables><tables><Table name=""Ignored"" /></tables></database>"

    Dim dSchema As Database = Schema.LoadSchema(New StringReader(strXml))

    ' Attributes left out come back as unset parameters, false flags and no default.
    Assert.Equal("Item key(Sku)" & vbLf &
                 "  Sku varchar 20  null=True id=False default=-" & vbLf &
                 "  Price money   null=False id=False default=0", Describe(dSchema))
  End Sub

  <Fact>
  Public Sub MalformedNumberOrBooleanThrows()
    ' A flag that is not true or false, or a parameter that is not a number, raises
    ' FormatException instead of falling back to a default.
    Assert.Throws(Of FormatException)(Function() Schema.LoadSchemaFromString("<Database><Tables><Table name=""T""><Columns><Column FieldName=""A"" IsNullable=""yes"" /></Columns></Table></Tables></Database>"))
    Assert.Throws(Of FormatException)(Function() Schema.LoadSchemaFromString("<Database><Tables><Table name=""T""><Columns><Column FieldName=""A"" FieldTypeParam1=""ten"" /></Columns></Table></Tables></Database>"))
  End Sub

End Class
