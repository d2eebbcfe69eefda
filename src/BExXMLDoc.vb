' An XML document type that loads content from files, readers or elements, registers itself in the
' shared BExXThree document cache under a URN key, and runs XSLT stylesheets over itself.
' Transforms use either the managed XslTransform or an MSXML COM processor, and either return a
' new document or replace this one's content. Results go to files, URLs or strings. A pack/unpack
' pair moves marked XML fragments into attributes and back again, so the fragments can travel
' inside HTML element attributes. PackXML and UnPackXML run their steps in opposite orders, and
' nameless packed attributes take numbers from a counter that every instance shares.
Imports System.Xml.Xsl
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports mshtml

Namespace BExXMLServices
Public Class BExXMLDoc
    Inherits XmlDocument
    ''' <summary>
    ''' Loading sets XML, XSL or HTML from the file extension. NONXML makes ToString and
    ''' ToHTMLString return Nothing instead of markup.
    ''' </summary>
    Public Enum XMLDocType As Short
        HTML = 1 'XML und XSL sind Standard
        XML = 2
        NONXML = 4
        XSL = 3
    End Enum

    ''' <summary>
    ''' Selects the branch of the first Transform overload. Standard and NONXML use the managed
    ''' XslTransform, and NONXML returns plain text. MSXML40 runs the stylesheet through the COM
    ''' processor built from the MSXML2 ...60 classes.
    ''' </summary>
    Public Enum ENUMXSLTransformationType
        Standard
        MSXML40
        NONXML
    End Enum

    ''' <summary>
    ''' When either switch is at Info level, ToFileFN and AsLocalURL write Trace output.
    ''' </summary>
    Private Shared msTApp As New TraceSwitch("BEXBExXThree", "Entire Application")
    Private Shared msTPro As New TraceSwitch("General", "Entire Application")

    Public Sub New(ByVal imp As XmlImplementation)
        MyBase.New(imp)
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Builds a separate document from the element's serialized markup, so later edits to this
    ''' document do not touch the element or its owner.
    ''' </summary>
    Public Sub New(ByVal iXMLEl As XmlElement)
        MyBase.New(BExXThree.theXMLImplementation)
        Me.FromElement(iXMLEl)
    End Sub
    ''' <summary>
    ''' Replaces the whole content of this document with a parsed copy of the element. URN, DocType
    ''' and the cache entry are left unchanged.
    ''' </summary>
    Public Sub FromElement(ByVal iXMLElement As XmlElement)
        Me.LoadXml(iXMLElement.OuterXml)
    End Sub

    Private pType As XMLDocType
    Public Property DocType() As XMLDocType
        Get
            Return Me.pType
        End Get
        Set(ByVal Value As XMLDocType)
            Me.pType = Value
        End Set
    End Property

    'Flag, welches anzeigt ob File Sauber von der Platte ist
    Protected mOrigOnDisk As Boolean
    ''' <summary>
    ''' Only LoadFile sets this to True. The URN setter clears it whenever the key changes, so True
    ''' means the content came straight from the file named by the current URN.
    ''' </summary>
    Public Property OrigOnDisk() As Boolean
        Get
            Return mOrigOnDisk
        End Get
        Set(ByVal Value As Boolean)
            mOrigOnDisk = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the key directly. Unlike the URN setter, it neither registers the document in the cache
    ''' nor clears OrigOnDisk.
    ''' </summary>
    Public Sub SetUrn(ByVal nURN As String)
        oUrn = nURN
    End Sub
    Protected oUrn As String
    ''' <summary>
    ''' Reading never yields an empty key. A missing key is replaced through the setter by a fresh
    ''' scratch key with the ".html" suffix, which also registers the document and clears
    ''' OrigOnDisk. If the cache then has no entry for the key, the document is registered under it,
    ''' so a key set through SetUrn is cached on first read.
    ''' </summary>
    Public Property URN() As String
        Get
            If oUrn Is Nothing Then
                Me.URN = BExXThree.GetScratchKey(".html")
            End If
            If oUrn Is "" Then
                Me.URN = BExXThree.GetScratchKey(".html")
            End If
            If Not BExXThree.XMLDocs.ContainsKey(oUrn) Then BExXThree.Document(oUrn) = Me
            Return oUrn
        End Get
        Set(ByVal Value As String)
            If Value <> oUrn Then
                'again changed document hence no match with original on disk
                'neither if new value is referred to a file nor if file is different from earlier url
                Me.mOrigOnDisk = False
            End If
            oUrn = Value
            ' Empty keys are stored but not registered. In VB string comparison Nothing equals "",
            ' so both checks also reject a missing key.
            If oUrn <> Nothing And oUrn <> "" Then
                BExXThree.Document(oUrn) = Me
            End If
        End Set
    End Property

    Public Event AfterChange(ByVal sender As Object, ByVal args As EventArgs)

    ''' <summary>
    ''' AfterChange is raised with Nothing as its event arguments, so handlers must not read args.
    ''' </summary>
    Public Sub RaiseAfterChange()
        RaiseEvent AfterChange(Me, Nothing)
    End Sub

    Public Property MassUpdateInProgress() As Boolean
        Get
            Return mMassUpdateInProgress
        End Get
        Set(ByVal Value As Boolean)
            mMassUpdateInProgress = Value
        End Set
    End Property

    Dim mMassUpdateInProgress As Boolean = False

    ''' <summary>
    ''' Re-registers the document under its current key. Unlike reading URN, it never invents a
    ''' scratch key, so a document without a key stays uncached.
    ''' </summary>
    Public Sub AssureCached()
        If oUrn <> Nothing And oUrn <> "" Then
            BExXThree.Document(oUrn) = Me
        End If
    End Sub

    Private Function Append(ByVal iName As String, ByVal iDoc As BExXMLDoc) As BExXMLDoc
        MsgBox("append not implemented!")
    End Function

    ''' <summary>
    ''' Loads a path that is already resolved. On a missing file or a parse error it logs, asks
    ''' forceReloadFileFN for a fresh copy, and loads once more if that returns True. An exception
    ''' from the second load propagates. Unlike LoadFile, it leaves URN, OrigOnDisk and the cache
    ''' untouched.
    ''' </summary>
    Public Sub LoadFileFN(ByVal fullfn As String)
        Try
            MyBase.Load(fullfn)
        Catch e As System.IO.FileNotFoundException
            e.ToString()
            BExTrace.Write("FileNotFoundException Filename:" & e.FileName & " " & e.ToString)
            If BExFileServices.forceReloadFileFN(fullfn) Then
                MyBase.Load(fullfn)
            End If
        Catch e As XmlException
            e.ToString()
            BExTrace.Write("XMLException Filename:" & fullfn & " " & e.ToString)
            If BExFileServices.forceReloadFileFN(fullfn) Then
                MyBase.Load(fullfn)
            End If
            BExXThree.StdException("XMLException", e, fullfn)
        End Try
        ' The extension decides the type, ignoring case. "Page.HTM" gives HTML, "rules.xsl" gives
        ' XSL, and "rules.xslt" falls through to XML because it does not end in ".xsl". ".html"
        ' needs its own test because it does not end in ".htm".
        Me.pType = XMLDocType.XML
        If fullfn.ToLower.EndsWith(".xsl") Then Me.pType = XMLDocType.XSL
        If fullfn.ToLower.EndsWith(".html") Then Me.pType = XMLDocType.HTML
        If fullfn.ToLower.EndsWith(".htm") Then Me.pType = XMLDocType.HTML
    End Sub

    ''' <summary>
    ''' Resolves the name, loads it with the same retry as LoadFileFN, then marks the document as
    ''' fresh from disk under the unresolved name.
    ''' </summary>
    Public Sub LoadFile(ByVal fnx As String)
        Dim fn As String = BExFileServices.ResolveFilename(fnx)
        Try
            MyBase.Load(fn)
        Catch e As System.IO.FileNotFoundException
            e.ToString()
            BExTrace.Write("FileNotFoundException Filename:" & e.FileName & " " & e.ToString)
            If BExFileServices.forceReloadFile(fn) Then
                MyBase.Load(fn)
            End If
        Catch e As XmlException
            e.ToString()
            BExTrace.Write("XMLException Filename:" & fn & " " & e.ToString)
            If BExFileServices.forceReloadFile(fn) Then
                MyBase.Load(fn)
            End If
            BExXThree.StdException("XMLException", e, fn)
        End Try
        Me.pType = XMLDocType.XML
        If fn.ToLower.EndsWith(".xsl") Then Me.pType = XMLDocType.XSL
        If fn.ToLower.EndsWith(".html") Then Me.pType = XMLDocType.HTML
        If fn.ToLower.EndsWith(".htm") Then Me.pType = XMLDocType.HTML
        ' The field is written directly rather than through URN, because the setter would clear
        ' OrigOnDisk again when the key changes. AssureCached then registers the document.
        OrigOnDisk = True
        oUrn = fnx
        AssureCached()
    End Sub


    ''' <summary>
    ''' Uses the same retry as LoadFile, but the key is set through the URN setter. That setter
    ''' registers the document and clears OrigOnDisk when the key changes, and nothing here sets
    ''' OrigOnDisk to True.
    ''' </summary>
    Public Overloads Sub Load(ByVal fn As String)
        Dim fullfn As String = BExFileServices.ResolveFilename(fn)
        Try
            MyBase.Load(fullfn)
        Catch e As System.IO.FileNotFoundException
            e.ToString()
            BExTrace.Write("FileNotFoundException Filename:" & e.FileName & " " & e.ToString)
            If BExFileServices.forceReloadFile(fn) Then
                MyBase.Load(fullfn)
            End If
        Catch e As XmlException
            e.ToString()
            BExTrace.Write("XMLException Filename:" & fn & " " & e.ToString)
            If BExFileServices.forceReloadFile(fn) Then
                MyBase.Load(fullfn)
            End If
            BExXThree.StdException("XMLException", e, fullfn)
        End Try
        URN = fn
        Me.pType = XMLDocType.XML
        If fn.ToLower.EndsWith(".xsl") Then Me.pType = XMLDocType.XSL
        If fn.ToLower.EndsWith(".html") Then Me.pType = XMLDocType.HTML
        If fn.ToLower.EndsWith(".htm") Then Me.pType = XMLDocType.HTML
    End Sub

    ''' <summary>
    ''' Parse and XSLT errors are logged and passed to BExXThree.StdException, which decides whether
    ''' they reach the caller.
    ''' </summary>
    Public Overloads Sub Load(ByVal iXMLreader As XmlReader)
        Try
            MyBase.Load(iXMLreader)
        Catch e As Xsl.XsltException
            BExTrace.WriteException("xsl.xsltException:", e)
            BExXThree.StdException("XMLException", e, "")
        Catch e As XmlException
            BExTrace.WriteException("XMLException Filename:", e)
            BExXThree.StdException("XMLException", e, "")
        Finally
            ' The reader is closed here, also on failure, so callers must not read from it
            ' afterwards.
            iXMLreader.Close()
        End Try
    End Sub

    Public Sub FromWriter(ByVal i As TextWriter)
        MsgBox("XMLDoc::FromWriter, Not Implemented")
        BExTrace.WriteLine("$BExXMLServices_BExXMLDoc.vb:FromWriter:69$ FromWRiter Not implemented")
        If BExTrace.TrcBatch.TraceVerbose Then
        End If
    End Sub

    ''' <summary>
    ''' Returns a new document and leaves this one unchanged. iArgs must not be Nothing, since every
    ''' branch reads it. Compile and run errors are logged and wrapped in BExXMLServiceException,
    ''' with the original as the inner exception.
    ''' </summary>
    Public Function Transform(ByVal iXSL As XmlDocument, ByVal iArgs As BExXSLTArgumentList, Optional ByVal iNonXML As ENUMXSLTransformationType = ENUMXSLTransformationType.Standard) As BExXMLDoc
        Select Case iNonXML
            Case ENUMXSLTransformationType.Standard
                Dim lXSLT As XslTransform = New XslTransform()
                ' The resolver is built from the same argument list that is passed to the
                ' transform. The stylesheet is loaded with this assembly's evidence.
                Dim lXMLResolver As XmlResolver = BExXThree.theResolver(iArgs.XsltArgs)
                Try
                    lXSLT.Load(iXSL, lXMLResolver, Me.GetType().Assembly.Evidence)
                Catch e As XsltCompileException
                    e.ToString()
                    BExTrace.Write(e.ToString)
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException(e.ToString(), e)
                End Try
                Dim lResult As XmlReader
                Try
                    lResult = lXSLT.Transform(Me, iArgs.XsltArgs, lXMLResolver)
                Catch e As Xsl.XsltException
                    BExTrace.Write(e.ToString)
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException(e.ToString(), e)
                Catch e As Exception
                    BExTrace.Write("Unknown Exception: " & e.ToString())
                    e.ToString()
                    Throw New BExXMLServiceException(e.ToString(), e)
                End Try
                ' Loading from the reader also closes it, so lResult cannot be read again after
                ' this line.
                Dim lReturnValue As New BExXMLDoc()
                lReturnValue.Load(lResult)
                Return lReturnValue
            Case ENUMXSLTransformationType.MSXML40
                ' The COM processor works on its own DOM objects, so both documents are serialized
                ' with OuterXml and reparsed into free-threaded DOM documents.
                Dim lXSLT As New MSXML2.XSLTemplate60
                Dim lXML As New MSXML2.FreeThreadedDOMDocument60
                Dim lXMLOut As String
                Try
                    lXML.loadXML(Me.OuterXml)
                    Dim lXSL As New MSXML2.FreeThreadedDOMDocument60
                    lXSL.loadXML(iXSL.OuterXml)
                    lXSLT.stylesheet = lXSL
                    Dim lXSLTP As MSXML2.IXSLProcessor = lXSLT.createProcessor
                    ' Each argument key must have the form "namespace:name", split at its last
                    ' colon. For example, "ns:mode" gives namespace "ns" and name "mode". A key
                    ' without a colon fails, and the error is rethrown as BExXMLServiceException.
                    For Each lEntry As DictionaryEntry In iArgs.Keys
                        Dim lNS As String = CStr(lEntry.Key).Substring(0, CStr(lEntry.Key).LastIndexOf(":"c))
                        Dim lKey As String = CStr(lEntry.Key).Substring(CStr(lEntry.Key).LastIndexOf(":"c) + 1)
                        ' addParameter takes the local name, the value and the namespace in that
                        ' order. The value comes from each entry's Value.
                        lXSLTP.addParameter(lKey, lEntry.Value, lNS)
                    Next
                    lXSLTP.input = lXML
                    lXSLTP.transform()
                    ' The processor's output is taken as a string and reparsed with LoadXml, so it
                    ' must be well-formed XML.
                    lXMLOut = CStr(lXSLTP.output)
                Catch e As Xsl.XsltException
                    BExTrace.Write(e.ToString)
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException(e.ToString(), e)
                Catch e As Exception
                    BExTrace.Write("Unknown Exception: " & e.ToString())
                    e.ToString()
                    Throw New BExXMLServiceException(e.ToString(), e)
                End Try
                Dim lReturnValue = New BExXMLDoc()
                lReturnValue.LoadXml(lXMLOut)
                Return lReturnValue
            Case ENUMXSLTransformationType.NONXML
                Dim lXSLT As XslTransform = New XslTransform()
                Dim lXMLResolver As XmlResolver = BExXThree.theResolver(iArgs.XsltArgs)
                Try
                    lXSLT.Load(iXSL, lXMLResolver, Me.GetType().Assembly.Evidence)
                Catch e As XsltCompileException
                    e.ToString()
                    BExTrace.Write(e.ToString)
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException(e.ToString(), e)
                End Try
                ' Output goes to a StringWriter rather than a reader, so text or HTML that is not
                ' well-formed XML survives. It is then wrapped in a BExTextDoc.
                Dim lO As New StringWriter
                Try
                    lXSLT.Transform(Me, iArgs.XsltArgs, lO, lXMLResolver)
                Catch e As Xsl.XsltException

                    BExTrace.Write(e.ToString)
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException(e.ToString(), e)
                Catch e As Exception
                    BExTrace.Write("Unknown Exception: " & e.ToString())
                    e.ToString()
                    Throw New BExXMLServiceException(e.ToString(), e)
                End Try
                Return New BExTextDoc(lO)
        End Select
    End Function

    ''' <summary>
    ''' Writes the result straight into the caller's writer and returns that same writer. Exceptions
    ''' from loading or running the stylesheet are neither caught nor wrapped here.
    ''' </summary>
    Public Function Transform(ByVal iXSL As XmlDocument, ByVal iArgs As Xsl.XsltArgumentList, ByVal w As TextWriter) As TextWriter
        Dim lXSLT As XslTransform = New XslTransform()
        Dim lXMLResolver As XmlResolver = BExXThree.theResolver(iArgs)
        lXSLT.Load(iXSL, lXMLResolver, Me.GetType().Assembly.Evidence)
        lXSLT.Transform(Me, iArgs, w, lXMLResolver)
        Return w
    End Function

    ''' <summary>
    ''' Serializes the result into a string and reparses it over this document. This replaces the
    ''' content but keeps URN and DocType. Errors propagate unwrapped.
    ''' </summary>
    Public Function TransformInplace2(ByVal iXSL As XmlDocument, ByVal iArgs As XsltArgumentList) As BExXMLDoc
        Dim lXSLT As XslTransform = New XslTransform()
        Dim lXMLResolver As XmlResolver = BExXThree.theResolver(iArgs)
        lXSLT.Load(iXSL, lXMLResolver, Me.GetType().Assembly.Evidence)
        Dim lSW As New StringWriter
        Dim lXW As New XmlTextWriter(lSW)
        lXSLT.Transform(Me, iArgs, lXW, lXMLResolver)
        Me.LoadXml(lSW.GetStringBuilder.ToString)
        Return Me
    End Function

    ''' <summary>
    ''' Replaces this document's content with the result, wrapping compile and run errors in
    ''' BExXMLServiceException like the first Transform overload.
    ''' </summary>
    Public Function TransformInplace(ByVal iXSL As XmlDocument, ByVal iArgs As XsltArgumentList) As BExXMLDoc
        Dim lXSLT As XslTransform = New XslTransform()
        Dim lXMLResolver As XmlResolver = BExXThree.theResolver(iArgs)
        Try
            lXSLT.Load(iXSL, lXMLResolver, Me.GetType().Assembly.Evidence)
        Catch e As XsltCompileException
            e.ToString()
            BExTrace.Write(e.ToString)
            If BExTrace.TrcBatch.TraceVerbose Then

            End If
            Throw New BExXMLServiceException(e.ToString(), e)
        End Try
        Dim lResult As XmlReader
        ' The source is first copied into a separate document. The reader that the transform
        ' returns then draws from the copy while Me.Load below replaces this document's content.
        Dim lDoc As New XmlDocument(BExXThree.theXMLImplementation)
        lDoc.LoadXml(Me.ToIndentString)
        Try
            lResult = lXSLT.Transform(lDoc, iArgs, lXMLResolver)
        Catch e As Xsl.XsltException
            BExTrace.Write(e.ToString)
            If BExTrace.TrcBatch.TraceVerbose Then

            End If
            Throw New BExXMLServiceException(e.ToString(), e)
        Catch e As Exception
            BExTrace.Write("Unknown Exception: " & e.ToString())
            e.ToString()
            Throw New BExXMLServiceException(e.ToString(), e)
        End Try
        ' Load closes the reader. Parse errors in the result go through StdException rather than
        ' the wrapping above.
        Me.Load(lResult)
        Return Me
    End Function

    ''' <summary>
    ''' Runs the named rule on this document, then reparses the result's markup, taken from its
    ''' ToString property, over this document.
    ''' </summary>
    Public Overloads Function TransformInplaceByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
        Dim lResult As BExXMLDoc = Me.TransformByRule(iXSLRule, iArgs)
        Me.LoadXml(lResult.ToString)
        Return Me
    End Function

    ''' <summary>
    ''' Passes Nothing as the input document to ExecuteRule. A missing argument list is replaced by
    ''' an empty one, as in every rule method here.
    ''' </summary>
    Public Shared Function FactoryFromTransformByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
        If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
        Return BExXThree.ExecuteRule(iXSLRule, Nothing, iArgs, False)
    End Function
    Public Shared Function FactoryTransformByRuleNONXML(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExTextDoc
        If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
        Return BExXThree.ExecuteRuleNONXML(iXSLRule, Nothing, iArgs)
    End Function

    ''' <summary>
    ''' Makes the same ExecuteRule call as the factory but with this document as input. The result
    ''' is a new document.
    ''' </summary>
    Public Function TransformByRule(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExXMLDoc
        If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
        Return BExXThree.ExecuteRule(iXSLRule, Me, iArgs, False)
    End Function
    Public Function TransformByRuleNONXML(ByVal iXSLRule As String, Optional ByVal iArgs As BExXSLTArgumentList = Nothing) As BExTextDoc
        If iArgs Is Nothing Then iArgs = New BExXSLTArgumentList
        Return BExXThree.ExecuteRuleNONXML(iXSLRule, Me, iArgs)
    End Function

    ''' <summary>
    ''' ToFile resolves the name first, while ToFileFN expects a full path.
    ''' </summary>
    Public Overridable Overloads Sub ToFile(ByVal fn As String, Optional ByVal iIndent As Boolean = True)
        ToFileFN(BExFileServices.ResolveFilename(fn), iIndent)
    End Sub

    Public Overridable Overloads Sub ToFileFN(ByVal Fullfn As String, Optional ByVal iIndent As Boolean = True)
        If msTApp.TraceInfo Or msTPro.TraceInfo Then
            Trace.Write("$FILE$$METHOD$$LINE$" & "Fullfn=" & Fullfn)
        End If

        ' Missing folders are created first. FileMode.Create then creates or truncates the file.
        ' Output is UTF-8 with two-space indentation unless iIndent is False.
        BExFileServices.CreatePathFull(BExFileServices.ExtractPath(Fullfn))
        Dim lxw As XmlTextWriter = New XmlTextWriter(File.Open(Fullfn, FileMode.Create), System.Text.Encoding.UTF8)
        If iIndent Then
            lxw.Formatting = Formatting.Indented
            lxw.Indentation = 2
        Else
            lxw.Formatting = Formatting.None
        End If

        Me.WriteTo(lxw)
        lxw.Flush()
        ' Closing the writer also closes the file stream opened above.
        lxw.Close()
    End Sub

    ''' <summary>
    ''' Writes the document to a temporary file name and returns that file's URL.
    ''' </summary>
    Public Function AsLocalURL() As String
        Return AsLocalURL(BExFileServices.GetTempFileName)
    End Function

    Public Function AsLocalURL(ByVal fn As String) As String
        If msTApp.TraceInfo Or msTPro.TraceInfo Then
            Trace.Write("$FILE$$METHOD$$LINE$")
        End If
        BExTrace.Write("Generate Local URL " & fn)
        Me.ToFile(fn)
        Return "file://" + BExFileServices.ResolveFilename(fn)
    End Function

    ''' <summary>
    ''' The second line registers the document under fkey even when fkey is empty, a case the URN
    ''' setter skips.
    ''' </summary>
    Public Sub ToCache(ByVal fkey As String)
        URN = fkey
        BExXThree.Document(fkey) = Me
    End Sub
    ''' <summary>
    ''' Gives the document a new scratch key with the ".html" suffix and registers it, replacing any
    ''' earlier key.
    ''' </summary>
    Public Sub ToCache()
        URN = BExXThree.GetScratchKey(".html")
        BExXThree.Document(URN) = Me
    End Sub

    Public Sub ToCacheIfNeeded()
        If URN = String.Empty Then
        End If
    End Sub

    ''' <summary>
    ''' Removes only the cache entry for the given key. This document's own URN is not changed.
    ''' </summary>
    Public Sub RemoveFromCache(ByVal fn As String)
        BExXThree.RemoveDocument(fn)
    End Sub
    ''' <summary>
    ''' Returns the document's markup unindented. For a NONXML document the result stays Nothing.
    ''' The setter always throws.
    ''' </summary>
    Public Overridable Property ToString() As String
        Get
            Dim lReturnValue As String
            If Me.DocType = XMLDocType.NONXML Then
                If BExTrace.TrcBatch.TraceVerbose Then

                End If
            Else
                lReturnValue = Me.InnerXml
            End If
            Return lReturnValue
        End Get
        Set(ByVal Value As String)
            Throw New System.Exception("not implemented")
        End Set
    End Property

    ''' <summary>
    ''' Serializes the whole document into a string with two-space indentation. The setter always
    ''' throws.
    ''' </summary>
    Public Property ToIndentString() As String
        Get
            Dim tw As New StringWriter
            Dim lxw As XmlTextWriter = New XmlTextWriter(tw)
            lxw.Formatting = Formatting.Indented
            lxw.Indentation = 2
            Me.WriteTo(lxw)
            lxw.Flush()
            Return tw.ToString()
        End Get
        Set(ByVal Value As String)
            Throw New System.Exception("not implemented")
        End Set
    End Property


    ''' <summary>
    ''' Works like ToString, except that BExXThree.NiceHTML switches to the indented form.
    ''' </summary>
    Public Overridable ReadOnly Property ToHTMLString() As String
        Get
            Dim lReturnValue As String
            If Me.DocType = XMLDocType.NONXML Then
                If BExTrace.TrcBatch.TraceVerbose Then

                End If
            Else
                If BExXThree.NiceHTML Then
                    lReturnValue = Me.ToIndentString
                Else
                    lReturnValue = Me.InnerXml
                End If
            End If
            Return lReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Prefix length kept in a shared field and used to strip the prefix before decoding.
    ''' </summary>
    Shared cPACKAttrPrefixLength As Integer = cPACKAttrPrefix.Length

    ''' <summary>
    ''' A Nothing argument, such as a missing attribute, is not packed.
    ''' </summary>
    Public Shared Function isPackedAttribute(ByVal iStr As String) As Boolean
        Return Not iStr Is Nothing AndAlso iStr.StartsWith(cPACKAttrPrefix)
    End Function

    ''' <summary>
    ''' Reads the attribute through the HTML DOM and applies the string test.
    ''' </summary>
    Public Shared Function isPackedAttribute(ByVal iObj As IHTMLElement, ByVal iAttrName As String) As Boolean
        Return isPackedAttribute(CStr(iObj.getAttribute(iAttrName, 0)))
    End Function

    ''' <summary>
    ''' Strips the prefix length without checking that the prefix is there. Any decoding failure,
    ''' including a string shorter than the prefix, is logged and yields "".
    ''' </summary>
    Public Shared Function unpackAttribute(ByVal iPackedString As String) As String
        Try
            Return EscapingServices.decodeUTF8Base64(iPackedString.Substring(cPACKAttrPrefixLength))
        Catch e As Exception
            BExTrace.WriteLine("Corrupted PAcked attribute " & iPackedString)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Inverse of unpackAttribute. The text is UTF-8 base64 encoded and prefixed, so packing and
    ''' then unpacking returns the original string.
    ''' </summary>
    Public Shared Function packAttribute(ByVal iUnPackedString As String) As String
        Return cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(iUnPackedString)
    End Function

    ''' <summary>
    ''' Elements with the cPACKITATTRTagName tag have their content turned into a packed attribute
    ''' of their parent. cUNPACKATTR is a marker value for the attribute named by
    ''' CPackAttributeName.
    ''' </summary>
    Public Const cPACKITATTRTagName As String = "PACKITATTR"
    Public Const cUNPACKATTR As String = "UNPACKATTR"

    ''' <summary>
    ''' Marker attribute set to "true" on each element that receives packed attributes.
    ''' UnPackXML_PACKATTR finds its work through this marker.
    ''' </summary>
    Public Const cHASATTRPACKAttributeName As String = "sapbwhasattr"

    Public Const cPACKAttrPrefix As String = "sapbwpack://"


    ''' <summary>
    ''' Returns "" when the attribute is missing, is not packed, or fails to decode. Callers cannot
    ''' tell these cases from an empty packed value.
    ''' </summary>
    Public Shared Function getPackedAttributeStringValue(ByVal iObj As IHTMLElement, ByVal iAttrName As String) As String
        Dim lAttrValue As String = CStr(iObj.getAttribute(iAttrName, 0))
        ' The assert only reports. The check below still returns "" for a value that is missing
        ' or not packed.
        Trace.Assert(isPackedAttribute(lAttrValue))
        If Not isPackedAttribute(lAttrValue) Then Return ""
        Try
            lAttrValue = EscapingServices.decodeUTF8Base64(lAttrValue.Substring(cPACKAttrPrefixLength))
        Catch e As Exception
            BExTrace.WriteLine("Corrupted PAcked attribute " & iObj.outerHTML)
            Return ""
        End Try
        Return lAttrValue
    End Function

    ''' <summary>
    ''' An empty decoded value gives Nothing. Otherwise the text is parsed into a fresh document and
    ''' its root is returned, and parse errors propagate.
    ''' </summary>
    Public Shared Function getPackedAttributeXMLValue(ByVal iObj As IHTMLElement, ByVal iAttrName As String) As System.Xml.XmlElement
        Dim lValue As String = getPackedAttributeStringValue(iObj, iAttrName)
        If lValue = String.Empty Then Return Nothing
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(lValue)
        Return lDoc.DocumentElement
    End Function

    ''' <summary>
    ''' A Nothing element is treated as an empty value, which removes the attribute.
    ''' </summary>
    Public Shared Sub setPackedAttributeXMLValue(ByVal iObj As IHTMLElement, ByVal iAttrName As String, ByVal iXMLElement As System.Xml.XmlElement)
        If iXMLElement Is Nothing Then
            setPackedAttributeXMLValue(iObj, iAttrName, String.Empty)
            Return
        End If
        setPackedAttributeXMLValue(iObj, iAttrName, iXMLElement.OuterXml)
    End Sub

    ''' <summary>
    ''' In VB an empty string and Nothing compare equal, so both remove the attribute but leave the
    ''' marker on the element. A non-empty value is packed, and the marker is set so the unpack step
    ''' finds the element.
    ''' </summary>
    Public Shared Sub setPackedAttributeXMLValue(ByVal iObj As IHTMLElement, ByVal iAttrName As String, ByVal iValue As String)
        If iValue = String.Empty Then
            iObj.removeAttribute(iAttrName, 1)
            Return
        End If
        Dim lPackedValue = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(iValue)
        iObj.setAttribute(iAttrName, lPackedValue, 1)
        iObj.setAttribute(cHASATTRPACKAttributeName, "true", 1)
    End Sub

    ''' <summary>
    ''' PACKIT content goes into the parent's CPackAttributeName attribute, and PACKITPREVSIB
    ''' content into the previous sibling's CPackPrevSibAttributeName attribute. All tags are
    ''' matched in CBINamespaceURI.
    ''' </summary>
    Public Const CPackAttributeName As String = "SAPBWPACK"
    Const CPackPrevSibAttributeName As String = "SAPBWPACKPREVSIB"

    Const CPackTagName As String = "PACKIT"
    Const CPackPrevSibTagName As String = "PACKITPREVSIB"
    Const CPackTagNamePF As String = "Const"
    Const CBINamespaceURI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

    ''' <summary>
    ''' Packs in the order PACKIT, PACKITPREVSIB, PACKATTR. UnPackXML undoes them in reverse, so
    ''' each unpack step sees the attributes as its pack step left them.
    ''' </summary>
    Public Sub PackXML()
        PackXML_PACKIT(CPackTagName)
        PackXML_PACKITPREVSIB(CPackTagName)
        PackXML_PACKATTR()
    End Sub
    Public Sub UnPackXML()
        UnPackXML_PACKATTR()
        UnPackXML_PACKITPREVSIB()
        UnPackXML_PACKIT()
    End Sub

    ''' <summary>
    ''' The inner markup of each PACKIT element in the namespace is UTF-7 encoded into the parent's
    ''' CPackAttributeName attribute. When one parent holds several PACKIT children, the last one
    ''' processed wins.
    ''' </summary>
    Private Sub PackXML_PACKIT(Optional ByVal iPackStr As String = CPackTagName)
        Dim lColl As XmlNodeList = Me.GetElementsByTagName(CPackTagName, CBINamespaceURI)
        Dim lV As String
        Dim lN As XmlNode

        For Each lN In lColl
            lV = lN.InnerXml
            lV = EscapingServices.EncStringUTF7(lV)
            CType(lN.ParentNode, XmlElement).SetAttribute(CPackAttributeName, lV)
        Next

        ' Removal is a separate pass because GetElementsByTagName returns a live list, and
        ' removing nodes inside the For Each would disturb the enumeration. The loop ends when no
        ' PACKIT element remains.
        While (lColl.Count > 0)
            Dim lNode As XmlNode
            lNode = lColl.Item(0)
            lNode.ParentNode.RemoveChild(lNode)
            lColl = Me.GetElementsByTagName(CPackTagName, CBINamespaceURI)
        End While

    End Sub

    ''' <summary>
    ''' Each PACKITATTR element becomes an attribute of its parent, named by the element's name
    ''' attribute. The value is the prefix plus the UTF-8 base64 of the element's inner markup, and
    ''' the parent also gets the marker attribute.
    ''' </summary>
    Private Sub PackXML_PACKATTR()
        Dim lColl As XmlNodeList = Me.GetElementsByTagName(cPACKITATTRTagName, CBINamespaceURI)
        Dim lN As XmlNode
        Dim lV, lAttrName As String
        For Each lN In lColl
            lAttrName = CType(lN, XmlElement).GetAttribute("name")
            If lAttrName <> String.Empty Then
                lV = lN.InnerXml
                lV = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(lV)
                ' An existing attribute of the same name is overwritten. The collision is only
                ' logged when verbose tracing is on.
                If BExTrace.TrcApp.TraceVerbose AndAlso CType(lN.ParentNode, XmlElement).HasAttribute(lAttrName) Then
                    BExTrace.WriteLine("Attribute Collision: " & lAttrName & vbCrLf & " Tag: " & CType(lN.ParentNode, XmlElement).GetAttribute(lAttrName) & vbCrLf & " New:" & lN.OuterXml)
                End If
                CType(lN.ParentNode, XmlElement).SetAttribute(lAttrName, lV)
                CType(lN.ParentNode, XmlElement).SetAttribute(cHASATTRPACKAttributeName, "true")
            Else
                ' Without a name, a generated name is used. The shared counter keeps counting
                ' across all documents and calls, so the third nameless element ever packed gives
                ' "_missing_attribute_3".
                missing_attribute_counter += 1
                lAttrName = "_missing_attribute_" & missing_attribute_counter
                lV = lN.InnerXml
                lV = cPACKAttrPrefix & EscapingServices.encodeUTF8Base64(lV)
                If BExTrace.TrcApp.TraceVerbose AndAlso CType(lN.ParentNode, XmlElement).HasAttribute(lAttrName) Then
                    BExTrace.WriteLine("Attribute Collision: " & lAttrName & vbCrLf & " Tag: " & CType(lN.ParentNode, XmlElement).GetAttribute(lAttrName) & vbCrLf & " New:" & lN.OuterXml)
                End If
                CType(lN.ParentNode, XmlElement).SetAttribute(lAttrName, lV)
                CType(lN.ParentNode, XmlElement).SetAttribute(cHASATTRPACKAttributeName, "true")
            End If
        Next
        While (lColl.Count > 0)
            Dim lNode As XmlNode

            lNode = lColl.Item(0)
            lNode.ParentNode.RemoveChild(lNode)
            lColl = Me.GetElementsByTagName(cPACKITATTRTagName, CBINamespaceURI)
        End While
    End Sub


    ''' <summary>
    ''' Packs a run of adjacent PACKITPREVSIB siblings into one attribute on the element just before
    ''' the run. Only the first element of a run is processed. It joins its own inner markup with
    ''' that of each directly following PACKITPREVSIB sibling. For example,
    ''' &lt;x/&gt;&lt;P&gt;a&lt;/P&gt;&lt;P&gt;b&lt;/P&gt; puts the UTF-7 encoding of "ab" on x. The
    ''' preceding sibling must exist, or this throws, and it must be an element.
    ''' </summary>
    Private Sub PackXML_PACKITPREVSIB(Optional ByVal iPackStr As String = CPackTagName)
        Dim lColl As XmlNodeList = Me.GetElementsByTagName(CPackPrevSibTagName, CBINamespaceURI)
        Dim lFollowing As New StringWriter
        ' Nur bei den ersten rein, hello World
        Dim lV As String
        Dim lN As XmlNode
        For Each lN In lColl
            If lN.PreviousSibling Is Nothing OrElse lN.PreviousSibling.LocalName <> CPackPrevSibTagName OrElse lN.PreviousSibling.NamespaceURI <> CBINamespaceURI Then

                lV = lN.InnerXml
                Dim lP As XmlNode = lN.NextSibling
                ' The writer is emptied for each run so that text from an earlier run does not
                ' carry over.
                lFollowing.GetStringBuilder.Length = 0
                ' Any other node in between, such as a whitespace text node, ends the run.
                While Not (lP Is Nothing) AndAlso lP.LocalName = CPackPrevSibTagName AndAlso lP.NamespaceURI = CBINamespaceURI
                    lFollowing.Write(lP.InnerXml)
                    lP = lP.NextSibling
                End While
                lV = EscapingServices.EncStringUTF7(lV & lFollowing.GetStringBuilder.ToString)
                If lN.PreviousSibling Is Nothing Then
                    If BExTrace.TrcBatch.TraceVerbose Then
                    End If
                    Throw New BExXMLServiceException("Unpack: Previous Node is nothing ", Nothing)
                End If
                CType(lN.PreviousSibling, XmlElement).SetAttribute(CPackPrevSibAttributeName, lV)
            End If
        Next

        While (lColl.Count > 0)
            Dim lNode As XmlNode
            lNode = lColl.Item(0)
            lNode.ParentNode.RemoveChild(lNode)
            lColl = Me.GetElementsByTagName(CPackPrevSibTagName, CBINamespaceURI)
        End While
    End Sub


    ''' <summary>
    ''' Each attribute holding PACKIT content is emptied but left on its element. The decoded markup
    ''' is put back as a new B:PACKIT element, prepended as the owner's first child. A value equal
    ''' to cUNPACKATTR is a marker, not content, and creates nothing. Markup that fails to parse is
    ''' logged and skipped.
    ''' </summary>
    Public Sub UnPackXML_PACKIT()
        Dim lColl As XmlNodeList = Me.SelectNodes("//@SAPBWPACK")
        Dim lA As XmlAttribute
        Dim lS As String
        Dim lX As XmlElement
        Dim lV As String
        For Each lA In lColl
            lS = lA.Value
            lA.Value = ""
            If lS IsNot Nothing Then
                lV = EscapingServices.DecStringUTF7(lS)
                If lV IsNot Nothing Then
                    If lV <> cUNPACKATTR Then
                        lX = Me.CreateElement("B", CPackTagName, CBINamespaceURI)
                        Try
                            lX.InnerXml = lV
                            lA.OwnerElement.PrependChild(lX)
                        Catch e As Exception
                            BExTrace.WriteLineNumber(lV, TraceLevel.Info)
                            BExTrace.WriteException("Unpack Failed", e)
                        End Try
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The decoded markup goes into one new PACKITPREVSIB element inserted right after the owner. A
    ''' run packed from several siblings therefore comes back as a single element: content "ab"
    ''' packed from two siblings returns as one element holding "ab".
    ''' </summary>
    Public Sub UnPackXML_PACKITPREVSIB()
        Dim lColl As XmlNodeList = Me.SelectNodes("//@SAPBWPACKPREVSIB")
        Dim lA As XmlAttribute
        Dim lS As String
        Dim lX As XmlElement
        Dim lV As String
        For Each lA In lColl
            lS = lA.Value
            lA.Value = ""
            If lS IsNot Nothing Then
                lV = EscapingServices.DecStringUTF7(lS)
                If lV IsNot Nothing Then
                    lX = Me.CreateElement("B", CPackPrevSibTagName, CBINamespaceURI)
                    Try
                        lX.InnerXml = lV
                        lA.OwnerElement.ParentNode.InsertAfter(lX, lA.OwnerElement)
                    Catch e As Exception
                        BExTrace.WriteLineNumber(lV, TraceLevel.Info)
                        BExTrace.WriteException("Unpack PrevSib Failed", e)
                    End Try
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shared by all instances and never reset here. Only PackXML_PACKATTR advances it.
    ''' </summary>
    Shared missing_attribute_counter As Integer = 0
    ''' <summary>
    ''' For each element carrying the marker, every attribute whose value starts with the prefix is
    ''' decoded. The first decoded node is prepended to the element, and the PACKITATTR wrapper
    ''' itself is not reinserted.
    ''' </summary>
    Private Sub UnPackXML_PACKATTR()
        Dim lColl As XmlNodeList = Me.SelectNodes("//@" & cHASATTRPACKAttributeName)
        Dim lHasAttr As XmlNode
        Dim lA As XmlAttribute
        Dim lS As String
        Dim lX As XmlElement
        Dim lV As String
        Dim lWork As XmlElement
        For Each lHasAttr In lColl
            lWork = CType(lHasAttr, XmlAttribute).OwnerElement
            Dim lAL As New ArrayList(10)
            ' The marker is removed before the scan, so it is never examined as a packed
            ' attribute.
            lWork.RemoveAttribute(cHASATTRPACKAttributeName)
            For Each lA In lWork.Attributes
                lS = lA.Value
                If Not lS Is Nothing AndAlso lS.StartsWith(cPACKAttrPrefix) Then
                    ' Packed attributes are collected here and removed after the loop, because
                    ' removing them while enumerating lWork.Attributes would change the
                    ' collection.
                    lAL.Add(lA)
                    lS = lS.Substring(cPACKAttrPrefixLength)
                    lV = EscapingServices.decodeUTF8Base64(lS)
                    If lV IsNot Nothing Then
                        lX = Me.CreateElement("B", cPACKITATTRTagName, CBINamespaceURI)
                        Try
                            lX.InnerXml = "<abc/>"
                            lX.InnerXml = lV
                            ' If the first decoded node is an attribute element with a missing or
                            ' empty name, it takes the packed attribute's name. An element packed
                            ' under a generated name gets that name back on unpacking.
                            If Not lX.FirstChild Is Nothing AndAlso lX.FirstChild.NodeType = XmlNodeType.Element AndAlso lX.FirstChild.LocalName = "attribute" Then
                                Dim lAttributeElement As XmlElement = CType(lX.FirstChild, XmlElement)
                                If lAttributeElement.HasAttribute("name") = False OrElse lAttributeElement.GetAttribute("name") = String.Empty Then
                                    lAttributeElement.SetAttribute("name", lA.Name)
                                End If
                            End If
                            ' Only the first child of the decoded content is moved. Further
                            ' sibling nodes in the decoded markup are not inserted.
                            lA.OwnerElement.PrependChild(lX.FirstChild)
                        Catch e As Exception
                            BExTrace.WriteLineNumber(lV, TraceLevel.Info)
                            BExTrace.WriteException("Unpack Attribute Failed", e)
                        End Try
                    End If
                End If
            Next
            For Each lA In lAL
                ' If the CPackAttributeName attribute holds only the cUNPACKATTR marker, it is
                ' removed along with the packed attributes.
                If lA.OwnerElement.GetAttribute(CPackAttributeName) = cUNPACKATTR Then
                    lWork.RemoveAttribute(CPackAttributeName)
                End If
                lA.OwnerElement.RemoveAttribute(lA.Name)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes each UTF-16 code unit as four uppercase hex digits: "A" (code 65) gives "0041", and
    ''' "AB" gives "00410042". The buffer is pre-sized at four characters per input character.
    ''' </summary>
    Public Function EncStringQ(ByVal iStr As String) As String
        Dim C As Char
        Dim lW As New StringWriter(New System.Text.StringBuilder(iStr.Length * 4))
        Dim lS As String
        For Each C In iStr
            lS = String.Format("{0:X4}", Convert.ToInt32(C)).Replace(" "c, "0"c)
            lW.Write(lS)
        Next
        lW.Flush()
        Return lW.GetStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Reverses EncStringQ by reading four hex digits at a time, so "00410042" gives "AB". Trailing
    ''' characters that do not fill a group of four are ignored, an empty string gives "", and a
    ''' non-hex group makes Int32.Parse throw.
    ''' </summary>
    Public Function DecStringQ(ByVal iStr As String) As String
        Dim C As Int32
        Dim lW As New StringWriter(New System.Text.StringBuilder(iStr.Length \ 4))
        Dim i As Int32
        For i = 0 To iStr.Length - 4 Step 4
            C = Int32.Parse(iStr.Substring(i, 4), NumberStyles.HexNumber)
            lW.Write(ChrW(C))
        Next
        lW.Flush()
        Return lW.GetStringBuilder.ToString
    End Function

End Class
End Namespace
