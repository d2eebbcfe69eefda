' Stand-in for the browser's HTML DOM type library (mshtml), which no registry serves here: only
' the IHTMLElement members that the library calls, and a plain element that keeps its attributes,
' as the host's browser would hand one in.
Namespace mshtml

    Public Interface IHTMLElement
        Function getAttribute(ByVal strAttributeName As String, ByVal lFlags As Integer) As Object
        Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, ByVal lFlags As Integer)
        Function removeAttribute(ByVal strAttributeName As String, ByVal lFlags As Integer) As Boolean
        ReadOnly Property outerHTML() As String
    End Interface

    ''' <summary>
    ''' An element with a tag name and its attributes; a missing attribute reads as Nothing. Names
    ''' are matched without regard to case, whatever the flags say.
    ''' </summary>
    Public Class HTMLElementStandIn
        Implements IHTMLElement

        Private mTagName As String
        Private mAttributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal iTagName As String)
            mTagName = iTagName
        End Sub

        Public Function getAttribute(ByVal strAttributeName As String, ByVal lFlags As Integer) As Object Implements IHTMLElement.getAttribute
            Dim lValue As Object = Nothing
            mAttributes.TryGetValue(strAttributeName, lValue)
            Return lValue
        End Function

        Public Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, ByVal lFlags As Integer) Implements IHTMLElement.setAttribute
            mAttributes(strAttributeName) = AttributeValue
        End Sub

        Public Function removeAttribute(ByVal strAttributeName As String, ByVal lFlags As Integer) As Boolean Implements IHTMLElement.removeAttribute
            Return mAttributes.Remove(strAttributeName)
        End Function

        Public ReadOnly Property outerHTML() As String Implements IHTMLElement.outerHTML
            Get
                Dim lHTML As String = "<" & mTagName
                For Each lAttribute As KeyValuePair(Of String, Object) In mAttributes
                    lHTML &= " " & lAttribute.Key & "=""" & System.Net.WebUtility.HtmlEncode(CStr(lAttribute.Value)) & """"
                Next
                Return lHTML & "></" & mTagName & ">"
            End Get
        End Property

    End Class

End Namespace
