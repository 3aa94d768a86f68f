''' <summary>
''' Exercises CommandoXML end to end over a small catalog: reading nodes and attributes, adding a
''' node and an attribute, saving to a temporary file and reopening it, and refusing malformed
''' input. The catalog holds two lower-case book elements and one Book, so the counts show which
''' lookups match names with regard to case.
''' </summary>
Public Class CommandoXMLTests
    Private Const CATALOG As String = "<?xml version=""1.0""?><catalog><book id=""b1"" lang=""en""><title>HL7 Basics</title><price>10</price></book>" &
                                      "<book id=""B2""><title>Sockets</title></book><Book/></catalog>"

    <Fact>
    Public Sub ReadsChangesSavesAndReopensADocument()
        Dim oXML As New CommandoXML
        Assert.True(oXML.OpenFromString(CATALOG), oXML.LastError)
        ' GetNodeList matches the tag with case, so Book is left out; CountChildNodes in the third
        ' assert below counts it, giving 3.
        Dim oBooks = oXML.GetNodeList("book")
        Assert.Equal(2, oBooks.Length)
        Assert.Equal("HL7 Basics", oXML.GetChildNodeText(oBooks(0), "TITLE"))
        Assert.Equal(3, oXML.CountChildNodes(oXML.GetRootElement(), "book"))
        Assert.Equal("en", oXML.GetAttributeValue(oBooks(0), "LANG"))
        Assert.Equal("none", oXML.GetAttributeValue(oBooks(1), "lang", "none"))
        ' Attribute name and value both match without case: ID and b2 find the element whose id is
        ' B2.
        Assert.Equal("Sockets", oXML.GetChildNodeText(oXML.GetNodeFromAttribute(oBooks, "ID", "b2"), "title"))

        Dim oAdded = oXML.XMLAddNode(oXML.GetRootElement(), "<book id=""b3""><title>New</title></book>")
        Assert.True(oXML.SetAttribute(oAdded, "lang", "fr"))
        Assert.Contains("<book id=""b3"" lang=""fr""><title>New</title></book></catalog>", CStr(oXML.XML))

        Dim strFile As String = IO.Path.GetTempFileName()
        Try
            Assert.True(oXML.Save(strFile), oXML.LastError)
            Dim oReopened As New CommandoXML
            Assert.True(oReopened.OpenFromFile(strFile), oReopened.LastError)
            Assert.Equal("fr", oReopened.GetAttributeValue(oReopened.GetNodeList("book")(2), "lang"))
        Finally
            IO.File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub MalformedXmlIsRefusedWithTheParseError()
        Dim oXML As New CommandoXML
        Assert.False(oXML.OpenFromString("<catalog>" & vbLf & "<book></catalog>"))
        Assert.False(oXML.OpenFromString("<catalog>" & vbLf & "<book></catalog>", True))
        Assert.StartsWith("Error loading XML", CStr(oXML.LastError))
        Assert.Contains("Line 2", CStr(oXML.LastError))
        Assert.Contains("<book></catalog>", CStr(oXML.LastError))

        Dim strFile As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(strFile, "<kept/>")
            ' After the failed loads, Save must return False and leave the existing file
            ' untouched.
            Assert.False(oXML.Save(strFile))
            Assert.Equal("<kept/>", IO.File.ReadAllText(strFile))
        Finally
            IO.File.Delete(strFile)
        End Try
    End Sub
End Class
