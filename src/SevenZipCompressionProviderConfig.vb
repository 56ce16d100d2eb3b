Public Class SevenZipCompressionProviderConfig
    ''' <summary>
    ''' Folder into which the 7z engine extracts its DLLs from resources.
    ''' </summary>
    Public Shared zipDLLNativ_DP As String = IO.Path.GetTempPath()
End Class
