Imports nsSellanoDst

''' <summary>
''' Checks clsXmlDocumentEx.Validate against a small schema written to a temp folder.
''' </summary>
Public Class XmlValidateTests

    <Fact>
    Public Sub ValidateListsSchemaErrorsAndNoneForAValidFile()
        Dim strFolder As String = TestHelpers.NewTempFolder()
        Dim strXsd As String = Path.Combine(strFolder, "s.xsd")
        ' The schema allows an element a in namespace urn:t that holds at most two int elements n.
        File.WriteAllText(strXsd, "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" targetNamespace=""urn:t"" xmlns=""urn:t"" elementFormDefault=""qualified"">" &
                                  "<xs:element name=""a""><xs:complexType><xs:sequence><xs:element name=""n"" type=""xs:int"" maxOccurs=""2""/></xs:sequence></xs:complexType></xs:element></xs:schema>")
        Dim strGood As String = Path.Combine(strFolder, "good.xml")
        File.WriteAllText(strGood, "<a xmlns=""urn:t""><n>1</n><n>2</n></a>")
        Dim strBad As String = Path.Combine(strFolder, "bad.xml")
        ' bad.xml breaks the schema twice: x is not an int, and a third n exceeds maxOccurs. The
        ' count of 2 below shows that Validate collects every error instead of stopping at the
        ' first.
        File.WriteAllText(strBad, "<a xmlns=""urn:t""><n>x</n><n>2</n><n>3</n></a>")

        Assert.Empty(clsXmlDocumentEx.Validate("urn:t", strXsd, strGood))
        Assert.Equal(2, clsXmlDocumentEx.Validate("urn:t", strXsd, strBad).Count)
    End Sub

End Class
