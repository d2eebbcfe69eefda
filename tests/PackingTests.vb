Imports mshtml

Public Class PackingTests

    ''' <summary>
    ''' Wraps iBody in a root that binds the prefix bi to the BI namespace, so the pack markers in a
    ''' test body are recognized.
    ''' </summary>
    Private Shared Function BiDoc(ByVal iBody As String) As BExXMLDoc
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml("<root xmlns:bi='" & BExX3Const.BINamespaceURI & "'>" & iBody & "</root>")
        Return lDoc
    End Function

    <Fact>
    Public Sub J10_PackXML_ThenUnPackXML_GivesBackTheIslands()
        ' The body has each marker: PACKIT under h, two PACKITPREVSIB after x, PACKITATTR with a
        ' name on e and td, and one without a name on f.
        Dim lDoc As BExXMLDoc = BiDoc("<h><bi:PACKIT><i a='1'>t ü</i></bi:PACKIT></h><x/><bi:PACKITPREVSIB>a</bi:PACKITPREVSIB><bi:PACKITPREVSIB><b/></bi:PACKITPREVSIB><e><bi:PACKITATTR name='t'><v>1</v></bi:PACKITATTR></e><f><bi:PACKITATTR><w/></bi:PACKITATTR></f><td><bi:PACKITATTR name='title'><attribute>x ü</attribute></bi:PACKITATTR></td>")
        lDoc.PackXML()
        Assert.Empty(lDoc.GetElementsByTagName("*", BExX3Const.BINamespaceURI))
        Dim lPacked As String = lDoc.DocumentElement.InnerXml
        Assert.DoesNotContain("<i", lPacked)
        Assert.Contains("t=""sapbwpack://", lPacked)

        lDoc.UnPackXML()
        Dim lRoot As XmlElement = lDoc.DocumentElement
        ' After unpacking, h holds one element whose content is the original island, non-ASCII
        ' text included.
        Assert.Equal("<i a=""1"">t ü</i>", lRoot.SelectSingleNode("h/*").InnerXml)
        ' The two PACKITPREVSIB siblings come back as one element in third place under the root,
        ' holding the content of both.
        Assert.Equal("PACKITPREVSIB", lRoot.ChildNodes(2).LocalName)
        Assert.Equal("a<b />", lRoot.ChildNodes(2).InnerXml)
        ' A PACKITATTR, named or not, gives its content back as children of its parent; one
        ' holding an attribute element gets its name moved onto that element.
        Assert.Equal("<e><v>1</v></e><f><w /></f>", lRoot.SelectSingleNode("e").OuterXml & lRoot.SelectSingleNode("f").OuterXml)
        Assert.Equal("<td><attribute name=""title"">x ü</attribute></td>", lRoot.SelectSingleNode("td").OuterXml)
    End Sub

    <Fact>
    Public Sub J10_PACKITPREVSIB_AtTheStartOfItsParent_Throws()
        ' A PACKITPREVSIB that is the first child of its parent has no earlier sibling to pack
        ' into.
        Assert.Throws(Of BExXMLServiceException)(Sub() BiDoc("<bi:PACKITPREVSIB>a</bi:PACKITPREVSIB>").PackXML())
    End Sub

    <Fact>
    Public Sub J10_UnPack_OfTextThatDoesNotParse_IsTracedWithLineNumbers()
        ' The SAPBWPACK value is the UTF-7 form of text that is not well-formed, spread over two
        ' lines.
        Dim lDoc As BExXMLDoc = BiDoc("<h SAPBWPACK='" & EscapingServices.EncStringUTF7("<a>" & vbLf & "</b>") & "'/>")
        Dim lTrace As New StringWriter
        Dim lListener As New TextWriterTraceListener(lTrace)
        Dim lLevel As TraceLevel = BExTrace.TrcApp.Level
        Trace.Listeners.Add(lListener)
        ' Raising TrcApp to Info lets the numbered listing through; level and listener are
        ' restored in Finally so other tests are not traced.
        BExTrace.TrcApp.Level = TraceLevel.Info
        Try
            lDoc.UnPackXML_PACKIT()
        Finally
            BExTrace.TrcApp.Level = lLevel
            Trace.Listeners.Remove(lListener)
        End Try
        ' A failed unpack empties the attribute instead of throwing.
        Assert.Equal("<h SAPBWPACK="""" />", lDoc.DocumentElement.InnerXml)
        Assert.Contains("1: <a>" & Environment.NewLine & "2: </b>", lTrace.ToString())
        Assert.Contains("Unpack Failed", lTrace.ToString())
    End Sub

    <Fact>
    Public Sub J11_PackedAttributeStrings()
        Dim lPacked As String = BExXMLDoc.packAttribute("<a>ü & b</a>")
        Assert.True(BExXMLDoc.isPackedAttribute(lPacked))
        Assert.False(BExXMLDoc.isPackedAttribute("<a/>"))
        Assert.Equal("<a>ü & b</a>", BExXMLDoc.unpackAttribute(lPacked))
        ' A value with the prefix but no valid Base64 after it, or one too short to hold the
        ' prefix, unpacks to an empty string.
        Assert.Equal("", BExXMLDoc.unpackAttribute("sapbwpack://not base64!"))
        Assert.Equal("", BExXMLDoc.unpackAttribute("short"))
    End Sub

    <Fact>
    Public Sub J11_PackedAttributesOnHTMLElements()
        Dim lEl As New HTMLElementStandIn("div")
        Dim lXml As New XmlDocument
        lXml.LoadXml("<cfg k='1'><v>ü</v></cfg>")
        ' Setting a packed XML value also sets the marker attribute to "true".
        BExXMLDoc.setPackedAttributeXMLValue(lEl, "data", lXml.DocumentElement)
        Assert.True(BExXMLDoc.isPackedAttribute(lEl, "data"))
        Assert.Equal("true", lEl.getAttribute(BExXMLDoc.cHASATTRPACKAttributeName, 0))
        Assert.Equal(lXml.DocumentElement.OuterXml, BExXMLDoc.getPackedAttributeXMLValue(lEl, "data").OuterXml)
        Assert.Equal(lXml.DocumentElement.OuterXml, BExXMLDoc.getPackedAttributeStringValue(lEl, "data"))

        ' Setting Nothing removes the value attribute but leaves the marker in place.
        BExXMLDoc.setPackedAttributeXMLValue(lEl, "data", CType(Nothing, XmlElement))
        Assert.Null(lEl.getAttribute("data", 0))
        Assert.Equal("true", lEl.getAttribute(BExXMLDoc.cHASATTRPACKAttributeName, 0))

        lEl.setAttribute("n", "42", 1)
        ' A plain value is not packed and reads as empty, just as a missing attribute does.
        Assert.Equal("", BExXMLDoc.getPackedAttributeStringValue(lEl, "n"))
        Assert.Equal("", BExXMLDoc.getPackedAttributeStringValue(lEl, "missing"))
        Assert.False(BExXMLDoc.isPackedAttribute(lEl, "missing"))
        lEl.setAttribute("bad", "4x", 1)
        ' GetAttributeSafeInt gives the default when the attribute is missing or is not a whole
        ' number, as with "4x".
        Assert.Equal(42, HTMLDOMServices.GetAttributeSafeInt(lEl, "n", 7))
        Assert.Equal(7, HTMLDOMServices.GetAttributeSafeInt(lEl, "missing", 7))
        Assert.Equal(7, HTMLDOMServices.GetAttributeSafeInt(lEl, "bad", 7))
    End Sub

    <Fact>
    Public Sub J12_EncStringQ_DecStringQ()
        Dim lDoc As New BExXMLDoc
        ' EncStringQ writes each character as four hex digits of its code, A as 0041 and b as
        ' 0062; DecStringQ drops a trailing group shorter than four digits, as in 004100.
        Assert.Equal("00410062", lDoc.EncStringQ("Ab"))
        Assert.Equal("Ab", lDoc.DecStringQ("00410062"))
        Assert.Equal("A", lDoc.DecStringQ("004100"))
        Assert.Equal("<ü €>", lDoc.DecStringQ(lDoc.EncStringQ("<ü €>")))
    End Sub

End Class
