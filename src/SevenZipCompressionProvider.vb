' Implements the 7z backend of CompressionProvider on top of SevenZipSharp, whose managed assembly
' and native 7z library are unpacked from embedded resources when needed. The constructor installs
' an assembly resolver only while the native library is set up, and that setup is skipped once it
' has succeeded. Compression takes files and text entries as open streams from a
' SevenZipCompressionSource and writes them with a PPMd compressor, forwarding the source's item
' errors to the base class. Decompression filters entries by mask, skips entries that would land
' outside the destination, and deletes or keeps existing files before extracting.
Imports System.IO
Imports System.Reflection
Imports NLog
Imports System.Text

Friend Class SevenZipCompressionProvider : Inherits CompressionProvider

    ''' <summary>
    ''' Shared by all instances and set only after SetLibraryPath returns, so a failed setup is
    ''' retried by the next construction.
    ''' </summary>
    Private Shared sevenZipNativelibraryInitialized As Boolean = False
    Public Sub New()
        ' InitializeSevenZipNativeLibrary is the first code here to touch SevenZip types, so the
        ' runtime may need to resolve SevenZipSharp while it runs. The handler serves that request
        ' from the embedded copy; once loaded, the assembly stays in the domain for later calls.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolveHandler
        Try
            InitializeSevenZipNativeLibrary()
        Finally
            ' Removed even when setup throws, so the handler never outlives one construction and
            ' cannot answer unrelated resolve requests later.
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolveHandler
        End Try
    End Sub

    Public Overrides ReadOnly Property ArchiveExtension As String
        Get
            Return GetDesiredArchiveExtensionFor(CompressionProviderImplementation.SevenZip)
        End Get
    End Property


    Protected Overrides Sub CompressFolderImpl(archiveFilePath As String, sourceFolderPath As String, includeSubdirectories As Boolean, includeFilemasks As String(), excludeFilemasks As String(), textContentFiles As TextContentFile(), compressionLevel As CompressionLevel)
        Log.Trace("Instancing new SevenZip.SevenZipCompressor()")
        ' Create mode writes a new archive rather than appending. The level is mapped by
        ' GetSevenZipCompressionLevel, and the PPMd memory size is set separately below.
        Dim compressor As New SevenZip.SevenZipCompressor With
        {
            .ArchiveFormat = SevenZip.OutArchiveFormat.SevenZip,
            .CompressionMethod = SevenZip.CompressionMethod.Ppmd,
            .CompressionLevel = GetSevenZipCompressionLevel(compressionLevel),
            .CompressionMode = SevenZip.CompressionMode.Create
        }

        Log.Trace("Setup compression level")
        ' Only Lowest and Highest set the PPMd "mem" parameter (16m and 128m). None and Normal
        ' keep the library's default memory size.
        Select Case compressionLevel
            Case CompressionLevel.Lowest
                compressor.CustomParameters.Add("mem", "16m")
            Case CompressionLevel.Highest
                compressor.CustomParameters.Add("mem", "128m")
        End Select

        Dim logBuilder As New Text.StringBuilder()
        Dim lastFileNameAndTime As Tuple(Of String, Date) = Nothing
        ' Always attached, and it keeps Cancel false so every file is compressed. The file name
        ' and start time are recorded only when tracing, because the finished handler below uses
        ' them only then.
        AddHandler compressor.FileCompressionStarted, Sub(s As Object, e As SevenZip.FileNameEventArgs)
                                                          e.Cancel = False
                                                          If Log.IsTraceEnabled Then
                                                              lastFileNameAndTime = New Tuple(Of String, Date)(e.FileName, Date.Now)
                                                          End If
                                                      End Sub
        If Log.IsTraceEnabled Then
            ' Pairs with the last started file to log per-file durations. For example, a file
            ' started at 10:00:00.000 and finished at 10:00:00.250 gives "250ms to Compress name".
            AddHandler compressor.FileCompressionFinished, Sub(s As Object, e As EventArgs)
                                                               If lastFileNameAndTime IsNot Nothing Then
                                                                   logBuilder.AppendFormat("{0}ms to Compress {1}", Date.Now.Subtract(lastFileNameAndTime.Item2).TotalMilliseconds, lastFileNameAndTime.Item1).AppendLine()
                                                               End If
                                                           End Sub
        End If

        Log.Trace("Creating new archive FileStream(""{0}"")", archiveFilePath)
        ' FileMode.Create truncates an existing archive at this path, so each call starts from an
        ' empty file.
        Using archiveStream As New FileStream(archiveFilePath, FileMode.Create, FileAccess.Write)

            Log.Trace("Creating new SevenZipCompressionSource({0})", sourceFolderPath)
            Using source As New SevenZipCompressionSource(sourceFolderPath, includeSubdirectories, includeFilemasks, excludeFilemasks, textContentFiles)
                ' Passes the same args object on, so the Action left on it after the base class
                ' handles it is what the source reads back to choose between skipping and
                ' aborting.
                AddHandler source.ItemException, Sub(s As Object, e As ItemExceptionEventArgs)
                                                     MyBase.OnItemException(e)
                                                 End Sub

                Try
                    Log.Trace("Get StreamDictionary from CompressionSource")
                    ' The first read builds the dictionary and opens every stream. An Abort
                    ' decision surfaces here as AbortException before anything is compressed.
                    Dim streamDictionary As Dictionary(Of String, Stream) = source.StreamDictionary

                    Log.Trace("Compressing data from StreamDictionary into ArchiveStream")
                    compressor.CompressStreamDictionary(streamDictionary, archiveStream)
                    If Log.IsTraceEnabled Then
                        Log.Trace("Compression completed. DetailLog of compressed items:" & vbCrLf & "{0}", logBuilder)
                    End If

                Catch ex As AbortException
                    ' An abort is only logged and the method returns normally. Any other failure
                    ' is wrapped below, keeping the original as InnerException.
                    Log.Debug("Compression aborted.")

                Catch ex As Exception
                    Log.Warn("Compression failed: {0}", ex.Message)
                    Throw New Exception(String.Format("Compression failed: {0}", ex.Message), ex)

                End Try
            End Using
        End Using
    End Sub

    Protected Overrides Sub DecompressImpl(archiveFilePath As String, destinationFolderPath As String, replaceExistingFiles As Boolean, includeFilemasks As String(), excludeFilemasks As String())
        ' Entries are first filtered and checked, then extracted in a single ExtractFiles call
        ' with the surviving names.
        Using extractor As New SevenZip.SevenZipExtractor(archiveFilePath)

            'Find out all files to be extracted
            Dim filesToExtract As New List(Of String)
            For Each fileName As String In extractor.ArchiveFileNames
                If FileMatchesFilter(fileName, includeFilemasks, excludeFilemasks) Then
                    Dim absoluteFilePath As String = Path.Combine(destinationFolderPath, fileName)
                    ' Rejects entries such as "..\x.txt" that would resolve outside the
                    ' destination after Path.Combine; see IsPathInsideFolder.
                    If Not IsPathInsideFolder(destinationFolderPath, absoluteFilePath) Then
                        Log.Warn("Skipping archive entry outside of destination folder: {0}", fileName)
                        Continue For
                    End If
                    ' With replaceExistingFiles the old file is deleted before extraction. Without
                    ' it, the entry is left out and the file on disk is kept.
                    If File.Exists(absoluteFilePath) Then
                        If replaceExistingFiles Then
                            File.Delete(absoluteFilePath)
                        Else
                            Continue For
                        End If
                    End If

                    filesToExtract.Add(fileName)
                End If
            Next

            'Extract files
            AddHandler extractor.FileExists, Sub(s As Object, e As SevenZip.FileOverwriteEventArgs)
                                                 ' Keeps the overwrite event from cancelling. Files
                                                 ' that must not be replaced were already removed
                                                 ' from the list above.
                                                 e.Cancel = False
                                             End Sub
            extractor.ExtractFiles(destinationFolderPath, filesToExtract.ToArray())
        End Using
    End Sub

    Protected Overrides Sub ExtractFileImpl(archiveFilePath As String, filePathInArchive As String, destinationFilePath As String)
        Using extractor As New SevenZip.SevenZipExtractor(archiveFilePath)
            Using destinationFileStream = New FileStream(destinationFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                ' Archive names are stored without a leading separator (see GetFilesToCompress),
                ' so "\dir\a.txt" is looked up as "dir\a.txt". CreateNew above makes extraction
                ' fail if the destination file already exists.
                filePathInArchive = filePathInArchive.TrimStart(Path.DirectorySeparatorChar)
                extractor.ExtractFile(filePathInArchive, destinationFileStream)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Normalizes both paths and compares them as prefixes, ignoring case. For example, folder
    ''' "C:\out" becomes "C:\out\", and "C:\out\..\x.txt" resolves to "C:\x.txt", which does not
    ''' start with it. The trailing separator keeps "C:\outside\a" from matching "C:\out". An empty
    ''' folder path means the current directory.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(folderPath As String, filePath As String) As Boolean
        Dim baseFullPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(folderPath), ".", folderPath))
        If Not baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFullPath &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(filePath)
        Return fullPath.StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetSevenZipCompressionLevel(level As CompressionLevel?) As SevenZip.CompressionLevel
        ' A missing level (Nothing) is treated as Highest. Normal, and any value not listed, maps
        ' to SevenZip Normal.
        Select Case If(level, CompressionLevel.Highest)
            Case CompressionLevel.None
                Return SevenZip.CompressionLevel.None
            Case CompressionLevel.Lowest
                Return SevenZip.CompressionLevel.Fast
            Case CompressionLevel.Highest
                Return SevenZip.CompressionLevel.Ultra
            Case Else
                Return SevenZip.CompressionLevel.Normal
        End Select
    End Function


    ''' <summary>
    ''' Picks the native DLL for the process bitness. A copy next to this assembly is preferred;
    ''' otherwise the embedded one is written to the configured folder. The chosen path is then
    ''' passed to SevenZipSharp.
    ''' </summary>
    Private Shared Sub InitializeSevenZipNativeLibrary()
        If sevenZipNativelibraryInitialized = True Then
            Log.Trace("Native 7zip library was initialized before.")
            Exit Sub
        End If

        ' A pointer size of 8 bytes means a 64-bit process, which needs the x64 DLL.
        Dim is64Bit As Boolean = IntPtr.Size = 8
        Dim nativeLibraryFileName As String = If(is64Bit, "7z_x64.dll", "7z_x86.dll")

        'Check whether locally native dll exists
        Dim nativeLibraryPath As String = Nothing
        Try
            ' Failures while probing, such as a Location the path APIs reject, are logged and fall
            ' through to resource extraction instead of aborting.
            Dim localSevenZipDllPath As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), nativeLibraryFileName)
            If File.Exists(localSevenZipDllPath) Then
                Log.Trace("Using local native DLL file at {0}", localSevenZipDllPath)
                nativeLibraryPath = localSevenZipDllPath
            Else
                Log.Trace("Local native DLL file not found at {0}", localSevenZipDllPath)
            End If
        Catch ex As Exception
            Log.Warn("Error looking for native DLL file: {0}", ex.Message)
        End Try

        'Extract native dll from resources
        If nativeLibraryPath Is Nothing Then
            ' The "JfCompression-" prefix distinguishes the extracted copy in the shared folder
            ' from a plain 7z DLL.
            nativeLibraryPath = Path.Combine(SevenZipCompressionProviderConfig.zipDLLNativ_DP, "JfCompression-" & nativeLibraryFileName)
            Log.Debug("Initializing native 7zip library. (is64Bit:{0}, path:{1})", is64Bit, nativeLibraryPath)

            'Delete native dll if already existing
            Try
                ' Deleting first refreshes a stale copy from the resources. If the file is locked,
                ' for example loaded by another process, the delete fails and the existing file is
                ' used as it is.
                If File.Exists(nativeLibraryPath) Then
                    Log.Trace("Deleting previously existing DLL...")
                    File.Delete(nativeLibraryPath)
                    Log.Trace("{0} deleted successfull.", nativeLibraryPath)
                End If
            Catch ex As Exception
                Log.Debug("Cannnot delete {0} (using existing one): {1}", nativeLibraryPath, ex.Message)
            End Try

            ' Extracts only when the file is missing, that is after a successful delete or on
            ' first use. An extraction failure is fatal and is rethrown with the cause attached.
            If Not File.Exists(nativeLibraryPath) Then
                'Extract dll from resources
                Try
                    Log.Trace("Creating DLL file from resource data: {0}", nativeLibraryPath)
                    SaveResource(nativeLibraryPath, nativeLibraryFileName)
                    Log.Trace("DLL saved from resource.")
                Catch ex As Exception
                    Log.Debug("7zip native dll cannot be extracted from resource: {0}", ex.Message)
                    Throw New Exception("7zip native dll cannot be extracted from resource: " & ex.Message, ex)
                End Try
            End If
        End If

        'Initialize native library
        Log.Trace("Calling SetLibraryPath(""{0}"")", nativeLibraryPath)
        ' The flag below is set only after this call returns, so a failing SetLibraryPath leaves
        ' setup to be retried.
        SevenZip.SevenZipBase.SetLibraryPath(nativeLibraryPath)
        Log.Trace("Initializing 7zip library completed.")
        sevenZipNativelibraryInitialized = True
    End Sub

    Private Shared Function AssemblyResolveHandler(sender As Object, args As ResolveEventArgs) As Assembly
        ' Matches any requested name containing "SevenZipSharp", whatever its version or culture.
        ' Every other request gets Nothing, so the runtime continues with its normal failure or
        ' other handlers.
        If args.Name.Contains("SevenZipSharp") Then

            ' Uses the same refresh-or-reuse scheme as the native DLL: delete an existing copy if
            ' possible, extract only when it is missing, then load from that path.
            Dim SevenZipDllPath = Path.Combine(SevenZipCompressionProviderConfig.zipDLLNativ_DP, "SevenZipSharp.dll")
            Log.Debug("Loading .NET SevenZip library({0})", SevenZipDllPath)

            'Delete DLL if exists
            If File.Exists(SevenZipDllPath) Then
                Try
                    Log.Trace("Deleting previously existing DLL...")
                    File.Delete(SevenZipDllPath)
                    Log.Trace("{0} deleted successfull.", SevenZipDllPath)
                Catch ex As Exception
                    Log.Debug("Cannnot delete {0} (using existing one): {1}", SevenZipDllPath, ex.Message)
                End Try
            End If

            'Extract DLL from resources
            If Not File.Exists(SevenZipDllPath) Then
                Try
                    Log.Trace("Creating DLL file from resource data: {0}", SevenZipDllPath)
                    SaveResource(SevenZipDllPath, "SevenZipSharp.dll")
                    Log.Trace("DLL saved from resource.")
                Catch ex As Exception
                    Log.Debug("SevenZipSharp DLL cannot be extracted from resource: {0}", ex.Message)
                    Throw New Exception("SevenZipSharp DLL cannot be extracted from resource: " & ex.Message, ex)
                End Try
            End If

            'Return assembly
            Log.Trace("Loading .NET assembly ""{0}""", SevenZipDllPath)
            ' LoadFrom loads the file just written or kept. The runtime then binds the pending
            ' reference to this assembly.
            Dim loadedAssembly As Assembly = Assembly.LoadFrom(SevenZipDllPath)
            Log.Trace("Returning loaded assembly.")
            Return loadedAssembly
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Copies the embedded resource "&lt;namespace&gt;.&lt;resourceName&gt;", e.g.
    ''' VALSALOR.Tools.Compression.7z_x86.dll, byte by byte to filePath, overwriting any existing
    ''' file.
    ''' </summary>
    Private Shared Sub SaveResource(filePath As String, ByVal resourceName As String)
        Dim executingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNamespace As String = GetType(SevenZipCompressionProvider).Namespace
        Using resourceStream As IO.Stream = executingAssembly.GetManifestResourceStream(resourceNamespace & "." & resourceName)

            Using fileStream As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                ' ReadByte returns -1 only at the end of the resource, so the loop copies every
                ' byte and stops there.
                While True
                    Dim b As Integer = resourceStream.ReadByte
                    If b = -1 Then
                        Exit While
                    End If
                    fileStream.WriteByte(CByte(b))
                End While
                fileStream.Close()
            End Using
        End Using
    End Sub

End Class
