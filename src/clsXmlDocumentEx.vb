' An XmlDocument subclass with helpers that add attributes and child elements, read attribute or
' node text with fallbacks, and validate an XML file against an XSD. The numeric attribute readers
' call XmlGetAttributeString for the existence flag and the raw text, then convert it. Validate
' and ValidationEvent share one Shared error collection. Validate replaces that collection, reads
' the file while the handler appends error messages to it, and then returns it.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Windows.Forms
Imports System.Collections.Specialized

Public Class clsXmlDocumentEx
  Inherits XmlDocument

  ''' <summary>
  ''' ValidationEvent adds to this list without a Nothing check, so it must be created before any
  ''' reader raises validation events.
  ''' </summary>
  Private Shared mobjStringCollectionErrors As StringCollection

#Region "Write"
  Public Sub XmlAddAttribute( _
                            ByRef objXmlElement As XmlElement, _
                            ByRef strName As String, _
                            ByRef strValue As String, _
                            ByRef blnAdd As Boolean)

    Try

      If Not (objXmlElement Is Nothing) Then

        ' The XPath "@" & strName selects an attribute of this element only. For example, "id"
        ' becomes "@id".
        Dim objNode As XmlAttribute = CType(objXmlElement.SelectSingleNode("@" & strName), XmlAttribute)

        ' A missing attribute is created only when blnAdd is True. Otherwise the element is left
        ' unchanged.
        If objNode Is Nothing And blnAdd Then
          objNode = CreateAttribute(strName)
          objXmlElement.SetAttributeNode(objNode)
        End If

        If Not (objNode Is Nothing) Then objNode.Value = strValue

      End If

    Catch ex As Exception
      Throw

    End Try

  End Sub

  Public Function XmlGetAttributeInteger( _
                          ByRef objXmlElement As Xml.XmlElement, _
                          ByRef strName As String, _
                          ByRef intValue As Integer, _
                          ByRef intDefault As Integer) As Boolean

    Dim strValue As String = ""

    ' Returns whether the attribute exists. If the attribute is missing or its text is not
    ' numeric, intValue keeps the value the caller passed in. CInt rounds half to even, so "12.5"
    ' becomes 12.
    XmlGetAttributeInteger = XmlGetAttributeString(objXmlElement, strName, strValue, "")

    If IsNumeric(strValue) Then intValue = CInt(strValue)

  End Function

  Public Function XmlGetAttributeDouble( _
                          ByRef objXmlElement As Xml.XmlElement, _
                          ByRef strName As String, _
                          ByRef dblValue As Double, _
                          ByRef dblDefault As Double) As Boolean

    Dim strValue As String = ""

    XmlGetAttributeDouble = XmlGetAttributeString(objXmlElement, strName, strValue, "")

    ' As with the integer reader, a missing or non-numeric attribute leaves dblValue as passed in,
    ' while the return value still reports whether the attribute exists.
    If IsNumeric(strValue) Then dblValue = CDbl(strValue)

  End Function


  Public Function XmlGetAttributeString( _
                      ByRef objXmlElement As Xml.XmlElement, _
                      ByRef strName As String, _
                      ByRef strValue As String, _
                      ByRef strDefault As String) As Boolean

    XmlGetAttributeString = False

    ' The default is assigned first, so strValue holds a defined result when the element is
    ' Nothing or the attribute is absent. Both of those cases return False.
    strValue = strDefault

    If Not (objXmlElement Is Nothing) Then

      Dim objNode As Xml.XmlAttribute = CType(objXmlElement.SelectSingleNode("@" & strName), Xml.XmlAttribute)

      If Not (objNode Is Nothing) Then

        strValue = objNode.Value : XmlGetAttributeString = True

      End If

    End If

  End Function


  Public Function XmlAddChildNode( _
                          ByRef objXmlElement As XmlElement, _
                          ByRef strName As String, _
                          ByRef strValue As String, _
                          ByRef blnForceAdd As Boolean) As XmlElement

    Dim objElement As XmlElement
    XmlAddChildNode = Nothing

    Try

      'See If The Node Exists
      objElement = Nothing
      ' Without blnForceAdd, strName is evaluated as XPath and the first matching child is reused.
      ' With blnForceAdd, a new child is always appended, even if one with that name already
      ' exists.
      If blnForceAdd = False Then
        objElement = CType(objXmlElement.SelectSingleNode(strName), XmlElement)
      End If

      'If Our Node Does Not Exist, Then Create And Add It
      If (objElement Is Nothing) Then
        ' The element is created in no namespace and is owned by this document.
        objElement = CType(MyBase.CreateNode(Xml.XmlNodeType.Element, strName, ""), XmlElement)
        If objElement IsNot Nothing Then objXmlElement.AppendChild(objElement)
      End If

      'Set The Node Value Using The Value Provided
      If objElement IsNot Nothing Then
        'Write The Value
        If strValue <> "" Then objElement.InnerText = strValue
        ' An empty strValue skips the write above, so a found element keeps its existing text.
        XmlAddChildNode = objElement
      End If

    Catch ex As Exception
      Throw

    End Try

  End Function
