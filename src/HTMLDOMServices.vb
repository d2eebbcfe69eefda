' Declares a resolver interface for resolving and fetching resources by URI, and adds helpers that
' read attributes from MSHTML elements without throwing, returning the caller's default instead.
Imports mshtml

Namespace BExXMLServices
    Public Interface IResoureResolver

        Function GetEntity(ByVal iabsoluteURI As System.Uri, ByVal irole As String, ByVal iType As System.Type) As Object

        Function ResolveURI(ByVal ibaseURI As Uri, ByVal relativeUri As String) As Uri


    End Interface

End Namespace

Public Partial Class HTMLDOMServices
    Public Shared Function GetAttributeSafeInt(ByVal iObj As Object, ByVal iAttrName As String, ByVal iDefault As Integer) As Integer
        ' "noval" marks a missing attribute, so an attribute whose text is literally "noval" also
        ' yields iDefault.
        Dim lStr As String = GetAttributeSafeString(iObj, iAttrName, "noval")
        If lStr = "noval" Then Return iDefault
        Try
            ' Text that is not an integer, such as "12px", is traced and gives iDefault.
            Return Integer.Parse(lStr)
        Catch ex As Exception
            BExTrace.WriteException("DomGetAttrSafeInt" & iAttrName & " = " & lStr, ex)
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' The attribute's text, or iDefault when the element has no such attribute. Failures are
    ''' traced, not thrown.
    ''' </summary>
    Public Shared Function GetAttributeSafeString(ByVal iObj As Object, ByVal iAttrName As String, ByVal iDefault As String) As String
        Try
            Dim lValue As Object = CType(iObj, IHTMLElement).getAttribute(iAttrName, 0)
            If lValue Is Nothing Then Return iDefault
            Return CStr(lValue)
        Catch ex As Exception
            BExTrace.WriteException("DomGetAttrSafeString" & iAttrName, ex)
            Return iDefault
        End Try
    End Function

End Class
