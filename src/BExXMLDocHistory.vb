' Declares a collection type that adds nothing beyond its base constructor.
Namespace BExXMLServices
Public Class BExXMLDocHistory
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

End Class
End Namespace
