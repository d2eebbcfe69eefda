Imports Microsoft.Win32

Namespace BExCommon

    Public Class BExRegistryServices

        Private Const cRegistryRoot As String = "Software\BExCommon\"

        ''' <summary>
        ''' Reads the value iName of the key HKEY_CURRENT_USER\Software\BExCommon\iSection as a
        ''' Boolean ("X", "true" or 1 are true); a missing key or value gives iDefault.
        ''' </summary>
        Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
            Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cRegistryRoot & iSection)
                If lKey Is Nothing Then Return iDefault
                Dim lValue As Object = lKey.GetValue(iName)
                If lValue Is Nothing Then Return iDefault
                Return BExTypeConversions.StringToBool(CStr(lValue))
            End Using
        End Function

    End Class

End Namespace
