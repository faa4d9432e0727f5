' Contract for fetching the resource at a path, either as raw bytes or as text.
Namespace xCore.xCDN
    Public Interface ICdnClient
        Function DownloadBytes(Path As String) As Byte()
        Function DownloadString(Path As String) As String
    End Interface
End Namespace
