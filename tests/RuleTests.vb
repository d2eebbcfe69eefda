''' <summary>
''' Checks rule files: plain text with one command per line, where rem lines, empty lines and
''' unknown commands are skipped, msxsl and msxsl2nonxml run a stylesheet, and copy is also
''' recognized. GetCommand turns a line into a BExXSLCommand, resolving file names against the
''' rule's folder and filling RULEINPUT, RULEOUTPUT and parameters from an argument list.
''' ExecuteRule and TransformByRule run the commands in turn, passing results on through temporary
''' names that map to scratch keys. With TrcApp at Verbose, each stylesheet step is also written
''' into a fresh trace folder.
''' </summary>
Public Class RuleTests
    Inherits RootFolderTest

    ''' <summary>
    ''' a.xsl wraps the children of in into a; b.xsl wraps its input in an element named by the
    ''' param tag, which the rule line sets to B; the two steps meet in temporary1.xml.
    ''' </summary>
    Private Sub WriteChainRule()
        WriteFile("rules/chain.txt", "rem a then b" & vbLf & "msxsl RULEINPUT a.xsl -o temporary1.xml" & vbLf & "msxsl temporary1.xml b.xsl -o RULEOUTPUT tag='B'" & vbLf & "copy a b")
        WriteFile("rules/a.xsl", Xsl("<a><xsl:copy-of select='/in/*'/></a>"))
        WriteFile("rules/b.xsl", Xsl("<xsl:element name='{$tag}'><xsl:copy-of select='/a'/></xsl:element>", "tag"))
    End Sub

    <Fact>
    Public Sub J7_ExecuteRule_ChainsStepsThroughATemporary_RelativeToTheRuleFolder()
        WriteChainRule()
        WriteFile("in.xml", "<in><x/></in>")
        Dim lIn As New BExXMLDoc
        lIn.LoadFile("in.xml")
        Assert.Equal("<B><a><x /></a></B>", lIn.TransformByRule("rules/chain.txt").OuterXml)
        WriteFile("rules/rem.txt", "rem no steps")
        ' A rule with no commands gives back the input document itself.
        Assert.Same(lIn, lIn.TransformByRule("rules/rem.txt"))

        Dim lArgs As New BExXSLTArgumentList(New String() {"RULEINPUT", "in.xml", "tag", "C"})
        ' Passing tag=C overrides the tag='B' on the line, and RULEINPUT names the file to load,
        ' so no input document is passed.
        Assert.Equal("<C><a><x /></a></C>", BExXThree.ExecuteRule("rules/chain.txt", Nothing, lArgs).OuterXml)
        Assert.Equal("<B><a><x /></a></B>", BExXMLDoc.FactoryFromTransformByRule("rules/chain.txt", New BExXSLTArgumentList(New String() {"RULEINPUT", "in.xml"})).OuterXml)
    End Sub

    <Fact>
    Public Sub J7_NonXMLRules_GiveText()
        WriteFile("rules/text.txt", "msxsl2nonxml RULEINPUT t.xsl -o RULEOUTPUT")
        WriteFile("rules/t.xsl", "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='text'/><xsl:template match='/'>n=<xsl:value-of select='count(//x)'/></xsl:template></xsl:stylesheet>")
        ' The text output is the count of x elements, 2 for this input.
        Assert.Equal("n=2", Doc("<in><x/><x/></in>").TransformByRuleNONXML("rules/text.txt").ToString())
        WriteFile("in.xml", "<in><x/></in>")
        Assert.Equal("n=1", BExXMLDoc.FactoryTransformByRuleNONXML("rules/text.txt", New BExXSLTArgumentList(New String() {"RULEINPUT", "in.xml"})).ToString())
        Assert.Equal("n=1", BExXThree.ExecuteRuleNONXML("rules/text.txt", Nothing, New BExXSLTArgumentList(New String() {"RULEINPUT", "in.xml"})).ToString())
    End Sub

    <Fact>
    Public Sub J7_MissingRuleFile_ThrowsServiceException()
        Dim lEx As BExXMLServiceException = Assert.Throws(Of BExXMLServiceException)(Function() Doc("<in/>").TransformByRule("none.txt"))
        ' The missing file's exception is kept as the inner one, and the message names the rule.
        Assert.IsType(Of FileNotFoundException)(lEx.InnerException)
        Assert.Contains("none.txt", lEx.Message)
    End Sub

    <Fact>
    Public Sub J7_GetCommand_ParsesRuleLines()
        Dim lEnv As New BExXSLTArgumentList(New String() {"RULEOUTPUT", "result", "kept", "env"})
        ' Comments, empty lines and unknown commands all give Nothing.
        Assert.Null(BExXSLCommand.GetCommand("rem msxsl a b", "d/", lEnv))
        Assert.Null(BExXSLCommand.GetCommand("", "d/", lEnv))
        Assert.Null(BExXSLCommand.GetCommand("xcopy a b", "d/", lEnv))
        Assert.Equal(BExXSLCommand.XSLCmdTypes.copy, BExXSLCommand.GetCommand("copy a b", "d/", lEnv).cmdType)

        ' Runs of spaces are allowed and -x is passed over; input and stylesheet get the folder d/
        ' in front, and RULEOUTPUT takes its value from the argument list.
        Dim lCmd As BExXSLCommand = BExXSLCommand.GetCommand("msxsl2nonxml  In.xml  T.xsl -x -o RULEOUTPUT p='a' q=b=c e='' kept=line", "d/", lEnv)
        Assert.Equal(BExXSLCommand.XSLCmdTypes.xslt, lCmd.cmdType)
        Assert.Equal(BExXMLDoc.ENUMXSLTransformationType.NONXML, lCmd.NonXMLOutput)
        Assert.Equal("d/In.xml", lCmd.input)
        Assert.Equal("d/T.xsl", lCmd.xsl)
        Assert.Equal("result", lCmd.output)
        ' Quotes around a value are dropped, q=b=c keeps only b, '' gives an empty string, and an
        ' argument-list value wins over the line's kept=line.
        Assert.Equal("a", lCmd.args.GetParam("p", ""))
        Assert.Equal("b", lCmd.args.GetParam("q", ""))
        Assert.Equal("", lCmd.args.GetParam("e", ""))
        Assert.Equal("env", lCmd.args.GetParam("kept", ""))

        lCmd = BExXSLCommand.GetCommand("msxsl40 i.xml t.xsl", "d/", lEnv)
        ' Without -o, the output is the folder alone.
        Assert.Equal(BExXMLDoc.ENUMXSLTransformationType.Standard, lCmd.NonXMLOutput)
        Assert.Equal("d/i.xml", lCmd.input)
        Assert.Equal("d/", lCmd.output)
    End Sub

    <Fact>
    Public Sub J7_TemporaryNames_MapToOneScratchKeyPerName_AndFILEParamsOnly()
        Dim lEnv As New BExXSLTArgumentList
        ' With the same argument list, one temporary name gives one scratch key across both
        ' commands; of the params, INFILE is mapped while other keeps its text.
        Dim lFirst As BExXSLCommand = BExXSLCommand.GetCommand("msxsl i.xml t.xsl -o temporary1.xml INFILE=temporary2.xml other=temporary2.xml", "d/", lEnv)
        Dim lSecond As BExXSLCommand = BExXSLCommand.GetCommand("msxsl temporary1.xml t.xsl -o TEMPORARY3.xml", "d/", lEnv)
        Assert.StartsWith("scratch", lFirst.output)
        Assert.Equal(lFirst.output, lSecond.input)
        Assert.NotEqual(lFirst.output, lSecond.output)
        Assert.StartsWith("scratch", lFirst.args.GetParam("INFILE", ""))
        Assert.Equal("temporary2.xml", lFirst.args.GetParam("other", ""))
    End Sub

    <Fact>
    Public Sub J8_VerboseAppTrace_WritesEachStepIntoOneFreshTraceFolder()
        WriteChainRule()
        Dim lLevel As TraceLevel = BExTrace.TrcApp.Level
        BExTrace.TrcApp.Level = TraceLevel.Verbose
        Try
            ' The empty folder leaves names as written, so a.xsl is found under rules/ from the
            ' root and the result is cached as out.xml.
            Dim lCmd As BExXSLCommand = BExXSLCommand.GetCommand("msxsl in.xml rules/a.xsl -o out.xml", "", New BExXSLTArgumentList(New String() {"p", "v"}))
            ' The input comes from the cache under in.xml; no file of that name is written.
            Doc("<in><y/></in>").ToCache("in.xml")
            BExXThree.XMLExec(lCmd)
        Finally
            BExTrace.TrcApp.Level = lLevel
        End Try
        Dim lDir As String = BExFileServices.LastUniqueTraceDir
        ' The trace folder is named after the stylesheet's file name and holds four files: the
        ' command, the input, the stylesheet and the output.
        Assert.StartsWith(Path.Combine(Root, "trace", "a.xsl_"), lDir)
        Assert.Equal(4, Directory.GetFiles(lDir).Length)
        Dim lCmdXml As New XmlDocument
        lCmdXml.Load(Path.Combine(lDir, "trace.cmd.xml"))
        Assert.Equal("rules/a.xsl", lCmdXml.DocumentElement.ChildNodes(1).InnerText)
        Assert.Equal("msxsl in.xml rules/a.xsl -o out.xml", lCmdXml.DocumentElement.LastChild.InnerText)
        ' The parameter p is recorded in the command file with the key :p.
        Assert.Equal(":p", CType(lCmdXml.DocumentElement.SelectSingleNode("*/*/*"), XmlElement).GetAttribute("KEY"))
        Assert.Contains("<y />", File.ReadAllText(Path.Combine(lDir, "trace.inp.xml")))
        Assert.Contains("<a>", File.ReadAllText(Path.Combine(lDir, "trace.xsl")) & File.ReadAllText(Path.Combine(lDir, "trace.out.xml")))
        Assert.Equal("<a><y /></a>", BExXThree.Document("out.xml").OuterXml)
    End Sub

End Class
