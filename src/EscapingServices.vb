Imports System.Text

Namespace BExCommon

    ''' <summary>
    ''' Encodings that keep any text, markup and non-ASCII included, inside an attribute value; each
    ''' decode gives back exactly what its encode took.
    ''' </summary>
    Public Class EscapingServices

        ''' <summary>
        ''' The text as UTF-7, which is plain ASCII.
        ''' </summary>
        Public Shared Function EncStringUTF7(ByVal iStr As String) As String
            Return Encoding.ASCII.GetString(Encoding.UTF7.GetBytes(iStr))
        End Function

        Public Shared Function DecStringUTF7(ByVal iStr As String) As String
            Return Encoding.UTF7.GetString(Encoding.ASCII.GetBytes(iStr))
        End Function

        Public Shared Function encodeUTF8Base64(ByVal iStr As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(iStr))
        End Function

        ''' <summary>
        ''' Text that is not Base64 throws FormatException.
        ''' </summary>
        Public Shared Function decodeUTF8Base64(ByVal iStr As String) As String
            Return Encoding.UTF8.GetString(Convert.FromBase64String(iStr))
        End Function

    End Class

End Namespace
