' Stand-in for the ND client (NEWEBCLLib): a small working document store in the folder named by
' NDSTORE (default: ndstore under TEMP). Each upload is kept as a new version.
Namespace NEWEBCLLib
    Public Enum AsyncStatus
        ndCanceled = 1
    End Enum

    Public Class ndActiveDoc
        Private status As AsyncStatus = AsyncStatus.ndCanceled

        Private Shared ReadOnly Property StoreFolder As String
            Get
                Dim folder As String = Environ("NDSTORE")
                If folder = "" Then folder = Path.Combine(If(Environ("TEMP") = "", Path.GetTempPath(), Environ("TEMP")), "ndstore")
                Return Path.GetFullPath(folder)
            End Get
        End Property

        ''' <summary>VERALLOWED is "Y" for a file inside the store and "" otherwise.</summary>
        Public Function DocAttribute(ByVal FileName As String, ByVal AttrName As String) As Object
            Dim inStore As Boolean = File.Exists(FileName) AndAlso
                Path.GetFullPath(FileName).StartsWith(StoreFolder & Path.DirectorySeparatorChar)
            Return If(AttrName = "VERALLOWED" AndAlso inStore, "Y", "")
        End Function

        ''' <summary>Stores a copy of the file as its next version: name.vN.extension.</summary>
        Public Sub AppendVersion(ByVal FileName As String, ByVal Page As Integer, ByVal Title As String, ByVal Action As String)
            status = AsyncStatus.ndCanceled
            Try
                Directory.CreateDirectory(StoreFolder)
                Dim stem As String = Path.Combine(StoreFolder, Path.GetFileNameWithoutExtension(FileName))
                Dim version As Integer = 1
                While File.Exists(stem & ".v" & version & Path.GetExtension(FileName))
                    version += 1
                End While
                Dim target As String = stem & ".v" & version & Path.GetExtension(FileName)
                File.Copy(FileName, target)
                File.SetLastWriteTimeUtc(target, DateTime.UtcNow)
                status = 0
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Sub

        ''' <summary>
        ''' Copies the newest stored document whose extension is in the comma list (any when it is
        ''' empty) to basePath plus "." and its extension.
        ''' </summary>
        Public Sub SelectDoc(ByVal Page As Integer, ByVal Title As String, ByVal BasePath As String, ByVal Extensions As String)
            status = AsyncStatus.ndCanceled
            If Not Directory.Exists(StoreFolder) Then Exit Sub
            Dim allowed As String() = Split(LCase(Extensions), ",")
            Dim newest As FileInfo = Nothing
            For Each stored As FileInfo In New DirectoryInfo(StoreFolder).GetFiles()
                If (Extensions = "" OrElse Array.IndexOf(allowed, LCase(stored.Extension.TrimStart("."c))) >= 0) AndAlso
                    (newest Is Nothing OrElse stored.LastWriteTimeUtc > newest.LastWriteTimeUtc) Then newest = stored
            Next
            If newest Is Nothing Then Exit Sub
            newest.CopyTo(BasePath & newest.Extension, True)
            status = 0
        End Sub

        ''' <summary>The last request's status: 0 when it was done, ndCanceled otherwise.</summary>
        Public Function WaitForCompletion(ByVal Timeout As Integer) As AsyncStatus
            Return status
        End Function
    End Class
End Namespace
