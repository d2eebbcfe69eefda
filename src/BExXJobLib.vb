' Turns rule files into XSLT commands and runs them over a shared, keyed store of documents. A
' rule file holds one command per line. ExecuteRule reads the file, GetCommand parses each line
' into a BExXSLCommand, and XMLExec runs each xslt command. Each command takes its input and
' stylesheet from the store and adds its result under its output key, so a later line can read an
' earlier line's output. Parameters travel in a BExXSLTArgumentList that each command copies and
' extends. RULEINPUT and RULEOUTPUT in that list name the rule's starting and final documents.
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Text
Imports System.IO

Namespace BExXMLServices

    ''' <summary>
    ''' One parsed line of a rule file. It holds the command kind, the resolved input, stylesheet
    ''' and output keys, the parameters for the transform, and the raw line for tracing.
    ''' </summary>
    Public Class BExXSLCommand

        ''' <summary>
        ''' Lines parsed as Skip (rem lines, blank lines and unrecognised lines) come back as
        ''' Nothing so callers can drop them. Copy lines are still returned, but XMLExec does
        ''' nothing with them.
        ''' </summary>
        Public Shared Function GetCommand(ByVal iCmdline As String, ByVal iContext As String, ByVal iEnvArgs As BExXSLTArgumentList) As BExXSLCommand
            Dim lRC As New BExXSLCommand(iCmdline, iContext, iEnvArgs)
            If lRC.cmdType = XSLCmdTypes.Skip Then Return Nothing
            Return lRC
        End Function

        Public cmdType As XSLCmdTypes
        Public input As String
        Public xsl As String
        Public output As String
        Public cmdline As String
        Public args As BExXSLTArgumentList

        ''' <summary>
        ''' Set only for msxsl lines. NONXML makes the transform produce text rather than an XML
        ''' document.
        ''' </summary>
        Public NonXMLOutput As BExXMLDoc.ENUMXSLTransformationType
        Public argstrings As String()

        Private Sub New(ByVal iCmdline As String, ByVal iContext As String, ByVal iEnvArgs As BExXSLTArgumentList)
            cmdline = iCmdline
            XSLCmdParse(iCmdline, iContext, iEnvArgs)
        End Sub

        Public Sub XSLCmdParse(ByVal cmd As String, ByVal context As String, ByVal iEnvArgs As BExXSLTArgumentList)
            ' Matching works on a lower-cased copy, so "REM", "Copy" or "MSXSL" are recognised
            ' too; paths and values are still taken from the original text.
            Dim cmdlc As String = cmd.ToLower()

            If cmdlc.StartsWith("rem") Then
                cmdType = XSLCmdTypes.Skip
                Return
            End If

            If cmdlc.StartsWith("copy") Then
                cmdType = XSLCmdTypes.copy
                Return
            End If

            If cmdlc.StartsWith("msxsl") Then
                cmdType = XSLCmdTypes.xslt
                ' The longer prefixes must be tested before bare msxsl, because both of them also
                ' start with msxsl.
                If cmdlc.StartsWith("msxsl2nonxml") Then
                    Me.NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.NONXML
                    ' The same length is cut from both strings so they stay aligned; the tokens
                    ' below come from cmd and keep their original casing.
                    cmdlc = cmdlc.Remove(0, "msxsl2nonxml".Length)
                    cmd = cmd.Remove(0, "msxsl2nonxml".Length)
                ElseIf cmdlc.StartsWith("msxsl40") Then
                    Me.NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.Standard
                    cmdlc = cmdlc.Remove(0, "msxsl40".Length)
                    cmd = cmd.Remove(0, "msxsl40".Length)
                Else
                    Me.NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.Standard
                    cmdlc = cmdlc.Remove(0, "msxsl".Length)
                    cmd = cmd.Remove(0, "msxsl".Length)
                End If

                Dim cmdsplit As String()

                ' Split() with no arguments breaks on whitespace, so runs of spaces give empty
                ' tokens, which are skipped.
                cmdsplit = cmd.Split()
                Dim ot As Boolean = False
                Dim c As Integer = 0
                Dim s As String
                Dim lOutput As String = Nothing
                Dim lInput As String = Nothing
                Dim lXsl As String = Nothing
                Me.args = iEnvArgs.GetCopy() ' hack to hoist parameters
                For Each s In cmdsplit
                    If s = "" Then Continue For
                    ' The token right after an -o switch is the output. For example, "msxsl in.xml
                    ' t.xsl -o out.xml p=1" gives input in.xml, stylesheet t.xsl, output out.xml
                    ' and parameter p with value 1.
                    If ot Then
                        lOutput = s
                        ot = False
                        Continue For
                    End If
                    If s.StartsWith("-o") Then
                        ot = True
                        Continue For
                    End If
                    ' Other dash switches are dropped without consuming the token that follows
                    ' them.
                    If s.StartsWith("-") Then
                        Continue For
                    End If
                    If s = "" Then
                        Continue For
                    End If
                    ' The first two positional tokens are the input and then the stylesheet. Later
                    ' tokens count only if they contain "=" after at least one character; any
                    ' others are ignored.
                    If c = 0 Then
                        lInput = s
                        c = c + 1
                        Continue For
                    End If
                    If c = 1 Then
                        lXsl = s
                        c = c + 1
                        Continue For
                    End If
                    If s.IndexOf("=") > 0 Then
                        Dim sa As String()
                        ' Only the parts before the first and second "=" are used, so anything
                        ' after a second "=" is lost.
                        sa = s.Split("="c)
                        ' A value of '' becomes empty, and a quoted value such as 'abc' loses its
                        ' quotes. A lone "'" has length 1 and is kept as it is.
                        If sa(1) = "''" Then sa(1) = ""
                        If sa(1).Length > 1 AndAlso sa(1).StartsWith("'") AndAlso sa(1).EndsWith("'") Then sa(1) = sa(1).Substring(1, sa(1).Length - 2)
                        ' The parameter name is passed so that only names containing FILE get
                        ' temp-file and RULEINPUT/RULEOUTPUT substitution.
                        sa(1) = ReplaceStandardArgs(sa(1), args, sa(0))
                        ' A parameter already present, including one taken over from iEnvArgs, is
                        ' kept; the value written on the line does not override it.
                        If Not args.HasParam(sa(0), "") Then args.AddParam(sa(0), sa(1))
                        Continue For
                    End If
                Next

                ' The rule's directory is put in front before substitution. With no -o the output
                ' variable is Nothing, and the concatenation then yields just the context
                ' directory.
                input = ReplaceStandardArgs(context & lInput, args, "")
                output = ReplaceStandardArgs(context & lOutput, args, "")
                xsl = ReplaceStandardArgs(context & lXsl, args, "")
                Return
            End If

            ' Blank lines also reach this point, because an empty string matches none of the
            ' prefixes.
            BExTrace.WriteLine("Unknown XMLCommand : " & cmd)
            cmdType = XSLCmdTypes.Skip
        End Sub

        ''' <summary>
        ''' A non-empty name without upper-case FILE returns the value untouched. Otherwise, a value
        ''' containing "temporary" or "TEMPORARY" is mapped to a generated temp key, and FileNameDic
        ''' remembers it so the same placeholder used on later lines of the rule maps to the same
        ''' key.
        ''' </summary>
        Public Function ReplaceStandardArgs(ByVal iInpString As String, ByVal cArgs As BExXSLTArgumentList, ByVal iName As String) As String
            If iName <> "" And iName.IndexOf("FILE") < 0 Then Return iInpString

            Dim lRCV As String
            If iInpString.IndexOf("temporary") >= 0 Or iInpString.IndexOf("TEMPORARY") >= 0 Then
                If cArgs.FileNameDic.ContainsKey(iInpString) Then
                    lRCV = cArgs.FileNameDic.Item(iInpString)
                Else
                    lRCV = BExXThree.GetTempKey("", ".xhtml")
                    cArgs.FileNameDic.Add(iInpString, lRCV)
                End If
            Else
                lRCV = iInpString
            End If

            lRCV = ReplaceParameter(lRCV, "RULEINPUT", args.GetParam("RULEINPUT", ""))
            lRCV = ReplaceParameter(lRCV, "RULEOUTPUT", args.GetParam("RULEOUTPUT", ""))
            Return lRCV
        End Function

        Private Function ReplaceParameter(ByVal lStr As String, ByVal tag As String, ByVal value As String) As String
            If value Is Nothing Then Return lStr
            ' Any upper- or lower-case occurrence of the tag replaces the whole string, not just
            ' the tag. For example, context "rules/" plus "RULEINPUT" gives "rules/RULEINPUT",
            ' which becomes the RULEINPUT value with no directory. Mixed case such as "RuleInput"
            ' is not matched.
            If lStr.IndexOf(tag.ToUpper()) >= 0 Or lStr.IndexOf(tag.ToLower()) >= 0 Then Return value
            Return lStr
        End Function

        ''' <summary>
        ''' Writes the command as a small XML trace record: a CMD root holding INPUT, XSL, OUTPUT,
        ''' PARAMETERS (the serialised args) and CMDLINE. The name is resolved and its directory
        ''' created first so the writer can open the file.
        ''' </summary>
        Public Sub ToFile(ByVal fn As String)
            fn = BExFileServices.ResolveFilename(fn)
            BExFileServices.CreatePathFull(BExFileServices.ExtractPath(fn))
            Dim oWriter As New XmlTextWriter(fn, System.Text.Encoding.UTF8)
            oWriter.WriteStartDocument(True)
            oWriter.WriteStartElement("BI", "CMD", BExXThree.BINamespaceURI)
            oWriter.WriteElementString("INPUT", BExXThree.BINamespaceURI, input)
            oWriter.WriteElementString("XSL", BExXThree.BINamespaceURI, xsl)
            oWriter.WriteElementString("OUTPUT", BExXThree.BINamespaceURI, output)
            oWriter.WriteStartElement("PARAMETERS", BExXThree.BINamespaceURI)
            args.XMLSerialize(oWriter)
            oWriter.WriteEndElement()
            oWriter.WriteElementString("CMDLINE", BExXThree.BINamespaceURI, cmdline)
            oWriter.WriteEndElement()
            oWriter.Close()
        End Sub

        Public Enum XSLCmdTypes
            Skip = 1
            xslt = 2
            copy = 3
        End Enum
    End Class


    ''' <summary>
    ''' An ArrayList whose indexer casts to BExXSLCommand. Add is not typed, so reading back an
    ''' element of another type throws InvalidCastException.
    ''' </summary>
    Public Class BExXMLCommands
        Inherits ArrayList


        Default Public Property Item(ByVal iIndex As Integer) As BExXSLCommand
            Get
                Return CType(MyBase.Item(iIndex), BExXSLCommand)
            End Get
            Set(ByVal Value As BExXSLCommand)
                MyBase.Item(iIndex) = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the shared state for rule execution: the document store, the last recorded exception
    ''' and counters for scratch keys, plus wrappers over BExFileServices.
    ''' </summary>
    Public Class BExXThree

        Protected Shared oTheImp As XmlImplementation

        ''' <summary>
        ''' Every rule and command reads its inputs from this dictionary and writes its outputs to
        ''' it. The Document setter and RemoveDocument lock on it while changing it.
        ''' </summary>
        Shared mXMLDocuments As New BExXMLDocDictionary

        Public Shared BINamespaceURI As String = "http://xml.vendor.example/2005/01/bi/wad/bisp"

        Public Shared ReadOnly Property XMLDocs() As BExXMLDocDictionary
            Get
                Return mXMLDocuments
            End Get
        End Property

        Protected Shared oNiceHTML As Boolean = False

        Public Shared Property NiceHTML() As Boolean
            Get
                Return oNiceHTML
            End Get
            Set(ByVal Value As Boolean)
                oNiceHTML = Value
            End Set
        End Property

        ''' <summary>
        ''' Runs the commands in order against the shared document dictionary. A rule that runs
        ''' no xslt command gives back its RULEINPUT document.
        ''' </summary>
        Public Shared Function XMLExec(ByVal cmds As BExXMLCommands, ByVal iSource As BExXMLDoc, _
                         ByVal xArgs As BExXSLTArgumentList, Optional ByVal iNonXML As Boolean = False) As BExXMLDoc

            If Not iSource Is Nothing Then iSource.ToCacheIfNeeded()

            Dim cmd As BExXSLCommand = Nothing

            ' tempout starts as RULEINPUT and is overwritten by each xslt command's output, so the
            ' last one wins. With outputs a.xml then b.xml, the document under b.xml is returned.
            Dim tempout As String = xArgs.GetParam("RULEINPUT", "")
            For Each cmd In cmds
                XMLExec(cmd)
                If cmd.cmdType = BExXSLCommand.XSLCmdTypes.xslt Then tempout = cmd.output
            Next

            ' If xArgs carry a non-empty RULEOUTPUT, the document under it is returned. Otherwise
            ' the output of the last xslt command is returned.
            If xArgs.GetParam("RULEOUTPUT", "") <> "" Then
                ' RULEOUTPUT is read through the underlying XsltArgs here, and the key is used as
                ' is, without ReplaceStandardArgs.
                Return Document(CStr(xArgs.XsltArgs.GetParam("RULEOUTPUT", "")))
            Else
                Return Document(tempout)
            End If

        End Function

        ''' <summary>
        ''' Runs a single command and returns at once for anything but xslt. Both input and
        ''' stylesheet are fetched from the store by key, and the result is stored under the output
        ''' key with AddSafe.
        ''' </summary>
        Public Shared Sub XMLExec(ByVal cmd As BExXSLCommand)
            If cmd.cmdType <> BExXSLCommand.XSLCmdTypes.xslt Then Return
            ' With verbose tracing, the command, stylesheet, input and output are also written to
            ' a unique trace directory named after the stylesheet.
            If BExTrace.TrcApp.TraceVerbose Then
                Dim lTraceDir As String = BExXThree.GetUniqueTraceDir(cmd.xsl)
                cmd.ToFile(BExXThree.GetTraceKey(lTraceDir, ".cmd.xml"))
                BExXThree.XMLDocs.ItemSafe(cmd.xsl).ToFile(BExXThree.GetTraceKey(lTraceDir, ".xsl"), True)
                BExXThree.XMLDocs.ItemSafe(cmd.input).ToFile(BExXThree.GetTraceKey(lTraceDir, ".inp.xml"), True)
                If cmd.NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.NONXML Then
                    Dim oTextDoc As BExTextDoc
                    ' In NONXML mode the transform result is cast to BExTextDoc, so any other
                    ' result type throws here.
                    oTextDoc = CType(BExXThree.XMLDocs.ItemSafe(cmd.input).Transform(BExXThree.XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput), BExTextDoc)
                    oTextDoc.ToFile(BExXThree.GetTraceKey(lTraceDir, ".out.nonxml"), True)
                    BExXThree.XMLDocs.AddSafe(cmd.output, oTextDoc)
                Else

                    Dim oXMLDoc As BExXMLDoc

                    oXMLDoc = BExXThree.XMLDocs.ItemSafe(cmd.input).Transform(BExXThree.XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput)
                    oXMLDoc.ToFile(BExXThree.GetTraceKey(lTraceDir, ".out.xml"), True)
                    BExXThree.XMLDocs.AddSafe(cmd.output, oXMLDoc)
                End If
            Else
                If cmd.NonXMLOutput = BExXMLDoc.ENUMXSLTransformationType.NONXML Then
                    BExXThree.XMLDocs.AddSafe(cmd.output, BExXThree.XMLDocs.ItemSafe(cmd.input).Transform(BExXThree.XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput))
                Else
                    BExXThree.XMLDocs.AddSafe(cmd.output, BExXThree.XMLDocs.ItemSafe(cmd.input).Transform(BExXThree.XMLDocs.ItemSafe(cmd.xsl), cmd.args, cmd.NonXMLOutput))
                End If
            End If

        End Sub

        ''' <summary>
        ''' Sets context parameters, fills in RULEINPUT if needed, parses every line of the rule
        ''' file relative to its directory, and then runs the commands. The lock on fn is held
        ''' through parsing and execution.
        ''' </summary>
        Public Shared Function ExecuteRule(ByVal fn As String, ByVal iSource As BExXMLDoc, ByVal iArgs As BExXSLTArgumentList, Optional ByVal iNonXML As Boolean = False) As BExXMLDoc
            SyncLock fn
                'Allows multiple threads to execute the same rules without clobbering each others temp files in the current directory
                'Making use of the fact that we always have the same input and output args )For ine RULE, it makes use of the fact that
                'temp file names are mapped to physical temp file in BExFileServices.)
                Dim cmd As BExXSLCommand

                ' Allow updates of Context Path in Rules Document - to support relative paths
                iArgs.AddParam("CONTEXTDIR", "", BExFileServices.ExtractPath(fn))
                ' These are added to the caller's iArgs itself, so the caller sees them after the
                ' call.
                iArgs.AddParam("CONTEXTBWURI", "", "bwcontexturi://")
                iArgs.AddParam("ROOTBWURI", "", "bwrooturi://")
                ' RULEINPUT is taken from the source's URN only when the caller supplied none, so
                ' an explicit RULEINPUT wins.
                Dim lRuleInput As String = iArgs.GetParam("RULEINPUT", "")
                If lRuleInput Is Nothing OrElse lRuleInput Is "" Then
                    If Not iSource Is Nothing AndAlso iSource.URN <> "" Then
                        iArgs.AddParam("RULEINPUT", "", iSource.URN)
                    End If
                End If
                Dim lRuleReader As TextReader
                ' Any failure to open the rule is traced and rethrown as BExXMLServiceException
                ' naming the rule file, with the original as inner exception.
                Try
                    lRuleReader = BExFileServices.GetTextReader(fn)
                Catch fileex As FileNotFoundException
                    BExTrace.Write("Ex" & fn & fileex.ToString())
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException("Exception processing rule " & fn, fileex)

                Catch ex As Exception
                    BExTrace.Write("Ex" & fn & " " & ex.ToString())
                    If BExTrace.TrcBatch.TraceVerbose Then

                    End If
                    Throw New BExXMLServiceException("Exception processing rule " & fn, ex)
                End Try

                Dim cCommands As New BExXMLCommands
                Try
                    ' Peek returns -1 at end of input. Every line is parsed against the same
                    ' iArgs, so FileNameDic entries are shared across lines.
                    While (lRuleReader.Peek() >= 0)
                        cmd = BExXSLCommand.GetCommand(lRuleReader.ReadLine(), BExFileServices.ExtractPath(fn), iArgs)
                        If cmd Is Nothing Then Continue While
                        cCommands.Add(cmd)
                    End While
                Finally
                    ' The reader is closed even if parsing a line throws.
                    lRuleReader.Close()
                End Try

                Return BExXThree.XMLExec(cCommands, iSource, iArgs, iNonXML)
            End SyncLock
        End Function

        ''' <summary>
        ''' Delegates with iNonXML set to True; the returned document is converted to BExTextDoc on
        ''' return.
        ''' </summary>
        Public Shared Function ExecuteRuleNONXML(ByVal fn As String, ByVal iSource As BExXMLDoc, ByVal iArgs As BExXSLTArgumentList) As BExTextDoc
            Return ExecuteRule(fn, iSource, iArgs, True)
        End Function

        ''' <summary>
        ''' Always ends by throwing. Before that it records ex for ErrorHTML and traces the message,
        ''' with the filename on its own line when one is given.
        ''' </summary>
        Friend Shared Sub StdException(ByVal str As String, ByVal ex As Exception, Optional ByVal fn As String = "")
            Dim lTraceInfo As String
            If fn <> "" Then
                lTraceInfo = str & ControlChars.Lf & "Filename=" + fn + ControlChars.Lf
            Else
                lTraceInfo = str
            End If

            BExTrace.Write(lTraceInfo & "Err:" & ex.ToString)
            mLastException = ex

            If BExTrace.TrcBatch.TraceVerbose Then

            End If

            Throw New BExXMLServiceException(lTraceInfo, ex)
        End Sub

        ''' <summary>
        ''' Builds an error page with the last trace directory and, when an exception was recorded,
        ''' its text, message, source and stack, plus those of its inner exception.
        ''' </summary>
        Public Shared Function ErrorHTML() As String
            Dim lRC As String = "<html> <body> Your last operation terminated " & ControlChars.CrLf & _
             " unexpectedly, please tell us about the cause <br>" & ControlChars.CrLf & _
             "<br /> LastTraceDir = " & BExFileServices.LastUniqueTraceDir & ControlChars.CrLf & _
             "<br /><form action='c:\mailme.exe'><input type='button' value='ignore' name='B3'><input type='submit' value='Mail Vendor' name='B1'></form> " & ControlChars.CrLf

            If Not mLastException Is Nothing Then
                lRC &= mLastException.ToString() & ControlChars.CrLf & _
                "<br>Message: " & mLastException.Message & ControlChars.CrLf & _
                "<br>Source : " & mLastException.Source & ControlChars.CrLf & _
                "<br>Stack : " & mLastException.StackTrace & ControlChars.CrLf

                If Not mLastException.InnerException Is Nothing Then
                    lRC &= "<p>Inner Exception: <br>" & _
                     "Message: " & mLastException.InnerException.Message & ControlChars.CrLf & _
                      "<br>Source : " & mLastException.InnerException.Source & ControlChars.CrLf & _
                      "<br>Stack : " & mLastException.InnerException.StackTrace & ControlChars.CrLf
                End If
            End If
            lRC = lRC & "</body></html>"
            Return lRC
        End Function

        ''' <summary>
        ''' Writes the error page to a new scratch file and returns that file's location as a URL.
        ''' </summary>
        Public Shared Function ErrorURL() As String
            Dim lErrString As String = ErrorHTML()
            Dim fn As String = BExFileServices.GetScratchFilename(".html")
            Call BExFileServices.StringToFile(fn, lErrString)
            Return BExFileServices.ResolveFilenameAsURL(fn)
        End Function


        ''' <summary>
        ''' Set only by StdException and read only by ErrorHTML.
        ''' </summary>
        Private Shared mLastException As Exception = Nothing

        ''' <summary>
        ''' Removing a key that is not present does nothing.
        ''' </summary>
        Public Shared Sub RemoveDocument(ByVal fn As String)
            SyncLock (mXMLDocuments)
                If mXMLDocuments.ContainsKey(fn) Then
                    mXMLDocuments.Remove(fn)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reading goes through ItemSafe. Setting replaces any existing entry under the same key,
        ''' tracing the removal and the addition.
        ''' </summary>
        Public Shared Property Document(ByVal fn As String) As BExXMLDoc
            Get
                Return mXMLDocuments.ItemSafe(fn)
            End Get
            Set(ByVal Value As BExXMLDoc)
                SyncLock mXMLDocuments
                    If mXMLDocuments.ContainsKey(fn) Then
                        BExTrace.WriteLine("Remove Duplicate key " & fn)
                        mXMLDocuments.Remove(fn)
                    End If
                    BExTrace.WriteLine("Add " & fn)
                    mXMLDocuments.Add(fn, Value)
                End SyncLock

            End Set
        End Property

        ''' <summary>
        ''' Each overload returns a new resolver on every call.
        ''' </summary>
        Public Shared ReadOnly Property theResolver() As XmlResolver
            Get
                Return New BExXMLResolver()
            End Get
        End Property

        Public Shared ReadOnly Property theResolver(ByVal contextdir As String) As XmlResolver
            Get
                Return New BExXMLResolver(contextdir)
            End Get
        End Property

        Public Shared ReadOnly Property theResolver(ByVal iArgs As XsltArgumentList) As XmlResolver
            Get
                Return New BExXMLResolver(iArgs)
            End Get
        End Property

        Public Shared ReadOnly Property theXMLImplementation() As XmlImplementation
            Get
                ' Created on first use and then reused for every later call.
                If oTheImp Is Nothing Then oTheImp = New XmlImplementation()
                Return oTheImp
            End Get
        End Property


        Private Shared keyscratchno As Integer = 0
        ''' <summary>
        ''' Each call advances the counter. "####" prints it without leading zeros, so the first
        ''' call gives "scratch/scratch1".
        ''' </summary>
        Friend Shared Function GetScratchKey(Optional ByVal extension As String = ".html") As String
            keyscratchno = keyscratchno + 1
            Return ("scratch/scratch" & String.Format("{0:####}", keyscratchno))
        End Function

        Private Shared keysessionno As Integer = 0
        ''' <summary>
        ''' Works like GetScratchKey but appends the extension, giving "scratch/session_1.html" on
        ''' the first call.
        ''' </summary>
        Private Shared Function GetSessionKey(Optional ByVal extension As String = ".html") As String
            keysessionno = keysessionno + 1
            Return ("scratch/session_" & String.Format("{0:####}", keysessionno) + extension)
        End Function

        ''' <summary>
        ''' This and the helpers below forward straight to BExFileServices.
        ''' </summary>
        Private Shared Function GetUniqueTraceDir() As String
            Return BExFileServices.GetUniqueTraceDir
        End Function

        Private Shared Function GetUniqueTraceDir(ByVal foldername As String) As String
            Return BExFileServices.GetUniqueTraceDir(foldername)
        End Function

        Friend Shared Function GetTraceKey(Optional ByVal iRoot As String = "", Optional ByVal iExtension As String = ".html") As String
            Return BExFileServices.GetTraceKey(iRoot, iExtension)
        End Function

        Friend Shared Function GetTempKey(Optional ByVal iRoot As String = "", Optional ByVal iExtension As String = ".xhtml") As String
            Return BExFileServices.GetTempKey(iRoot, iExtension)
        End Function

        Private Shared Function ResolveFN(ByVal fKey As String) As String
            Return BExFileServices.ResolveFilename(fKey)
        End Function

        ''' <summary>
        ''' Changes the root that BExFileServices uses to resolve relative names.
        ''' </summary>
        Friend Shared Sub SetRootDir(ByVal dir As String)
            BExFileServices.CurrentRootFN = dir
        End Sub

    End Class
End Namespace
