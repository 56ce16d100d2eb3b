''' <summary>
''' Base of the archive engines; Create starts the engine chosen by a
''' CompressionProviderImplementation.
''' </summary>
Public MustInherit Class CompressionProvider

    Protected Shared Log As NLog.ILogger = NLog.LogManager.GetCurrentClassLogger()

    Shared Sub New()
        ' Both engines encode text content files as code page 1252, which .NET offers only once
        ' this provider is registered.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' A new engine; what its constructor throws reaches the caller unchanged.
    ''' </summary>
    Public Shared Function Create(implementation As CompressionProviderImplementation) As CompressionProvider
        If implementation = CompressionProviderImplementation.XceedZip Then
            Return New XceedZipCompressionProvider()
        End If
        Return New SevenZipCompressionProvider()
    End Function

    Public MustOverride ReadOnly Property ArchiveExtension As String

    Protected Shared Function GetDesiredArchiveExtensionFor(implementation As CompressionProviderImplementation) As String
        Return If(implementation = CompressionProviderImplementation.XceedZip, ".zip", ".7z")
    End Function

    ''' <summary>
    ''' Raised for a source item that cannot be read while compressing; Action is preset to
    ''' Abort.
    ''' </summary>
    Public Event ItemException(sender As Object, e As ItemExceptionEventArgs)

    Protected Sub OnItemException(e As ItemExceptionEventArgs)
        RaiseEvent ItemException(Me, e)
    End Sub

    Public Sub CompressFolder(archiveFilePath As String, sourceFolderPath As String, includeSubdirectories As Boolean, includeFilemasks As String(), excludeFilemasks As String(), textContentFiles As TextContentFile(), compressionLevel As CompressionLevel)
        CompressFolderImpl(archiveFilePath, sourceFolderPath, includeSubdirectories, includeFilemasks, excludeFilemasks, textContentFiles, compressionLevel)
    End Sub

    Public Sub Decompress(archiveFilePath As String, destinationFolderPath As String, replaceExistingFiles As Boolean, includeFilemasks As String(), excludeFilemasks As String())
        DecompressImpl(archiveFilePath, destinationFolderPath, replaceExistingFiles, includeFilemasks, excludeFilemasks)
    End Sub

    Public Sub ExtractFile(archiveFilePath As String, filePathInArchive As String, destinationFilePath As String)
        ExtractFileImpl(archiveFilePath, filePathInArchive, destinationFilePath)
    End Sub

    Protected MustOverride Sub CompressFolderImpl(archiveFilePath As String, sourceFolderPath As String, includeSubdirectories As Boolean, includeFilemasks As String(), excludeFilemasks As String(), textContentFiles As TextContentFile(), compressionLevel As CompressionLevel)

    Protected MustOverride Sub DecompressImpl(archiveFilePath As String, destinationFolderPath As String, replaceExistingFiles As Boolean, includeFilemasks As String(), excludeFilemasks As String())

    Protected MustOverride Sub ExtractFileImpl(archiveFilePath As String, filePathInArchive As String, destinationFilePath As String)

End Class
