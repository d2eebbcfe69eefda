Namespace BExCommon

    Public Class BExTypeConversions

        ''' <summary>
        ''' ABAP writes true as "X" and false as empty; "true" and "1" are also true, whatever the
        ''' case. Anything else is false.
        ''' </summary>
        Public Shared Function StringToBool(ByVal iStr As String) As Boolean
            Select Case iStr.Trim().ToUpper()
                Case "X", "TRUE", "1"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Class

End Namespace
