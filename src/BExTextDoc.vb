' Wraps plain non-XML text in the XML document type so it can pass through the same document
' interfaces. Each constructor and load marks the document as non-XML. The text lives in one
' field, and every string view and file writer returns or writes that text unchanged. Text arrives
' either as a string or from a StringWriter's buffer.
Imports System.IO
Imports com.sap.bi.et.common.BExCommon.BExFileServices


Namespace BExXMLServices
Public Class BExTextDoc
    Inherits BExXMLDoc

    'this is small section to view non-xml files
    Private oText As String

    Public Sub New()
        MyBase.DocType = XMLDocType.NONXML
    End Sub

    Public Sub New(ByVal iStringWriter As StringWriter)
        MyBase.DocType = XMLDocType.NONXML
        Me.LoadNonXML(iStringWriter)
    End Sub

    ''' <summary>
    ''' Shadows rather than overrides, so a caller holding a BExXMLDoc reference gets the base
    ''' version, not this text.
    ''' </summary>
    Public Shadows Function ToString() As String
        Return oText
    End Function

    Public Function ToIndentString() As String 'Don't override as params differ
        Return oText
    End Function

    Public Shadows Overridable ReadOnly Property ToHTMLString() As String
        Get
            Return oText
        End Get
    End Property

    Private Property Text() As String
        Get
            Return oText
        End Get

        Set(ByVal Value As String)
            oText = Value
        End Set
    End Property

    Public Overloads Sub LoadNonXML(ByVal iString As String)
        Me.Text = iString
        MyBase.DocType = XMLDocType.NONXML
    End Sub

    Public Overloads Sub LoadNonXML(ByVal iStringWriter As StringWriter)
        iStringWriter.Flush()
        ' Copies the writer's whole buffer, so text written to it before this call is included.
        Me.Text = iStringWriter.GetStringBuilder().ToString()

        ' Written to a file only while the application trace is verbose, for testing.
        If BExTrace.TrcApp.TraceVerbose Then BExFileServices.StringToFile("temp/testdirect.htm", Me.Text)

        MyBase.DocType = XMLDocType.NONXML
    End Sub

    ''' <summary>
    ''' Both branches write the same text, because the indented and plain views both return the
    ''' stored string.
    ''' </summary>
    Public Overrides Sub ToFile(ByVal iFn As String, Optional ByVal iIndent As Boolean = True)
        If iIndent Then
            BExFileServices.StringToFile(iFn, Me.ToIndentString)
        Else
            BExFileServices.StringToFile(iFn, Me.ToString)
        End If
    End Sub

    Public Overrides Sub ToFileFN(ByVal iFullfn As String, Optional ByVal iIndent As Boolean = True)
        If iIndent Then
            BExFileServices.StringToFileFN(iFullfn, Me.ToIndentString)
        Else
            BExFileServices.StringToFileFN(iFullfn, Me.ToString)
        End If
    End Sub

End Class
End Namespace
