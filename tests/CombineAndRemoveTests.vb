Imports DatabaseUpgrade

''' <summary>
''' Jobs 6 and 7: combining two schemas and removing a table from one.
''' </summary>
Public Class CombineAndRemoveTests

  <Fact>
  Public Sub CombineSchemaKeepsTheMostInclusiveColumns()
    Dim dFirst As Database = SchemaXmlTests.TwoTableSchema()
    Dim dSecond As New Database
    Dim tCustomer As New Table With {.TableName = "CUSTOMER"}
    tCustomer.Columns.Add(New Column With {.FieldName = "Name", .FieldType = "nvarchar", .FieldTypeParam1 = -1})
    tCustomer.Columns.Add(New Column With {.FieldName = "Status", .FieldType = "nvarchar", .FieldTypeParam1 = 5, .DefaultValue = "new"})
    tCustomer.Columns.Add(New Column With {.FieldName = "Id", .FieldType = "int", .IsNullable = True})
    tCustomer.Columns.Add(New Column With {.FieldName = "OnlyHere", .FieldType = "int"})
    tCustomer.PrimaryKeys.Add("Name")
    dSecond.Tables.Add(tCustomer)
    dSecond.Tables.Add(New Table With {.TableName = "SecondOnly"})

    Dim dCombined As Database = Schema.CombineSchema(dFirst, dSecond)

    Assert.Equal(2, dCombined.Tables.Count)
    ' The Price table passes through as the same object rather than a copy. It is removed here so
    ' that Describe covers Customer alone.
    Assert.Same(dFirst.Tables(1), dCombined.Tables(1))
    dCombined.Tables.RemoveAt(1)
    ' Each merged column takes the wider form. Name becomes MAX (-1) over 50, and Status keeps 10
    ' over 5. Id and Status are nullable because one side allows nulls.
    Assert.Equal("Customer key(Id)" & vbLf &
                 "  Id int   null=True id=True default=-" & vbLf &
                 "  Name nvarchar -1  null=False id=False default=-" & vbLf &
                 "  Status nvarchar 10  null=True id=False default=new",
                 SchemaXmlTests.Describe(dCombined))

    dSecond.Tables(0).Columns(0).FieldType = "varchar"
    ' A column with the same name but another type cannot be merged. xUnit's Throws needs the
    ' exact type, so the error raised is a plain Exception.
    Dim exMismatch As Exception = Assert.Throws(Of Exception)(Function() Schema.CombineSchema(dFirst, dSecond))
    Assert.Equal("Field type mismatch on column ""Name""", exMismatch.Message)
  End Sub

  <Fact>
  Public Sub RemoveTableIfExistsRemovesEveryMatchIgnoringCase()
    Dim dSchema As Database = SchemaXmlTests.TwoTableSchema()
    dSchema.Tables.Add(New Table With {.TableName = "CUSTOMER"})

    Schema.RemoveTableIfExists(dSchema, "customer")
    Schema.RemoveTableIfExists(dSchema, "Missing")

    Assert.Equal({"Price"}, dSchema.Tables.Select(Function(tTable) tTable.TableName))
  End Sub

End Class
