' Caches loaded documents in a hashtable keyed by file name. A registry flag, read once in the
' shared constructor, decides whether ItemSafe caches at all. When the flag is set, each call
' loads a fresh document that is never stored.
Namespace BExXMLServices
Public Class BExXMLDocDictionary
    Inherits System.Collections.Hashtable

    Private Shared cAlwaysReloadFiles As Boolean = False

    Public Sub New()
    End Sub

    Shared Sub New()
        cAlwaysReloadFiles = BExRegistryServices.RegistryGetBool("BEX", "AlwaysReloadFiles", False)
    End Sub


    Public Overloads Function ItemSafe(ByVal fn As String) As BExXMLDoc
        Dim oXDI As BExXMLDoc

        If cAlwaysReloadFiles Then
            oXDI = New BExXMLDoc
            oXDI.LoadFile(fn)

            Return oXDI

        Else
            ' The first request for a name loads the file, marks it and stores it. Later requests
            ' return the cached document without rereading the file.
            If Not Me.ContainsKey(fn) Then
                oXDI = New BExXMLDoc
                oXDI.LoadFile(fn)

                oXDI.OrigOnDisk = True
                oXDI.SetUrn(fn)

                Me.AddSafe(fn, oXDI)
            End If

            Return Me.Item(fn)
        End If

    End Function

    Public Overloads Sub AddSafe(ByVal key As String, ByVal Doc As BExXMLDoc)
        ' Removing first avoids the duplicate-key exception that Hashtable.Add raises, so AddSafe
        ' replaces an existing entry.
        If MyBase.ContainsKey(key) Then
            MyBase.Remove(key)
        End If

        Me.Add(key, Doc)

    End Sub

    Public Overloads Sub Add(ByVal key As String, ByVal Doc As BExXMLDoc)
        MyBase.Add(key, Doc)

        If Doc.OrigOnDisk Then
            If key <> Doc.URN Then
            End If
        End If

    End Sub

End Class
End Namespace
