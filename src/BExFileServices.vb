Imports System.IO

Namespace BExCommon

    ''' <summary>
    ''' Names files by key: a relative key resolves against CurrentRootFN, an absolute path stays as
    ''' it is. Also hands out fresh scratch, temp and trace keys.
    ''' </summary>
    Public Class BExFileServices

        Private Shared mCurrentRootFN As String = ""

        ''' <summary>
        ''' The folder that relative keys resolve against; empty means the current directory.
        ''' </summary>
        Public Shared Property CurrentRootFN() As String
            Get
                Return mCurrentRootFN
            End Get
            Set(ByVal Value As String)
                mCurrentRootFN = Value
            End Set
        End Property

        ''' <summary>
        ''' The folder that GetUniqueTraceDir made last, or "" before the first.
        ''' </summary>
        Public Shared LastUniqueTraceDir As String = ""

        Public Shared Function ResolveFilename(ByVal iKey As String) As String
            Return Path.GetFullPath(Path.Combine(CurrentRootFN, iKey))
        End Function

        Public Shared Function ResolveFilenameAsURL(ByVal iKey As String) As String
            Return New Uri(ResolveFilename(iKey)).AbsoluteUri
        End Function

        ''' <summary>
        ''' The folder part of iFn with its trailing separator, or "" when there is none, so
        ''' ExtractPath("rules/r.txt") &amp; "in.xml" gives "rules/in.xml".
        ''' </summary>
        Public Shared Function ExtractPath(ByVal iFn As String) As String
            Return iFn.Substring(0, iFn.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1)
        End Function

        Public Shared Sub CreatePathFull(ByVal iDir As String)
            If iDir <> "" Then Directory.CreateDirectory(iDir)
        End Sub

        Public Shared Sub StringToFile(ByVal iKey As String, ByVal iText As String)
            StringToFileFN(ResolveFilename(iKey), iText)
        End Sub

        Public Shared Sub StringToFileFN(ByVal iFullFn As String, ByVal iText As String)
            CreatePathFull(ExtractPath(iFullFn))
            File.WriteAllText(iFullFn, iText)
        End Sub

        ''' <summary>
        ''' A missing file throws FileNotFoundException.
        ''' </summary>
        Public Shared Function GetTextReader(ByVal iKey As String) As TextReader
            Return New StreamReader(ResolveFilename(iKey))
        End Function

        ''' <summary>
        ''' Called after a load failed: True when a fresher copy of the file can be had to read
        ''' again. Here there is none, so a failed load is never retried.
        ''' </summary>
        Public Shared Function forceReloadFile(ByVal iKey As String) As Boolean
            Return forceReloadFileFN(ResolveFilename(iKey))
        End Function

        Public Shared Function forceReloadFileFN(ByVal iFullFn As String) As Boolean
            Return False
        End Function

        Public Shared Function GetScratchFilename(ByVal iExtension As String) As String
            Return "scratch/scratch_" & NewId() & iExtension
        End Function

        Public Shared Function GetTempFileName() As String
            Return "temp/temp_" & NewId() & ".xml"
        End Function

        ''' <summary>
        ''' Temp keys name documents kept in the document cache, which the resolver reaches through
        ''' bwrooturi:// only for keys that start with "scratch".
        ''' </summary>
        Public Shared Function GetTempKey(ByVal iRoot As String, ByVal iExtension As String) As String
            Return iRoot & "scratch/temp_" & NewId() & iExtension
        End Function

        Public Shared Function GetUniqueTraceDir() As String
            Return GetUniqueTraceDir("trace")
        End Function

        ''' <summary>
        ''' Makes a fresh folder under "trace/", named after the file name of iName, and returns
        ''' its full path with a trailing separator.
        ''' </summary>
        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            Dim lDir As String = ResolveFilename("trace/" & Path.GetFileName(iName) & "_" & NewId()) & "/"
            CreatePathFull(lDir)
            LastUniqueTraceDir = lDir
            Return lDir
        End Function

        Public Shared Function GetTraceKey(ByVal iRoot As String, ByVal iExtension As String) As String
            Return iRoot & "trace" & iExtension
        End Function

        Private Shared Function NewId() As String
            Return Guid.NewGuid().ToString("N")
        End Function

    End Class

End Namespace
