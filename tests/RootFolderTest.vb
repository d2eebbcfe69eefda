<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test works in a fresh root folder of its own, with an empty document cache.
''' </summary>
Public MustInherit Class RootFolderTest
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder under the system temp path for each test instance, so no two tests share
    ''' files.
    ''' </summary>
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "bexcommon-tests", Guid.NewGuid().ToString("N"))

    Protected Const IdentityXsl As String = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:template match='@*|node()'><xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy></xsl:template></xsl:stylesheet>"

    ''' <summary>
    ''' Relative keys now resolve under Root and the cache starts empty; both are shared statics,
    ''' which is why test parallelization is turned off for the assembly.
    ''' </summary>
    Protected Sub New()
        Directory.CreateDirectory(Root)
        BExFileServices.CurrentRootFN = Root
        BExXThree.XMLDocs.Clear()
    End Sub

    ''' <summary>
    ''' Writes straight under Root rather than through BExFileServices, creating any parent folders
    ''' first.
    ''' </summary>
    Protected Sub WriteFile(ByVal iKey As String, ByVal iText As String)
        Dim lFn As String = Path.Combine(Root, iKey)
        Directory.CreateDirectory(Path.GetDirectoryName(lFn))
        File.WriteAllText(lFn, iText)
    End Sub

    ''' <summary>
    ''' A stylesheet whose template on "/" gives iBody; its params are declared by name.
    ''' </summary>
    Protected Shared Function Xsl(ByVal iBody As String, ByVal ParamArray iParams() As String) As String
        ' Each name becomes an xsl:param without a select, so a param not passed is an empty
        ' string; Xsl("<a/>", "tag") declares tag before the template.
        Dim lParams As String = ""
        For Each lName As String In iParams
            lParams &= "<xsl:param name='" & lName & "'/>"
        Next
        Return "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>" & lParams & "<xsl:template match='/'>" & iBody & "</xsl:template></xsl:stylesheet>"
    End Function

    ''' <summary>
    ''' LoadXml also puts the document in the cache under a fresh scratch key.
    ''' </summary>
    Protected Shared Function Doc(ByVal iXml As String) As BExXMLDoc
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(iXml)
        Return lDoc
    End Function

    ''' <summary>
    ''' Resets the root so keys resolve against the current directory again, then deletes the folder
    ''' with everything in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        BExFileServices.CurrentRootFN = ""
        Directory.Delete(Root, True)
    End Sub

End Class
