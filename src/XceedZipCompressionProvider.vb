' Implements the ZIP backend of CompressionProvider with the Xceed Zip library, working through
' its DiskFolder, DiskFile, ZipArchive and ZippedFile objects. Compression copies the matching
' folder files into the archive and then writes the text entries, all within one batch update.
' Decompression and single-file extraction are direct copies between the archive and disk. Include
' and exclude masks are combined into a single Xceed filter, and copy errors are translated into
' the provider's ItemException so a handler can choose Ignore or Abort.
Imports NLog
Imports Xceed.FileSystem
Imports Xceed.Zip

Friend Class XceedZipCompressionProvider : Inherits CompressionProvider

    Public Sub New()
        ' Sets the library-wide license key before any archive object is created by this provider.
        Xceed.Zip.Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"
    End Sub


    Public Overrides ReadOnly Property ArchiveExtension As String
        Get
            Return GetDesiredArchiveExtensionFor(CompressionProviderImplementation.XceedZip)
        End Get
    End Property

    Protected Overrides Sub CompressFolderImpl(archiveFilePath As String, sourceFolderPath As String, includeSubdirectories As Boolean, includeFilemasks As String(), excludeFilemasks As String(), textContentFiles As TextContentFile(), compressionLevel As CompressionLevel)
        Dim sourceFolder As New DiskFolder(sourceFolderPath)
        Dim archiveFile As New DiskFile(archiveFilePath)
        Dim archiveFolder As New ZipArchive(archiveFile) With
        {
            .DefaultCompressionLevel = GetXceedCompressionLevel(compressionLevel)
        }

        Dim copyEvents As New Xceed.FileSystem.FileSystemEvents
        AddHandler copyEvents.ItemException, AddressOf XceedFilesystemItemExceptionHandler
        ' Groups the folder copy and the text writes below into one batch update of the archive,
        ' which ends when the block is left.
        Using New AutoBatchUpdate(archiveFolder)
            ' The True after includeSubdirectories lets copied files replace existing archive
            ' entries. The errors go through copyEvents to XceedFilesystemItemExceptionHandler.
            sourceFolder.CopyFilesTo(copyEvents, Nothing, archiveFolder, includeSubdirectories,
                                     True, BuildXceedFilters(includeFilemasks, excludeFilemasks))

            'Write memory based context files
            For Each contentFile As TextContentFile In textContentFiles
                ' Text entries are written after the folder copy, so one with the same path as a
                ' copied file replaces its content, just as text entries take precedence in the 7z
                ' source.
                Dim zippedFileInArchive As ZippedFile = archiveFolder.GetFile(contentFile.FilePathWithinArchive)
                If Not zippedFileInArchive.Exists Then
                    zippedFileInArchive.Create()
                End If
                ' Encoded with Windows code page 1252, the same as in the 7z provider, so both
                ' formats store identical bytes for a text entry.
                Dim data As Byte() = Text.Encoding.GetEncoding(1252).GetBytes(contentFile.Text)
                Using st As IO.Stream = zippedFileInArchive.OpenWrite(True)
                    st.Write(data, 0, data.Length)
                End Using

            Next
        End Using

    End Sub

    Protected Overrides Sub DecompressImpl(archiveFilePath As String, destinationFolderPath As String, replaceExistingFiles As Boolean, includeFilemasks As String(), excludeFilemasks As String())
        Dim destinationFolder As New DiskFolder(destinationFolderPath)
        Dim archiveFile As New DiskFile(archiveFilePath)
        Dim archiveFolder As New ZipArchive(archiveFile)
        ' The True copies subfolders. replaceExistingFiles decides whether files already on disk
        ' are replaced.
        archiveFolder.CopyFilesTo(destinationFolder, True, replaceExistingFiles, BuildXceedFilters(includeFilemasks, excludeFilemasks))
    End Sub

    Protected Overrides Sub ExtractFileImpl(archiveFilePath As String, filePathInArchive As String, destinationFilePath As String)
        Dim archiveFile As New DiskFile(archiveFilePath)
        Dim sourceFile As New ZippedFile(archiveFile, filePathInArchive)
        Dim destinationFile As New DiskFile(destinationFilePath)
        ' False asks the copy not to replace an existing destination file.
        sourceFile.CopyTo(destinationFile, False)
    End Sub


    ''' <summary>
    ''' Joins the masks of each list with "|" into one NameFilter and negates the exclude filter.
    ''' When both exist they are ANDed: include {"*.txt","*.log"} with exclude {"tmp*"} gives
    ''' NameFilter("*.txt|*.log") AND NOT NameFilter("tmp*"). Two empty lists return an empty array,
    ''' which applies no filter.
    ''' </summary>
    Private Function BuildXceedFilters(includeFilemasks As String(), excludeFilemasks As String()) As Filter()
        Dim includeFilter As Filter = Nothing
        Dim excludeFilter As Filter = Nothing

        'includeFilter
        If includeFilemasks.Length > 0 Then
            includeFilter = New NameFilter(String.Join("|", includeFilemasks))
        End If

        'excludeFilemasks
        If excludeFilemasks.Length > 0 Then
            excludeFilter = New NameFilter(String.Join("|", excludeFilemasks))
            excludeFilter = New NotFilter(excludeFilter)
        End If

        'Connect include- and excludeFilter
        Dim resultFilter As Filter = Nothing
        If includeFilter IsNot Nothing AndAlso excludeFilter IsNot Nothing Then
            resultFilter = New AndFilter(includeFilter, excludeFilter)
        ElseIf includeFilter IsNot Nothing Then
            resultFilter = includeFilter
        ElseIf excludeFilter IsNot Nothing Then
            resultFilter = excludeFilter
        End If

        If resultFilter IsNot Nothing Then
            Return {resultFilter}
        Else
            Return {}
        End If
    End Function

    ''' <summary>
    ''' Normal, and any value not listed, maps to the library's Normal level.
    ''' </summary>
    Private Function GetXceedCompressionLevel(level As CompressionLevel) As Xceed.Compression.CompressionLevel
        Select Case level
            Case CompressionLevel.None
                Return Xceed.Compression.CompressionLevel.NoCompression
            Case CompressionLevel.Lowest
                Return Xceed.Compression.CompressionLevel.Lowest
            Case CompressionLevel.Highest
                Return Xceed.Compression.CompressionLevel.Highest
            Case Else
                Return Xceed.Compression.CompressionLevel.Normal
        End Select
    End Function

    ''' <summary>
    ''' Wraps the library's error in the provider's event args with Abort preset. Only an explicit
    ''' Ignore from the handler skips the item; every other outcome aborts the copy.
    ''' </summary>
    Private Sub XceedFilesystemItemExceptionHandler(sender As Object, e As Xceed.FileSystem.ItemExceptionEventArgs)
        Dim ea As New ItemExceptionEventArgs With {.Action = ItemExceptionAction.Abort,
                                                   .Exception = e.Exception,
                                                   .ItemFullName = e.CurrentItem.FullName
                                                   }
        MyBase.OnItemException(ea)
        Select Case ea.Action
            Case ItemExceptionAction.Ignore
                e.Action = Xceed.FileSystem.ItemExceptionAction.Ignore
            Case Else
                e.Action = Xceed.FileSystem.ItemExceptionAction.Abort
        End Select
    End Sub

End Class
