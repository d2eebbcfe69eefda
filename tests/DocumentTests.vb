''' <summary>
''' Checks how BExXMLDoc loads, saves and caches documents under the per-test root that
''' RootFolderTest sets up. Loading by key caches the document in BExXThree under that key, while
''' loading by full path does not, and a document built from text gets a scratch key. The cache
''' tests swap, remove and re-add entries, and one test turns on AlwaysReloadFiles in the registry
''' so that each lookup loads afresh. The last test follows a parse failure into the exception text
''' and then into the error page and its file.
''' </summary>
Public Class DocumentTests
    Inherits RootFolderTest

    <Fact>
    Public Sub J1_LoadFile_ResolvesKeyUnderRoot_TypesByExtension_AndCaches()
        WriteFile("docs/a.xsl", IdentityXsl)
        Dim lDoc As New BExXMLDoc
        lDoc.LoadFile("docs/a.xsl")
        Assert.Equal(BExXMLDoc.XMLDocType.XSL, lDoc.DocType)
        Assert.Equal("docs/a.xsl", lDoc.URN)
        Assert.True(lDoc.OrigOnDisk)
        ' LoadFile caches the document itself under the key as given, not under the resolved full
        ' path.
        Assert.Same(lDoc, BExXThree.Document("docs/a.xsl"))
    End Sub

    <Fact>
    Public Sub J1_LoadForms_TypeFromExtension_AndCacheRules()
        WriteFile("p.HTM", "<html/>")
        WriteFile("d.xml", "<d/>")
        Dim lFN As New BExXMLDoc
        lFN.LoadFileFN(Path.Combine(Root, "p.HTM"))
        Assert.Equal(BExXMLDoc.XMLDocType.HTML, lFN.DocType)
        ' A full path given to LoadFileFN does not become a cache key, and the type comes from the
        ' extension whatever its case.
        Assert.False(BExXThree.XMLDocs.ContainsKey(Path.Combine(Root, "p.HTM")))

        Dim lLoaded As New BExXMLDoc
        lLoaded.Load("d.xml")
        Assert.Equal(BExXMLDoc.XMLDocType.XML, lLoaded.DocType)
        Assert.Same(lLoaded, BExXThree.Document("d.xml"))

        Dim lFromReader As New BExXMLDoc
        lFromReader.Load(XmlReader.Create(New StringReader("<r><e a='1'/></r>")))
        Dim lFromElement As New BExXMLDoc(CType(lFromReader.DocumentElement.FirstChild, XmlElement))
        Assert.Equal("<e a=""1"" />", lFromElement.OuterXml)
        ' Building from an element copies it into a new document of its own, so the source
        ' document is left as it was.
        Assert.NotSame(lFromReader, lFromElement.DocumentElement.OwnerDocument)
    End Sub

    <Fact>
    Public Sub J1_LoadFile_MissingFile_LeavesEmptyDocument()
        Dim lDoc As New BExXMLDoc
        lDoc.LoadFile("missing.xml")
        ' A missing file throws nothing here; the document just stays without a root element.
        Assert.Null(lDoc.DocumentElement)
    End Sub

    <Fact>
    Public Sub J2_ToFile_ToFileFN_AsLocalURL_WriteFilesThatLoadBack()
        Dim lDoc As BExXMLDoc = Doc("<a><b>x</b></a>")
        lDoc.ToFile("out/plain.xml", False)
        ' The written file may begin with a byte order mark, which is stripped before comparing;
        ' passing False writes the text without indentation.
        Assert.Equal("<a><b>x</b></a>", File.ReadAllText(Path.Combine(Root, "out/plain.xml")).TrimStart(ChrW(&HFEFF)))
        lDoc.ToFileFN(Path.Combine(Root, "full/indented.xml"))
        ' ToFileFN indents by two spaces, so b starts a line of its own.
        Assert.Contains(vbLf & "  <b>x</b>", File.ReadAllText(Path.Combine(Root, "full/indented.xml")))

        Dim lUrl As String = lDoc.AsLocalURL()
        Assert.StartsWith("file://" & Root, lUrl)
        Dim lBack As New XmlDocument
        lBack.Load(New Uri(lUrl).LocalPath)
        Assert.Equal(lDoc.OuterXml, lBack.OuterXml)
        ' With a name, the URL points to that name under the root instead of a new file.
        Assert.Equal("file://" & Path.Combine(Root, "named.xml"), lDoc.AsLocalURL("named.xml"))
    End Sub

    <Fact>
    Public Sub J9_Cache_Keys_ScratchKeys_ReplaceAndRemove()
        Dim lDoc As BExXMLDoc = Doc("<a/>")
        Dim lKey As String = lDoc.URN
        Assert.StartsWith("scratch/scratch", lKey)
        Assert.Same(lDoc, BExXThree.Document(lKey))

        Dim lOther As BExXMLDoc = Doc("<b/>")
        ' AddSafe replaces an entry whose key is already taken rather than failing.
        BExXThree.XMLDocs.AddSafe(lKey, lOther)
        Assert.Same(lOther, BExXThree.XMLDocs.ItemSafe(lKey))

        lDoc.ToCache("mine")
        Assert.Same(lDoc, BExXThree.Document("mine"))
        lDoc.RemoveFromCache("mine")
        Assert.False(BExXThree.XMLDocs.ContainsKey("mine"))
        ' After ToCache the document's key is "mine", so AssureCached puts it back under that same
        ' key.
        lDoc.AssureCached()
        Assert.Same(lDoc, BExXThree.XMLDocs("mine"))
        BExXThree.RemoveDocument("mine")
        Assert.False(BExXThree.XMLDocs.ContainsKey("mine"))
    End Sub

    <Fact>
    Public Sub J9_AlwaysReloadFiles_InRegistry_LoadsAFreshDocumentEachCall()
        WriteFile("r.xml", "<r/>")
        Dim lSection As String = "Software\BExCommon\BEX"
        Try
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(lSection).SetValue("AlwaysReloadFiles", "true")
            ' Running the type initializer again makes BExXMLDocDictionary read the registry anew;
            ' "true" counts as true under StringToBool.
            GetType(BExXMLDocDictionary).TypeInitializer.Invoke(Nothing, Nothing)
            Assert.NotSame(BExXThree.XMLDocs.ItemSafe("r.xml"), BExXThree.XMLDocs.ItemSafe("r.xml"))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(lSection)
            ' The key is deleted before the initializer runs again, so caching is back on for the
            ' check below and for later tests.
            GetType(BExXMLDocDictionary).TypeInitializer.Invoke(Nothing, Nothing)
        End Try
        Assert.Same(BExXThree.XMLDocs.ItemSafe("r.xml"), BExXThree.XMLDocs.ItemSafe("r.xml"))
    End Sub

    <Fact>
    Public Sub J13_ErrorPage_ShowsTheLastFailure()
        WriteFile("bad.xml", "<bad><x></bad>")
        Dim lDoc As New BExXMLDoc
        Dim lEx As Exception = Assert.Throws(Of BExXMLServiceException)(Sub() lDoc.LoadFile("bad.xml"))
        ' The message names the full path and the inner exception holds the parser's error, for
        ' LoadFile and Load alike.
        Assert.Contains("Filename=" & Path.Combine(Root, "bad.xml"), lEx.Message)
        Assert.IsType(Of XmlException)(lEx.InnerException)
        Assert.Contains("Filename=" & Path.Combine(Root, "bad.xml"), Assert.Throws(Of BExXMLServiceException)(Sub() lDoc.Load("bad.xml")).Message)
        Dim lHTML As String = BExXThree.ErrorHTML()
        Assert.Contains("<br>Message: " & lEx.InnerException.Message, lHTML)

        Dim lUrl As String = BExXThree.ErrorURL()
        Assert.StartsWith("file:///", lUrl)
        ' ErrorURL points to a file that holds exactly the HTML that ErrorHTML returns.
        Assert.Equal(lHTML, File.ReadAllText(New Uri(lUrl).LocalPath))
    End Sub

End Class
