' Serializes a list of tables to an XmlDocument with a Database root holding one Tables element,
' each child built by Table.Save, and rebuilds a Database from such a document; Load never checks
' the root element's name.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Xml

Public Class Database
  Public Tables As New List(Of Table)

  Friend Function Save() As XmlDocument

    Dim xdDocument As XmlDocument = New XmlDocument
    Dim xeDatabase As XmlElement = xdDocument.CreateElement("Database")
    Dim xeTables As XmlElement = xdDocument.CreateElement("Tables")

    For Each tTable As Table In Tables
      xeTables.AppendChild(tTable.Save(xdDocument))
    Next

    xeDatabase.AppendChild(xeTables)

    xdDocument.AppendChild(xeDatabase)

    Save = xdDocument

  End Function

  Friend Shared Function Load(ByVal xdDocument As XmlDocument) As Database

    Dim dResult As Database = New Database

    ' Only a child element named exactly "Tables" is read, while table elements inside it match
    ' "table" in any case; comments, text and other nodes are skipped.
    For Each xnNode As XmlNode In xdDocument.DocumentElement.ChildNodes
      If TypeOf xnNode Is XmlElement AndAlso xnNode.Name = "Tables" Then
        For Each xnTable As XmlNode In xnNode.ChildNodes
          If TypeOf xnTable Is XmlElement AndAlso xnTable.Name.ToLower = "table" Then
            dResult.Tables.Add(Table.Load(CType(xnTable, XmlElement)))
          End If
        Next
      End If
    Next

    Load = dResult

  End Function

End Class
