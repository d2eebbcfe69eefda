Imports com.sap.bi.et.common.BExXMLServices.BExXMLShared

Public Class XMLSharedTests

    ''' <summary>
    ''' Each call parses into a new XmlDocument, so elements from separate calls belong to different
    ''' documents.
    ''' </summary>
    Private Shared Function Root(ByVal iXml As String) As XmlElement
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(iXml)
        Return lDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Suits paths that use no prefixes.
    ''' </summary>
    Private Shared ReadOnly NoNS As New XmlNamespaceManager(New NameTable)

    <Fact>
    Public Sub J14_ReshapeNodes_InPlace()
        Dim lRoot As XmlElement = Root("<r><a k='1'>x<i/></a><b><i>y</i>z</b><!--c--><c><!--d--><e/></c></r>")
        ' The replacement keeps k='1' and all children, and it takes the old element's place as
        ' the first child.
        Dim lNew As XmlElement = renameElement(CType(lRoot.FirstChild, XmlElement), "", "n", "")
        Assert.Equal("<n k=""1"">x<i /></n>", lNew.OuterXml)
        Assert.Same(lNew, lRoot.FirstChild)
        ' Only the b wrapper goes; <i>y</i> and the text z move up into r where b stood.
        StripNode(lRoot.SelectSingleNode("b"))
        Assert.Equal("<n k=""1"">x<i /></n><i>y</i>z<!--c--><c><!--d--><e /></c>", lRoot.InnerXml)
        ' Only the comment inside c (d) is removed; the sibling comment c before it stays.
        StripCommentsBelow(lRoot.SelectSingleNode("c"))
        Assert.Equal("<!--c--><c><e /></c>", lRoot.LastChild.PreviousSibling.OuterXml & lRoot.LastChild.OuterXml)
        lRoot.LastChild.AppendChild(lRoot.OwnerDocument.CreateComment("f"))
        ' Called on c/e, this removes both the appended f inside c and the top-level comment c,
        ' leaving z as c's previous sibling, so its reach goes beyond e's own subtree.
        StripComments(lRoot.SelectSingleNode("c/e"))
        Assert.Equal("<c><e /></c>", lRoot.LastChild.OuterXml)
        Assert.Equal("z", lRoot.LastChild.PreviousSibling.Value)
        Assert.Same(lRoot.SelectSingleNode("c/e"), getFirstElementChildNode(lRoot.LastChild))
        ' An element with no element children yields Nothing.
        Assert.Null(getFirstElementChildNode(lRoot.SelectSingleNode("c/e")))
        ' The new text node "t" stays a separate node beside z, which is why the two values are
        ' read one at a time.
        Dim lText As XmlNode = replaceWithTextNode(lRoot.SelectSingleNode("c"), "t")
        Assert.Same(lText, lRoot.LastChild)
        Assert.Equal("zt", lRoot.LastChild.PreviousSibling.Value & lText.Value)
        removeAllChildren(lNew)
        Assert.False(lNew.HasChildNodes)
    End Sub

    <Fact>
    Public Sub J14_CopyAndAlignNodes()
        Dim lTarget As XmlElement = Root("<t old='1'><x/></t>")
        Dim lSource As XmlElement = Root("<s a='1' b='2'>text<e>1</e><!--c--><f/></s>")
        ' Target attributes are made to match the source: old is removed, a and b are copied, and
        ' the child x is untouched.
        AlignElementAttributes(lTarget, lSource)
        Assert.Equal("<t a=""1"" b=""2""><x /></t>", lTarget.OuterXml)
        ' Only element children of the source are copied; its text and its comment are not, and
        ' the old x is gone.
        AlignChildren(lTarget, lSource)
        Assert.Equal("<e>1</e><f />", lTarget.InnerXml)
        ' The second source child (<e>1</e>) is imported from the other document and inserted
        ' before the target's existing children.
        Dim lImported As XmlNode = importAsFirstChild(lTarget, lSource.FirstChild.NextSibling)
        Assert.Same(lImported, lTarget.FirstChild)
        ' The first child is swapped for a copy of f that lives in the target document, giving
        ' <f/><e>1</e><f/>.
        Dim lReplaced As XmlNode = replaceNode(lTarget.FirstChild, lSource.SelectSingleNode("f"))
        Assert.Same(lTarget, lReplaced.ParentNode)
        Assert.Equal("<f /><e>1</e><f />", lTarget.InnerXml)

        Dim lParent As XmlElement = Root("<p xmlns='urn:p'/>")
        ' The copy keeps the q prefix, the attribute and the text, and it declares q on itself
        ' because the parent's default namespace is urn:p.
        CopyExternalNodeAndAddBelow(lParent, Root("<q:s xmlns:q='urn:q' k='v'>t<q:u>w</q:u></q:s>"))
        Assert.Equal("<q:s k=""v"" xmlns:q=""urn:q"">t<q:u>w</q:u></q:s>", lParent.InnerXml)
        lParent = Root("<p xmlns='urn:p'/>")
        ' With both flags False, the copied s and u drop urn:q and land in the parent's default
        ' namespace urn:p, without a prefix.
        CopyExternalNodeAndAddBelow(lParent, CType(Root("<w xmlns:q='urn:q'><q:s><q:u/></q:s></w>").FirstChild, XmlElement), False, False)
        Assert.Equal("<s xmlns=""urn:p""><u /></s>", lParent.InnerXml)

        Dim lDoc As XmlElement = Root("<a xmlns='urn:x'><b/><c xmlns='urn:y'/></a>")
        ' Every node in urn:x gets prefix x, while c in urn:y keeps an empty prefix, hence "x/x/".
        ForcePrefix(lDoc.OwnerDocument, "x", "urn:x")
        Assert.Equal("x/x/", lDoc.Prefix & "/" & lDoc.FirstChild.Prefix & "/" & lDoc.LastChild.Prefix)
        ' The output uses two-space indentation; carriage returns are removed so the check does
        ' not depend on the newline style.
        Assert.Equal("<a>" & vbLf & "  <b />" & vbLf & "</a>", IndentString(Root("<a><b/></a>")).Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub J15_LocateNodes()
        Dim lRoot As XmlElement = Root("<a><b/><c/><b><d/></b></a>")
        Dim lD As XmlNode = lRoot.SelectSingleNode("b[2]/d")
        ' Every step carries a position; anchored at the document, the path starts at a[1], and
        ' anchored at lRoot, it starts below it.
        Assert.Equal("a[1]/b[2]/d[1]", ConstructXPATH(lD, lRoot.OwnerDocument))
        ' Positions count same-named siblings only, so d's parent is b[2] even though c lies
        ' between the two b elements.
        Assert.Equal("b[2]/d[1]", ConstructXPATH(lD, lRoot))
        ' The built path, evaluated from its anchor, selects the same node again.
        Assert.Same(lD, lRoot.SelectSingleNode(ConstructXPATH(lD, lRoot)))
        Assert.True(isParentOrSelfOf(lRoot, lD))
        Assert.False(isParentOrSelfOf(lD, lRoot))

        Dim lDetached As XmlElement = lRoot.OwnerDocument.CreateElement("z")
        lDetached.AppendChild(lRoot.OwnerDocument.CreateElement("y"))
        Assert.True(isDocumentNode(lD))
        Assert.True(isDetachedNode(lDetached.FirstChild))
        ' For a node with no document parent and anchor Nothing, the path starts at its top
        ' ancestor z, with no position on that step.
        Assert.Equal("z/y[1]", ConstructXPATH(lDetached.FirstChild, Nothing))
        ' Both a detached element and the document itself map to the owner document.
        Assert.Same(lRoot.OwnerDocument, getDocumentNode(lDetached))
        Assert.Same(lRoot.OwnerDocument, getDocumentNode(lRoot.OwnerDocument))
        Assert.Same(lDetached, getSubTreeRootNode(lDetached.FirstChild))
        ' d and a share one tree; d and the detached z do not.
        Assert.True(isSameSubtreeNodes(lD, lRoot))
        Assert.True(isDistinctSubtreeNodes(lD, lDetached))
    End Sub

    <Fact>
    Public Sub J16_ReadValuesWithDefaults()
        Dim lRoot As XmlElement = Root("<r b='true' i='12' s='x' bad='1'><v>5</v><row><FLAG>X</FLAG><EMPTY/><N>7</N><T>a</T></row></r>")
        Assert.True(ParseBoolVal(lRoot, "@b", NoNS, False))
        ' '1' does not count as a boolean (see the ParseAttrBoolVal result below), so the default
        ' True comes back, just as '5' gives the default False.
        Assert.True(ParseBoolVal(lRoot, "@bad", NoNS, True))
        Assert.False(ParseBoolVal(lRoot, "v", NoNS, False))
        Assert.Equal(5, ParseIntVal(lRoot, "v/text()", NoNS, 0))
        ' The non-numeric "x" falls back to -1.
        Assert.Equal(-1, ParseIntVal(lRoot, "@s", NoNS, -1))
        Assert.Equal("x", ParseStringVal(lRoot, "@s", NoNS, "d"))
        Assert.Equal("d", ParseStringVal(lRoot, "@none", NoNS, "d"))
        ' "[bad" is not valid XPath; the default is returned instead of an exception.
        Assert.Equal("d", ParseStringVal(lRoot, "[bad", NoNS, "d"))
        Assert.False(ParseAttrBoolVal(lRoot, "bad", False))
        Assert.True(ParseAttrBoolVal(lRoot, "b", False))
        Assert.Equal(12, ParseAttrIntVal(lRoot, "i", 0))
        Assert.Equal(3, ParseAttrIntVal(lRoot, "none", 3))
        Assert.Equal("x", ParseAttrStringVal(lRoot, "s", ""))
        ' The node passed is the text "5", which has no attributes, so the default applies.
        Assert.Equal("d", ParseAttrStringVal(lRoot.FirstChild.FirstChild, "s", "d"))
        Assert.Equal("5", GetXPATHValueOrDBNULL(lRoot, NoNS, "v"))
        Assert.Equal("12", GetXPATHValueOrDBNULL(lRoot, NoNS, "@i"))
        ' GetXPATHValueOrDBNULL returns the selected element's or attribute's text as a string,
        ' and DBNull.Value when nothing matches.
        Assert.Equal(DBNull.Value, GetXPATHValueOrDBNULL(lRoot, NoNS, "none"))

        Dim lRow As XmlElement = CType(lRoot.SelectSingleNode("row"), XmlElement)
        Assert.Equal("a", ABAPXML.GetChildValue(lRow, "T"))
        ' A missing child, or a Nothing row, yields the empty string.
        Assert.Equal("", ABAPXML.GetChildValue(lRow, "NONE"))
        Assert.Equal("", ABAPXML.GetChildValue(Nothing, "T"))
        Assert.Equal(7, ABAPXML.GetChildValueInt(lRow, "N", 0))
        ' The non-numeric "a" gives the default 9.
        Assert.Equal(9, ABAPXML.GetChildValueInt(lRow, "T", 9))
        ' A child value of X reads as True.
        Assert.True(ABAPXML.GetChildValueBool(lRow, "FLAG", False))
        Assert.True(ABAPXML.GetChildValueBool(lRow, "EMPTY", True))
    End Sub

    <Fact>
    Public Sub J17_SetXPATHCreating_BuildsTheMissingPath()
        Dim lRoot As XmlElement = Root("<r/>")
        ' Every missing step is built: a, then b with k='1' taken from the predicate, then the
        ' attribute v.
        SetXPATHCreating(lRoot, NoNS, "a/b[@k='1']/@v", "val")
        Assert.Equal("<r><a><b k=""1"" v=""val"" /></a></r>", lRoot.OuterXml)
        Dim lX As XmlElement = Root("<r><x><v/></x></r>")
        ' The existing x is reused, and @v sets an attribute even though x already has a child
        ' element named v.
        SetXPATHCreating(lX, NoNS, "x/@v", "2")
        Assert.Equal("<r><x v=""2""><v /></x></r>", lX.OuterXml)
        ' A value that parses as XML goes in as markup; "1 < 2" is not well-formed and is stored
        ' as text.
        SetXPATHCreating(lRoot, NoNS, "a/c", "<x>1</x>")
        SetXPATHCreating(lRoot, NoNS, "a/d", "1 < 2")
        Assert.Equal("<x>1</x>", lRoot.SelectSingleNode("a/c").InnerXml)
        Assert.Equal("1 < 2", lRoot.SelectSingleNode("a/d").InnerText)
        ' Returns False when the stored value already equals the new one, and True when it changes
        ' or is created.
        Assert.False(SetXPATHCreatingIfDistinct(lRoot, NoNS, "a/b/@v", "val"))
        Assert.True(SetXPATHCreatingIfDistinct(lRoot, NoNS, "a/b/@v", "new"))
        Assert.True(SetXPATHCreatingIfDistinct(lRoot, NoNS, "a/e/@w", "1"))
        Assert.Equal("1", lRoot.SelectSingleNode("a/e/@w").Value)
        Assert.Same(lRoot.SelectSingleNode("a/c"), SetXPATHCreatingElement(lRoot, NoNS, "a/c"))
        Assert.Equal("f", SetXPATHCreatingElement(lRoot, NoNS, "a/f").Name)
        ' An attribute path yields Nothing.
        Assert.Null(SetXPATHCreatingElement(lRoot, NoNS, "a/b/@v"))

        ' Removes c, d, e and f, leaving only b with its updated v.
        RemoveXPathNodes(lRoot, NoNS, "a/*[not(self::b)]")
        Assert.Equal("<r><a><b k=""1"" v=""new"" /></a></r>", lRoot.OuterXml)
    End Sub

    <Fact>
    Public Sub J17_MakeNodeSafe_CollectionsAttributesAndPrefixes()
        Dim lRoot As XmlElement = Root("<r><rows><item/></rows></r>")
        ' The single existing item is padded with two more, so item[3] exists and is returned.
        Dim lItem As XmlNode = MakeNodeSafe(lRoot, NoNS, "rows/item[3]")
        Assert.Equal(3, lRoot.SelectNodes("rows/item").Count)
        Assert.Same(lRoot.SelectSingleNode("rows/item[3]"), lItem)
        ' Each created param gets the name='x' attribute from the predicate, and two are made to
        ' reach position 2.
        Dim lParam As XmlNode = MakeNodeSafe(lRoot, NoNS, "rows/param[@name='x'][2]")
        Assert.Equal("<param name=""x"" />", lParam.OuterXml)
        Assert.Equal(2, lRoot.SelectNodes("rows/param[@name='x']").Count)
        Dim lAttr As XmlNode = MakeNodeSafe(lRoot, NoNS, "rows/item[3]/@n")
        Assert.Equal(XmlNodeType.Attribute, lAttr.NodeType)
        Assert.Same(lItem, CType(lAttr, XmlAttribute).OwnerElement)
        ' A repeated call finds item[3] and adds nothing.
        Assert.Same(lItem, MakeNodeSafe(lRoot, NoNS, "rows/item[3]"))

        Dim lNS As New XmlNamespaceManager(New NameTable)
        lNS.AddNamespace("bi", BExX3Const.BINamespaceURI)
        ' Prefixed steps are created in the URI that the manager maps bi to, so
        ' BExX3Const.xmlnsmgr, which maps bi to the same URI, finds them.
        Dim lBi As XmlNode = MakeNodeSafe(lRoot, lNS, "bi:x/bi:y")
        Assert.Equal(BExX3Const.BINamespaceURI, lBi.NamespaceURI)
        Assert.Same(lBi, lRoot.SelectSingleNode("bi:x/bi:y", BExX3Const.xmlnsmgr))
        ' last() is not a numeric position, so padding cannot proceed and an exception is thrown.
        Assert.ThrowsAny(Of Exception)(Function() MakeNodeSafe(lRoot, NoNS, "rows/item[last()]"))
    End Sub

    <Fact>
    Public Sub J17_BExXPath_Steps()
        Dim lPath As New BExXPath("/a//p:b[@k='1'][2]/@c")
        ' The steps are a, p:b[@k='1'][2] and @c; the // separator does not add a step.
        Assert.Equal(3, lPath.Length)
        ' The second argument is an inclusive end index: steps 0 to 1, without the leading slash,
        ' predicates kept.
        Assert.Equal("a/p:b[@k='1'][2]", lPath.Substring(0, 1))
        ' From step 1, each step becomes param[@name='...'] keeping only the position, and the
        ' attribute step becomes a param too.
        Assert.Equal("param[@name='p:b'][2]/param[@name='c']", lPath.SubstringExpanded(1))
        ' The compact form keeps the leading slash and positions, but drops other predicates and
        ' the @.
        Assert.Equal("/a/p:b[2]/c", lPath.SubstringCompact(0))
        Assert.True(lPath(1).IsCollection)
        Assert.Equal(2, lPath(1).CollectionCount)
        Assert.Equal("p", lPath(1).Prefix)
        Assert.Equal("b", lPath(1).LocalName)
        Assert.True(lPath(2).IsAttribute)
        ' Setting Length truncates the path to its first step.
        lPath.Length = 1
        Assert.Equal("a", lPath.Substring(0))
    End Sub

    <Fact>
    Public Sub J18_EvalXPATH_ArithmeticInPredicates()
        Dim lArgs As New Hashtable
        lArgs("$i") = "3"
        ' $i is looked up with the $ in the key: 3+1=4, and 2*(3+4)=14.
        Assert.Equal("item[4]/x[14]", EvalXPATH("item[$i+1]/x[2*(3+4)]", lArgs))
        ' (3+1)*3/4 = 12/4 = 3, while @n passes through unchanged.
        Assert.Equal("list/item[3]/@n", EvalXPATH("list/item[($i+1)*3/4]/@n", lArgs))
        ' Evaluation runs left to right with integer division: (7)*3/7 = 21/7 = 3, and (9)/3/4 =
        ' 3/4, which truncates to 0.
        Assert.Equal("a[8][-10][4][3][0]", EvalXPATH("a[8-0*2][-12+2][(2)-1+3][(7)*3/7][(9)/3/4]", Nothing))
        ' 5-2*3 = -1 since multiplication binds first, 7/3 truncates to 2, and the quoted '1+2'
        ' and the lone -3 are left as they are.
        Assert.Equal("a[-1][6][2][@k='1+2'][-3]", EvalXPATH("a[5-2*3][1+2+3][7/3][@k='1+2'][-3]", Nothing))
        ' Integer division by zero throws instead of producing infinity.
        Assert.Throws(Of DivideByZeroException)(Function() EvalXPATH("a[1/0]", Nothing))
    End Sub

    <Fact>
    Public Sub J19_StylesheetArguments()
        ' Values alternate between name and value; the trailing "odd" has no value and is not
        ' added.
        Dim lArgs As New BExXSLTArgumentList(New String() {"a", "1", "b", "2", "odd"})
        Assert.True(lArgs.HasParam("b", ""))
        Assert.False(lArgs.HasParam("odd", ""))
        ' Adding a again replaces "1" with "3", and a in urn:n is a separate parameter.
        lArgs.AddParam("a", "3")
        lArgs.AddParam("a", "urn:n", "4")
        ' Backslashes in the file path become forward slashes.
        lArgs.AddFileParam("f", "c:\dir\f.xml")
        Assert.Equal("3", lArgs.GetParam("a", ""))
        Assert.Equal("4", lArgs.GetParam("a", "urn:n"))
        Assert.Equal("c:/dir/f.xml", lArgs.GetParam("f", ""))

        ' The copy is independent, so parameters added to it do not appear in the original.
        Dim lCopy As BExXSLTArgumentList = lArgs.GetCopy()
        lCopy.AddParam("c", "5")
        Assert.Equal("4", lCopy.GetParam("a", "urn:n"))
        Assert.False(lArgs.HasParam("c", ""))

        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml("<d/>")
        lArgs.AddXMLDoc("doc", lDoc)
        ' The parameter value is a key that BExXThree.Document maps back to the same document
        ' instance.
        Assert.Same(lDoc, BExXThree.Document(lArgs.GetParam("doc", "")))
        Assert.Equal(BExX3Const.BINamespaceURI, BExX3Const.xmlnsmgr.LookupNamespace("bi"))
    End Sub

End Class
