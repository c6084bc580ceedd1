' Holds a table's name, columns, primary key column names and primary key constraint name, and
' converts the table to and from XML. Save builds a Table element with a name attribute and a
' Columns element filled by each Column's own Save. It adds a PrimaryKeys element of Key children
' only when keys exist. Load reads the same shape back, matching names without regard to case and
' skipping non-element nodes, so a saved table loads back with the same columns and keys.
Imports System.Xml

Public Class Table
	Public TableName As String
	Public Columns As New List(Of Column)()
	Public PrimaryKeys As New List(Of String)()
	''' <summary>
	''' Neither Save nor Load reads or writes this field, so it is lost on an XML round trip;
	''' GenerateDropPrimaryKeyConstraint reads it.
	''' </summary>
	Public PrimaryKeyConstraint As String

	''' <summary>
	''' Save the descriptor.
	''' </summary>
	''' <param name="xdDocument">XML document.</param>
	''' <returns></returns>
	Friend Function Save(ByVal xdDocument As XmlDocument) As XmlElement
		Dim xeTable As XmlElement = xdDocument.CreateElement("Table")
		Dim xaTableName As XmlAttribute = xdDocument.CreateAttribute("name")
		xaTableName.Value = Me.TableName
		xeTable.Attributes.Append(xaTableName)

		Dim xeColumns As XmlElement = xdDocument.CreateElement("Columns")
		For Each c As Column In Me.Columns
			xeColumns.AppendChild(c.Save(xdDocument))
		Next
		xeTable.AppendChild(xeColumns)

		' When the list is empty the PrimaryKeys element is left out, and Load then leaves an
		' empty list.
		If Not Me.PrimaryKeys Is Nothing AndAlso Me.PrimaryKeys.Count > 0 Then
			Dim xePrimaryKeys As XmlElement = xdDocument.CreateElement("PrimaryKeys")
			Dim xeKey As XmlElement
			For Each pk As String In Me.PrimaryKeys
				xeKey = xdDocument.CreateElement("Key")
				xeKey.AppendChild(xdDocument.CreateTextNode(pk))
				xePrimaryKeys.AppendChild(xeKey)
			Next
			xeTable.AppendChild(xePrimaryKeys)
		End If

		Return xeTable
	End Function

	''' <summary>
	''' Load the descriptor.
	''' </summary>
	''' <param name="xeElement">XML element.</param>
	''' <returns></returns>
	Friend Shared Function Load(ByVal xeElement As XmlElement) As Table
		Dim res As New Table()

		Dim xnNode As XmlNode
		Dim xaAttribute As XmlAttribute
		' If no attribute is named name in any case, TableName stays Nothing.
		For Each xaAttribute In xeElement.Attributes
			If xaAttribute.Name.ToLower() = "name" Then
				res.TableName = xaAttribute.Value
			End If
		Next

		Dim xnColumn As XmlNode
		Dim xnPrimaryKey As XmlNode
		' Unknown elements, comments and whitespace are skipped. A repeated Columns or PrimaryKeys
		' element adds to the lists instead of replacing them.
		For Each xnNode In xeElement.ChildNodes
			If TypeOf xnNode Is XmlElement Then
				If xnNode.Name.ToLower() = "columns" Then
					For Each xnColumn In xnNode.ChildNodes
						If TypeOf xnColumn Is XmlElement AndAlso xnColumn.Name.ToLower() = "column" Then
							res.Columns.Add(Column.Load(xnColumn))
						End If
					Next
				ElseIf xnNode.Name.ToLower() = "primarykeys" Then
					For Each xnPrimaryKey In xnNode.ChildNodes
						If TypeOf xnPrimaryKey Is XmlElement AndAlso xnPrimaryKey.Name.ToLower() = "key" Then
							' InnerText collects all text under Key untrimmed, so surrounding
							' whitespace becomes part of the name.
							res.PrimaryKeys.Add(xnPrimaryKey.InnerText)
						End If
					Next
				End If
			End If
		Next

		Return res
	End Function
End Class
