Imports System.Xml.Xsl

Public Class TransformTests
    Inherits RootFolderTest

    <Fact>
    Public Sub J3_Transform_WithParam_IncludeAndDocument_BesideTheStylesheet()
        ' common.xsl holds only the named template, so "hello " appears in the output only if the
        ' include href resolves beside main.xsl in the xsl folder.
        WriteFile("xsl/common.xsl", "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template name='greet'>hello </xsl:template></xsl:stylesheet>")
        ' document('data.xml') has to resolve beside the stylesheet in the same way.
        WriteFile("xsl/data.xml", "<data>from data</data>")
        WriteFile("xsl/main.xsl", "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:include href='common.xsl'/><xsl:param name='who'/>" &
                  "<xsl:template match='/'><out><xsl:call-template name='greet'/><xsl:value-of select='$who'/>, <xsl:value-of select=""document('data.xml')/data""/></out></xsl:template></xsl:stylesheet>")
        ' The expected text "hello you, from data" joins, in order, the included template, the
        ' "who" parameter and the element loaded by document().
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddParam("who", "you")
        ' The stylesheet is fetched by its relative path through BExXThree.XMLDocs.ItemSafe, and
        ' its relative hrefs then resolve in that folder.
        Dim lResult As BExXMLDoc = Doc("<in/>").Transform(BExXThree.XMLDocs.ItemSafe("xsl/main.xsl"), lArgs)
        Assert.Equal("<out>hello you, from data</out>", lResult.OuterXml)
    End Sub

    <Fact>
    Public Sub J3_Resolver_ContextAndRootURIs_FilesAndCachedScratchDocuments()
        WriteFile("ctx/Ctx.xml", "<c>context</c>")
        WriteFile("Root.xml", "<r>root</r>")
        Dim lScratch As BExXMLDoc = Doc("<s>scratch</s>")
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddParam("CONTEXTDIR", "ctx/")
        lArgs.AddXMLDoc("scratchkey", lScratch)
        Dim lXsl As BExXMLDoc = Doc(Xsl("<o><xsl:value-of select=""document('bwcontexturi://Ctx.xml')/c""/>|<xsl:value-of select=""document('bwrooturi://Root.xml')/r""/>|" &
                                       "<xsl:value-of select=""document(concat('bwrooturi://', $scratchkey))/s""/></o>", "scratchkey"))
        ' The three '|'-separated values show each lookup route working: a file under CONTEXTDIR,
        ' a file under the root, and the registered scratch document.
        Assert.Equal("<o>context|root|scratch</o>", Doc("<in/>").Transform(lXsl, lArgs).OuterXml)

        Dim lWriter As New StringWriter
        ' This overload takes the plain XsltArgs and a TextWriter and must resolve the same URIs;
        ' Contains allows for anything the writer emits around the element.
        Doc("<in/>").Transform(lXsl, lArgs.XsltArgs, lWriter)
        Assert.Contains("<o>context|root|scratch</o>", lWriter.ToString())
    End Sub

    <Fact>
    Public Sub J3_Transform_BadStylesheet_ThrowsServiceException()
        ' xsl:bogus is not an XSLT instruction, so the stylesheet fails to compile; Assert.Throws
        ' requires exactly BExXMLServiceException to surface.
        Assert.Throws(Of BExXMLServiceException)(Function() Doc("<in/>").Transform(Doc("<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:bogus/></xsl:stylesheet>"), New BExXSLTArgumentList))
    End Sub

    <Fact>
    Public Sub J4_Transform_NONXML_GivesTextDoc()
        ' A file named temp under the root leaves no room for a temp folder; the text needs none.
        WriteFile("temp", "")
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddParam("n", "3")
        ' With method='text', the escaped &lt; and &amp; come out as literal < and &, and the
        ' result has no root element.
        Dim lXsl As BExXMLDoc = Doc("<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='text'/><xsl:param name='n'/>" &
                                    "<xsl:template match='/'>a &lt; <xsl:value-of select='$n'/> &amp; no root</xsl:template></xsl:stylesheet>")
        ' Only the NONXML mode returns a BExTextDoc, which this cast requires.
        Dim lText As BExTextDoc = CType(Doc("<in/>").Transform(lXsl, lArgs, BExXMLDoc.ENUMXSLTransformationType.NONXML), BExTextDoc)
        Assert.Equal("a < 3 & no root", lText.ToString())
        ' For a text document, the indented and HTML renderings are the same plain text.
        Assert.Equal(lText.ToString(), lText.ToIndentString())
        Assert.Equal(lText.ToString(), lText.ToHTMLString)
        Assert.Equal(BExXMLDoc.XMLDocType.NONXML, lText.DocType)
        ' ToFile takes a path relative to the root, and the t folder does not exist before this
        ' call.
        lText.ToFile("t/out.txt")
        Assert.Equal("a < 3 & no root", File.ReadAllText(Path.Combine(Root, "t/out.txt")))
        ' LoadNonXML replaces the text, so the second file, written through ToFileFN with a full
        ' path, holds "other".
        lText.LoadNonXML("other")
        lText.ToFileFN(Path.Combine(Root, "t/full.txt"), False)
        Assert.Equal("other", File.ReadAllText(Path.Combine(Root, "t/full.txt")))
    End Sub

    <Fact>
    Public Sub J5_Transform_MSXML40_GivesTheStandardResult()
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddParam("p", "value")
        ' Parameter m is bound in namespace urn:x:y, which the stylesheet matches as u:m.
        lArgs.AddParam("m", "urn:x:y", "M")
        ' exclude-result-prefixes='u' keeps the urn:x:y declaration off <o>, so the expected
        ' markup carries no xmlns attribute.
        Dim lXsl As BExXMLDoc = Doc("<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:u='urn:x:y' exclude-result-prefixes='u'><xsl:param name='p'/><xsl:param name='u:m'/>" &
                                    "<xsl:template match='/'><o p='{$p}' m='{$u:m}'><xsl:copy-of select='/in/*'/></o></xsl:template></xsl:stylesheet>")
        Dim lIn As BExXMLDoc = Doc("<in><x>1</x></in>")
        Dim lMS As BExXMLDoc = lIn.Transform(lXsl, lArgs, BExXMLDoc.ENUMXSLTransformationType.MSXML40)
        Assert.Equal("<o p=""value"" m=""M""><x>1</x></o>", lMS.DocumentElement.OuterXml)
        ' The MSXML40 result must equal the default transform's result, compared by document
        ' element only.
        Assert.Equal(lIn.Transform(lXsl, lArgs).DocumentElement.OuterXml, lMS.DocumentElement.OuterXml)
    End Sub

    <Fact>
    Public Sub J6_TransformInplace_ReplacesTheDocument()
        ' A plain XsltArgumentList works here too, with the empty namespace given explicitly.
        Dim lArgs As New XsltArgumentList
        lArgs.AddParam("v", "", "new")
        Dim lXsl As BExXMLDoc = Doc(Xsl("<o><xsl:value-of select='$v'/><xsl:value-of select='/in'/></o>", "v"))
        Dim lDoc As BExXMLDoc = Doc("<in>1</in>")
        ' TransformInplace returns the same object with its content replaced, not a new document.
        Assert.Same(lDoc, lDoc.TransformInplace(lXsl, lArgs))
        Assert.Equal("<o>new1</o>", lDoc.OuterXml)
        lDoc = Doc("<in>2</in>")
        Assert.Same(lDoc, lDoc.TransformInplace2(lXsl, lArgs))
        Assert.Equal("<o>new2</o>", lDoc.OuterXml)

        ' The rule line names up.xsl relative to the rules folder, between the RULEINPUT and
        ' RULEOUTPUT placeholders.
        WriteFile("rules/one.txt", "msxsl RULEINPUT up.xsl -o RULEOUTPUT")
        WriteFile("rules/up.xsl", Xsl("<up><xsl:value-of select='/in'/></up>"))
        lDoc = Doc("<in>3</in>")
        ' The document itself is transformed by up.xsl and takes on the output.
        lDoc.TransformInplaceByRule("rules/one.txt")
        Assert.Equal("<up>3</up>", lDoc.OuterXml)
    End Sub

End Class
