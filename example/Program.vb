Module Program

    ''' <summary>
    ''' Runs a rule file on an XML file and prints the result:
    ''' RunRule.exe RULEFILE INPUT.xml [NAME=VALUE ...]. Relative names resolve against the current
    ''' directory.
    ''' </summary>
    Function Main(ByVal iArgs As String()) As Integer
        If iArgs.Length < 2 Then
            Console.Error.WriteLine("usage: RunRule.exe RULEFILE INPUT.xml [NAME=VALUE ...]")
            Return 2
        End If
        Dim lParams As New List(Of String)
        For i As Integer = 2 To iArgs.Length - 1
            lParams.AddRange(iArgs(i).Split(New Char() {"="c}, 2))
        Next
        Dim lDoc As New BExXMLDoc
        lDoc.LoadFile(iArgs(1))
        Dim lResult As BExXMLDoc = lDoc.TransformByRule(iArgs(0), New BExXSLTArgumentList(lParams.ToArray()))
        ' A msxsl2nonxml rule gives a BExTextDoc, whose text its own ToString returns.
        If TypeOf lResult Is BExTextDoc Then
            Console.WriteLine(CType(lResult, BExTextDoc).ToString())
        Else
            Console.WriteLine(lResult.ToIndentString)
        End If
        Return 0
    End Function

End Module