#End Region
#Region "Read"

  Public Function Read( _
                   ByRef objParentNode As XmlNode, _
                   ByRef strNodeName As String, _
                   ByRef strAttribute As String, _
                   ByRef strDefault As String) As String

    Dim objNode As XmlNode
    Read = strDefault

    Try

      ' strNodeName is an XPath relative to the parent node, and only the first match is read.
      objNode = objParentNode.SelectSingleNode(strNodeName)

      If Not (objNode Is Nothing) Then

        ' An empty attribute name reads the node's own text. If the node or the attribute is
        ' missing, the caller's default is returned.
        If strAttribute = "" Then
          Read = objNode.InnerText
        Else
          If Not objNode.Attributes(strAttribute) Is Nothing Then
            Read = objNode.Attributes(strAttribute).InnerText
          End If
        End If

      End If

    Catch ex As Exception
      Throw
    End Try

  End Function
#End Region

#Region "Validate"
  Public Class HandledException
    Inherits System.ApplicationException
    Public Sub New(ByRef strMsg As String)
      MyBase.New(strMsg)
    End Sub
  End Class

  Public Shared Function Validate(ByRef strTargetNamespace As String, ByRef strPathXsd As String, ByRef strPathXml As String) As StringCollection
    'Purpose:  Validate an XML instance document
    'Notes:    
    '   The target namespace of the XML instance documnet must match the target
    '   namespace of the Xml Schema definition
    Try
      ' A fresh collection per call keeps earlier results out. It must exist before the reader
      ' starts, because the handler writes to it.
      mobjStringCollectionErrors = New StringCollection()

      'Create An XmlSchemeSet Object That Holds The Schema Documents That
      'Validate The XML Document
      Dim objXmlSchemaSet As XmlSchemaSet = New XmlSchemaSet()
      objXmlSchemaSet.Add(strTargetNamespace, strPathXsd)

      'Set The Validation Settings Of The Reader
      'Default Validation Type Is Schema, But Set It Explicitly Anyway
      Dim objSettings As XmlReaderSettings = New XmlReaderSettings()
      objSettings.ValidationType = ValidationType.Schema
      objSettings.Schemas = objXmlSchemaSet

      'Set The ValidationEventHandler To An Event If You Want To Collect
      'All Validation Errors Prior To Outputting
      AddHandler objSettings.ValidationEventHandler, AddressOf ValidationEvent

      'Create The XmlReader Assign The Schemes To It And Validate
      Dim objXmlReader As XmlReader
      ' With a handler attached, schema violations go to the handler instead of being thrown, so
      ' reading continues past them. Malformed XML still throws.
      objXmlReader = XmlReader.Create(strPathXml, objSettings)

      Try
        ' The empty loop only drives the validating reader through the whole file.
        While (objXmlReader.Read())
        End While

      Finally
        'Close The Reader, also when reading throws
        Try
          ' Failures from Close are swallowed, so they cannot replace an exception raised while
          ' reading.
          objXmlReader.Close()
        Catch ex As Exception
        End Try
      End Try

    Catch ex As Exception
      Throw
    End Try

    ' An empty collection means no error-severity messages were reported. Warnings are never
    ' included.
    Return mobjStringCollectionErrors

  End Function

  Private Shared Sub ValidationEvent(ByVal errorid As Object, ByVal args As ValidationEventArgs)
    Try

      ' Warnings are ignored; only error severity is recorded.
      If args.Severity = XmlSeverityType.Error Then
        mobjStringCollectionErrors.Add(args.Message)
      End If

    Catch ex As Exception
      Throw

    End Try
  End Sub
#End Region

End Class
