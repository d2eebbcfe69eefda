' Stand-in for the MSXML 6 COM library (MSXML2), which no registry serves here: only the members
' that the library calls, handing the transform itself on to System.Xml.Xsl.
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace MSXML2

    ''' <summary>
    ''' A document parsed from text; loadXML throws on text that is not well-formed.
    ''' </summary>
    Public Class FreeThreadedDOMDocument60
        Public ReadOnly Document As New XmlDocument

        Public Function loadXML(ByVal bstrXML As String) As Boolean
            Document.LoadXml(bstrXML)
            Return True
        End Function
    End Class

    Public Class XSLTemplate60
        Public stylesheet As FreeThreadedDOMDocument60

        Public Function createProcessor() As IXSLProcessor
            Dim lTransform As New XslCompiledTransform
            lTransform.Load(stylesheet.Document)
            Return New XSLProcessor(lTransform)
        End Function
    End Class

    Public Interface IXSLProcessor
        Property input() As Object
        ReadOnly Property output() As Object
        Sub addParameter(ByVal baseName As String, ByVal parameter As Object, ByVal namespaceURI As String)
        Function transform() As Boolean
    End Interface

    ''' <summary>
    ''' Runs the template's stylesheet on input with the parameters added so far; output is the
    ''' result as text.
    ''' </summary>
    Friend Class XSLProcessor
        Implements IXSLProcessor

        Private mTransform As XslCompiledTransform
        Private mArgs As New XsltArgumentList
        Private mInput As Object
        Private mOutput As String

        Public Sub New(ByVal iTransform As XslCompiledTransform)
            mTransform = iTransform
        End Sub

        Public Property input() As Object Implements IXSLProcessor.input
            Get
                Return mInput
            End Get
            Set(ByVal Value As Object)
                mInput = Value
            End Set
        End Property

        Public ReadOnly Property output() As Object Implements IXSLProcessor.output
            Get
                Return mOutput
            End Get
        End Property

        Public Sub addParameter(ByVal baseName As String, ByVal parameter As Object, ByVal namespaceURI As String) Implements IXSLProcessor.addParameter
            mArgs.AddParam(baseName, namespaceURI, parameter)
        End Sub

        Public Function transform() As Boolean Implements IXSLProcessor.transform
            Dim lOut As New StringWriter
            mTransform.Transform(CType(mInput, FreeThreadedDOMDocument60).Document, mArgs, lOut)
            mOutput = lOut.ToString()
            Return True
        End Function
    End Class

End Namespace
