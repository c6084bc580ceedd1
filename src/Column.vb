Option Explicit On
Option Strict On

Imports System.Xml

''' <summary>
''' Holds one column definition that Save writes as a Column element's attributes and Load reads
''' back into a new instance.
''' </summary>
Public Class Column
  Public FieldName As String
  Public FieldType As String
  ''' <summary>
  ''' Nothing means no FieldTypeParam1 attribute is written, and Load leaves the field Nothing when
  ''' the attribute is absent.
  ''' </summary>
  Public FieldTypeParam1 As Integer?
  Public FieldTypeParam2 As Integer?
  Public IsNullable As Boolean
  ''' <summary>
  ''' An empty string differs from Nothing here: it is still written as an attribute, so Load
  ''' restores an empty string rather than Nothing.
  ''' </summary>
  Public DefaultValue As String
  Public IsIdentity As Boolean
  Public DefaultValueConstraintName As String

  ''' <summary>
  ''' Optional values are written only when set, so Load leaves them as Nothing.
  ''' DefaultValueConstraintName is never written.
  ''' </summary>
  Friend Function Save(ByVal xdDocument As XmlDocument) As XmlElement

    ' The element is created by the document but not attached to it; the caller must append the
    ' returned element.
    Dim xeColumn As XmlElement = xdDocument.CreateElement("Column")

    xeColumn.Attributes.Append(CreateAttribute(xdDocument, "FieldName", FieldName))
    xeColumn.Attributes.Append(CreateAttribute(xdDocument, "FieldType", FieldType))
    If FieldTypeParam1.HasValue Then
      xeColumn.Attributes.Append(CreateAttribute(xdDocument, "FieldTypeParam1", CStr(FieldTypeParam1.Value)))
    End If
    If FieldTypeParam2.HasValue Then
      xeColumn.Attributes.Append(CreateAttribute(xdDocument, "FieldTypeParam2", CStr(FieldTypeParam2.Value)))
    End If
    ' CStr of a Boolean gives "True" or "False", which Boolean.Parse in Load accepts.
    xeColumn.Attributes.Append(CreateAttribute(xdDocument, "IsNullable", CStr(IsNullable)))
    If DefaultValue IsNot Nothing Then
      xeColumn.Attributes.Append(CreateAttribute(xdDocument, "DefaultValue", DefaultValue))
    End If
    xeColumn.Attributes.Append(CreateAttribute(xdDocument, "IsIdentity", CStr(IsIdentity)))

    Save = xeColumn

  End Function

  ''' <summary>
  ''' The attribute belongs to xdDocument, as Append on that document's element requires, but it
  ''' stays unattached until the caller appends it.
  ''' </summary>
  Private Function CreateAttribute(ByVal xdDocument As XmlDocument, ByVal strName As String, ByVal strValue As String) As XmlAttribute
    Dim xaResult As XmlAttribute = xdDocument.CreateAttribute(strName)
    xaResult.Value = strValue
    CreateAttribute = xaResult
  End Function

  Friend Shared Function Load(ByVal xeElement As XmlElement) As Column

    ' Absent attributes leave the defaults of a new Column: both Booleans are False and the
    ' strings are Nothing.
    Dim cResult As Column = New Column

    ' Attribute names match in any case and unknown ones are ignored. A malformed number or
    ' Boolean makes Parse throw.
    For Each xaAttribute As XmlAttribute In xeElement.Attributes

      ' Names differing only in case, such as FieldName and fieldname, can both be present; the
      ' later one in attribute order wins.
      Select Case xaAttribute.Name.ToLowerInvariant
        Case "fieldname"
          cResult.FieldName = xaAttribute.Value
        Case "fieldtype"
          cResult.FieldType = xaAttribute.Value
        Case "fieldtypeparam1"
          ' For example, "12" gives 12, while an empty value throws.
          cResult.FieldTypeParam1 = Integer.Parse(xaAttribute.Value)
        Case "fieldtypeparam2"
          cResult.FieldTypeParam2 = Integer.Parse(xaAttribute.Value)
        Case "isnullable"
          cResult.IsNullable = Boolean.Parse(xaAttribute.Value)
        Case "defaultvalue"
          cResult.DefaultValue = xaAttribute.Value
        Case "isidentity"
          cResult.IsIdentity = Boolean.Parse(xaAttribute.Value)
      End Select

    Next

    Load = cResult

  End Function

End Class
