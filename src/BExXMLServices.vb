Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.Xsl
Imports System.IO
Imports System.Collections.Specialized

Namespace BExXMLServices

    ''' <summary>
    ''' Resolves the scheme prefixes stored in RULEARGS. GetEntity turns each one into a readable
    ''' stream. Relative paths are anchored at the context directory that was given to the
    ''' constructor or to SetArgs.
    ''' </summary>
    Class BExXMLResolver
        Inherits XmlUrlResolver
        Public Shared myHash As New Hashtable
        ''' <summary>
        ''' mContextDir is glued directly in front of relative paths with no separator inserted, so
        ''' it must carry its own trailing separator. It starts as "", so the parameterless
        ''' constructor adds no prefix.
        ''' </summary>
        Private mContextDir As String = "", mBaseUri As Uri
        Public Sub New()
        End Sub

        Public Sub New(ByVal iContextDir As String)
            mContextDir = iContextDir
        End Sub

        Public Sub New(ByVal iArgs As XsltArgumentList)
            SetArgs(iArgs)
        End Sub

        Public Sub SetArgs(ByVal iArgs As XsltArgumentList)
            ' If CONTEXTDIR is absent, the cast yields Nothing. VB's & operator treats Nothing as
            ' an empty string, so GetEntity then behaves as if no context directory was set.
            mContextDir = CType(iArgs.GetParam("CONTEXTDIR", ""), String)
        End Sub

        Public Overrides Function GetEntity(ByVal absoluteUri As System.Uri, ByVal role As String, ByVal ofObjectToReturn As System.Type) As Object

            BExTrace.WriteLine("$BExXMLServices_BExXMLResolver.vb:Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type):40$ resolving " & absoluteUri.ToString)

            Dim result As Object
            Dim filepath As String = absoluteUri.OriginalString

            If filepath.StartsWith("file://") AndAlso Not filepath.StartsWith("file:///") Then
                filepath = BExFileServices.ResolveFilename(mContextDir & filepath.Substring("file://".Length))
                BExTrace.WriteLine("$BExXMLServices_BExXMLResolver.vb:Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type):45$ Resolve " & absoluteUri.ToString & " To " & filepath)
                result = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ElseIf filepath.StartsWith("bwrooturi://") Then

                ' At most one trailing backslash is removed, and then at most one trailing slash.
                ' "x/\" loses both characters, while "x\/" loses only the "/".
                If filepath.EndsWith("\") Then
                    filepath = filepath.Substring(0, filepath.Length - 1)
                End If
                If filepath.EndsWith("/") Then
                    filepath = filepath.Substring(0, filepath.Length - 1)
                End If

                filepath = filepath.Substring("bwrooturi://".Length)

                If filepath.StartsWith("scratch") Then
                    ' Documents whose key starts with "scratch" are served from the in-memory
                    ' document collection rather than from disk.
                    Dim xmld As BExXMLDoc = BExXThree.XMLDocs.ItemSafe(filepath)
                    Dim ms As New MemoryStream
                    Call xmld.Save(ms)
                    Call ms.Flush()
                    ' Saving leaves the position at the end of the stream. Rewinding to 0 lets the
                    ' XML reader read the document from its first byte instead of seeing an empty
                    ' stream.
                    Call ms.Seek(0, SeekOrigin.Begin)
                    result = ms
                ElseIf filepath.IndexOf("//") > 0 Then
                    'namespace, wenn externe Datei unter dem bwrooturi zu finden ist
                    Dim purefilepath As String = filepath.Replace("//", "://")
                    Dim xmld As BExXMLDoc = BExXThree.XMLDocs.ItemSafe(purefilepath)
                    Dim ms As New MemoryStream
                    Call xmld.Save(ms)
                    Call ms.Flush()
                    Call ms.Seek(0, SeekOrigin.Begin)
                    result = ms
                Else
                    ' Other root paths are resolved on their own, without the context directory.
                    ' This is the difference from the bwcontexturi branch below.
                    filepath = BExFileServices.ResolveFilename(filepath)
                    BExTrace.WriteLine("$BExXMLServices_BExXMLResolver.vb:Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type):51$ Resolve " & absoluteUri.ToString & " To " & filepath)
                    result = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
                End If

            ElseIf filepath.StartsWith("bwcontexturi://") AndAlso Not filepath.StartsWith("file:///") Then
                If filepath.EndsWith("\") Then
                    filepath = filepath.Substring(0, filepath.Length - 1)
                End If
                If filepath.EndsWith("/") Then
                    filepath = filepath.Substring(0, filepath.Length - 1)
                End If

                filepath = BExFileServices.ResolveFilename(mContextDir & filepath.Substring("bwcontexturi://".Length))
                BExTrace.WriteLine("$BExXMLServices_BExXMLResolver.vb:Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type):57$ Resolve " & absoluteUri.ToString & " To " & filepath)
                result = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ElseIf absoluteUri.IsFile AndAlso filepath.StartsWith("\\") Then
                'wenn aufgerufen wird z.B. 'file://\...'
                filepath = BExFileServices.ResolveFilename(filepath.Substring("\\".Length))
                ' Drops the two leading backslashes and resolves the remainder as a file name.
                result = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ElseIf absoluteUri.IsFile AndAlso filepath.StartsWith("file:///") Then
                filepath = absoluteUri.LocalPath
                result = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)

            Else
                result = MyBase.GetEntity(absoluteUri, role, ofObjectToReturn)
            End If


            Return result

        End Function

        Public Property [BaseURI]() As Uri
            Get
                Return Me.mBaseUri
            End Get
            Set(ByVal Value As Uri)
                Me.mBaseUri = Value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Keeps the message and the inner exception in public fields as well as passing them to the
    ''' XsltException base.
    ''' </summary>
    Public Class BExXMLServiceException
        Inherits XsltException

        Public Mess As String
        Public innerex As Exception
        Public Sub New(ByVal str As String, ByVal ex As Exception)
            MyBase.New(str, ex)
            Me.innerex = ex
            Mess = str
        End Sub

        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Wraps an XsltArgumentList and mirrors every parameter in Keys under "nsuri:name". The mirror
    ''' lets the list be copied, tested and serialized, since XsltArgumentList offers no enumeration
    ''' of its parameters.
    ''' </summary>
    Public Class BExXSLTArgumentList

        Public XsltArgs As New XsltArgumentList
        Public FileNameDic As New StringDictionary
        Public Keys As New Hashtable

        ''' <summary>
        ''' Reads the array as name/value pairs. Integer division drops an unpaired last element, so
        ''' 5 entries give 2 parameters. A pair that throws is traced and skipped, and the rest are
        ''' still added.
        ''' </summary>
        Public Sub New(ByVal iparams() As String)
            For i As Integer = 0 To iparams.Length \ 2 - 1
                Try
                    Call AddParam(iparams(i * 2), iparams(i * 2 + 1))
                Catch ex As Exception
                    Call BExTrace.WriteException("Error adding parameter", ex)
                End Try
            Next i
        End Sub

        Public Sub New(ByVal iBEXArgList As BExXSLTArgumentList)
            ' The copy shares the temp file names, so every line of a rule maps a name to one key.
            FileNameDic = iBEXArgList.FileNameDic
            Dim d As DictionaryEntry
            For Each d In iBEXArgList.Keys
                Try
                    Dim key As String = CType(d.Key, String)
                    ' Splitting at the last colon keeps colons inside namespace URIs intact. For
                    ' example, "urn:x:P" gives name "P" and nsuri "urn:x", and ":CONTEXTDIR" gives
                    ' nsuri "".
                    Dim name As String = key.Substring(key.LastIndexOf(":"c) + 1)
                    Dim nsuri As String = key.Substring(0, key.LastIndexOf(":"c))
                    ' Rebuilds both XsltArgs and Keys through AddParam, so the copy gets its own
                    ' XsltArgumentList.
                    Call AddParam(name, nsuri, CType(d.Value, String))
                Catch ex As Exception
                    Call BExTrace.WriteException("$ ", ex)
                End Try
            Next
        End Sub

        Public Sub New()

        End Sub

        Public Function GetCopy() As BExXSLTArgumentList
            Return New BExXSLTArgumentList(Me)
        End Function

        Public Sub AddXMLDoc(ByVal iName As String, ByVal iBExXMLDoc As BExXMLDoc)
            ' The stylesheet receives the document's URN as a plain string parameter, not the
            ' document itself.
            Call AddParam(iName, iBExXMLDoc.URN)
        End Sub
        ''' <summary>
        ''' XsltArgumentList.AddParam throws when the name and namespace are already present.
        ''' Removing the old entry from both stores first gives replace semantics and keeps Keys and
        ''' XsltArgs in step.
        ''' </summary>
        Public Sub AddParam(ByVal iName As String, ByVal nsuri As String, ByVal iParam As String)
            If Keys.ContainsKey(nsuri & ":" & iName) Then
                Keys.Remove(nsuri & ":" & iName)
                XsltArgs.RemoveParam(iName, nsuri)
            End If
            XsltArgs.AddParam(iName, nsuri, iParam)
            Keys.Add(nsuri & ":" & iName, iParam)
        End Sub
        Public Sub AddParam(ByVal iName As String, ByVal iParam As String)
            Call AddParam(iName, "", iParam)
        End Sub

        Public Sub AddFileParam(ByVal iName As String, ByVal iPath As String)
            ' Normalises separators so the path reads as a URI. For example, "C:\a\b.xml" becomes
            ' "C:/a/b.xml".
            Call AddParam(iName, "", iPath.Replace("\"c, "/"c))
        End Sub

        Public Function HasParam(ByVal iName As String, ByVal nsuri As String) As Boolean
            Return Keys.ContainsKey(nsuri & ":" & iName)
        End Function
        Public Function GetParam(ByVal iName As String, ByVal nsuri As String) As String
            ' Reads from XsltArgs rather than Keys. A missing parameter gives Nothing.
            Return CType((XsltArgs.GetParam(iName, nsuri)), String)
        End Function
        Public Sub XMLSerialize(ByVal iNode As XmlNode)
            BExTrace.WriteLine("$BExXMLServices_BExXSLTArgumentList.vb:XMLSerialize:37$ Serialization to Argumentlist not implemented")
        End Sub

        ''' <summary>
        ''' Writes one XSLTARGUMENT element per Keys entry, with the combined "nsuri:name" key as
        ''' KEY. The order follows Hashtable enumeration, which is not insertion order.
        ''' </summary>
        Public Sub XMLSerialize(ByVal iTextWriter As XmlTextWriter)
            iTextWriter.WriteStartElement("XSLTARGUMENTLIST", BExXThree.BINamespaceURI)
            Dim key As String
            For Each key In Keys.Keys
                iTextWriter.WriteStartElement("XSLTARGUMENT", BExXThree.BINamespaceURI)
                iTextWriter.WriteAttributeString("KEY", key)
                iTextWriter.WriteAttributeString("VALUE", CType(Keys(key), String))
                iTextWriter.WriteEndElement()
            Next key
            iTextWriter.WriteEndElement()
        End Sub

    End Class

    Public Class BExX3Const
        Public Const BINamespaceURI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        ''' <summary>
        ''' The shared manager is filled once by the shared constructor. It lets XPath queries use
        ''' the short prefixes registered there.
        ''' </summary>
        Public Shared xmlnsmgr As New XmlNamespaceManager(New NameTable)

        Public Const xmlns_bi As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        Public Const xmlns_jsp As String = "http://java.sun.com/JSP/Page"
        Public Const xmlns_ri As String = "http://bi.sap.com/bi/ri"
        Public Const xmlns_html As String = "http://www.w3.org/TR/REC-html40"
        Public Const xmlns_twiz As String = "http://xml.sap.com/2005/01/bi/wad/dialogpath"
        Public Const xmlns_metadatainternal1 As String = "http://xml.sap.com/2005/01/bi/wad/metadata/internal1"
        Public Const xmlns_cc As String = "http://xml.sap.com/2005/01/graphics/chartengine/cu"
        Public Const xmlns_cm As String = "http://bi.sap.com/2005/01/bi/wad/chart/mapping"

        Shared Sub New()
            xmlnsmgr.AddNamespace("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
            xmlnsmgr.AddNamespace("h", xmlns_html)
            xmlnsmgr.AddNamespace("jsp", xmlns_jsp)
            xmlnsmgr.AddNamespace("tw", xmlns_twiz)
            xmlnsmgr.AddNamespace("cc", xmlns_cc)
            xmlnsmgr.AddNamespace("cm", xmlns_cm)
            xmlnsmgr.AddNamespace("m", xmlns_metadatainternal1)
        End Sub

        ''' <summary>
        ''' Names and namespaces of the parameters passed to rule stylesheets. CONTEXTDIR is the
        ''' name that SetArgs reads, and the two value constants are the scheme prefixes that
        ''' GetEntity recognises.
        ''' </summary>
        Class RULEARGS
            Public Const CONTEXTDIR As String = "CONTEXTDIR"
            Public Const CONTEXTDIRnsuri As String = ""
            Public Const CONTEXTBWURI As String = "CONTEXTBWURI"
            Public Const CONTEXTBWURInsuri As String = ""
            Public Const CONTEXTBWURIvalue As String = "bwcontexturi://"
            Public Const ROOTBWURI As String = "ROOTBWURI"
            Public Const ROOTBWURInsuri As String = ""
            Public Const ROOTBWURIvalue As String = "bwrooturi://"
            Public Const RULEINPUT As String = "RULEINPUT"
            Public Const RULEOUTPUT As String = "RULEOUTPUT"
            Public Const RULEINPUTnsuri As String = ""
            Public Const RULEOUTPUTnsuri As String = ""
        End Class

    End Class



End Namespace
