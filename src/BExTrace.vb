Namespace BExCommon

    ''' <summary>
    ''' Tracing through System.Diagnostics. TrcApp and TrcBatch are the switches that callers test;
    ''' their level is set by a caller or by the switches "TrcApp" and "TrcBatch" of the config file.
    ''' </summary>
    Public Class BExTrace

        Public Shared TrcApp As New TraceSwitch("TrcApp", "Application trace")
        Public Shared TrcBatch As New TraceSwitch("TrcBatch", "Batch trace")

        Public Shared Sub Write(ByVal iText As String)
            Trace.Write(iText)
        End Sub

        Public Shared Sub WriteLine(ByVal iText As String)
            Trace.WriteLine(iText)
        End Sub

        Public Shared Sub WriteLine(ByVal iText As String, ByVal iDetail As String, ByVal iContext As String)
            Trace.WriteLine(iText & iDetail & " " & iContext)
        End Sub

        ''' <summary>
        ''' Written only when TrcApp is at iLevel or above.
        ''' </summary>
        Public Shared Sub WriteLine(ByVal iLevel As TraceLevel, ByVal iText As String)
            Trace.WriteLineIf(TrcApp.Level >= iLevel, iText)
        End Sub

        Public Shared Sub WriteException(ByVal iText As String, ByVal iEx As Exception)
            Trace.WriteLine(iText & " " & iEx.ToString())
        End Sub

        Public Shared Sub WriteExceptionFATAL(ByVal iText As String, ByVal iEx As Exception)
            Trace.WriteLine("FATAL " & iText & " " & iEx.ToString())
        End Sub

        ''' <summary>
        ''' Writes iText line by line, each with its line number, when TrcApp is at iLevel or above.
        ''' </summary>
        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            If TrcApp.Level < iLevel Then Return
            Dim lLines As String() = iText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            For i As Integer = 0 To lLines.Length - 1
                Trace.WriteLine((i + 1).ToString() & ": " & lLines(i))
            Next
        End Sub

    End Class

End Namespace
