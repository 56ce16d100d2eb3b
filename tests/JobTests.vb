''' <summary>
''' The jobs of both engines, called as a caller would. The XceedZip engine is refused by its
''' licence check, so its jobs are tried behind it, on an engine whose constructor never ran.
''' </summary>
Public Class JobTests : Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test and calls Dispose after it. Every test therefore
    ''' gets its own empty root, and everything written there, archives included, is deleted
    ''' afterwards.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateTempSubdirectory().FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Private Shared Function Engine(implementation As CompressionProviderImplementation) As CompressionProvider
        If implementation = CompressionProviderImplementation.XceedZip Then
            ' GetUninitializedObject runs no constructor and no field initializer, so every
            ' instance field of this engine starts at its default value. Each call gives a
            ' separate such object.
            Return Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(GetType(XceedZipCompressionProvider))
        End If
        Return CompressionProvider.Create(implementation)
    End Function

    ''' <summary>
    ''' Makes root/name holding the given files and creates any folders a path such as "sub/d.txt"
    ''' needs. With no files it gives an empty folder; a name already used gets more files in the
    ''' same folder.
    ''' </summary>
    Private Function MakeFolder(name As String, ParamArray files As (Path As String, Text As String)()) As String
        Dim folder As String = Path.Combine(root, name)
        Directory.CreateDirectory(folder)
        For Each file In files
            Dim filePath As String = Path.Combine(folder, file.Path)
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            IO.File.WriteAllText(filePath, file.Text)
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Every file below folder by its relative path, read as Latin-1 (code page 1252's
    ''' letters, é included, have the same bytes there).
    ''' </summary>
    Private Shared Function ReadFolder(folder As String) As Dictionary(Of String, String)
        ' Keys come from GetRelativePath and use this system's separator, so the expected keys
        ' written with "/" match only where "/" is that separator.
        Return Directory.GetFiles(folder, "*", SearchOption.AllDirectories).
            ToDictionary(Function(file) Path.GetRelativePath(folder, file), Function(file) IO.File.ReadAllText(file, Text.Encoding.Latin1))
    End Function

    ''' <summary>
    ''' Returns 7zz's standard output only. The exit code and standard error are not checked, so a
    ''' failing command shows up as text missing from the result.
    ''' </summary>
    Private Shared Function Run7zz(ParamArray arguments As String()) As String
        Dim startInfo As New ProcessStartInfo("7zz", arguments) With {.RedirectStandardOutput = True}
        Using sevenZip As Process = Process.Start(startInfo)
            Return sevenZip.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StartingAnEngineGivesSevenZipAndRefusesXceedZipByItsLicence()
        Assert.Equal(".7z", CompressionProvider.Create(CompressionProviderImplementation.SevenZip).ArchiveExtension)
        ' Creating the SevenZip engine just above must leave this library file in zipDLLNativ_DP;
        ' the test recognises it by its opening text.
        Dim nativeLibrary As String = Path.Combine(SevenZipCompressionProviderConfig.zipDLLNativ_DP, "JfCompression-7z_x64.dll")
        Assert.StartsWith("Stand-in for the native 7z DLL", File.ReadAllText(nativeLibrary))

        ' Create passes on the constructor's LicenseException unchanged. ArchiveExtension still
        ' answers ".zip" on an object whose constructor never ran.
        Dim refusal = Assert.Throws(Of ComponentModel.LicenseException)(Function() CompressionProvider.Create(CompressionProviderImplementation.XceedZip))
        Assert.Contains("licence refused", refusal.Message)
        Assert.Equal(".zip", Engine(CompressionProviderImplementation.XceedZip).ArchiveExtension)
    End Sub

    <Theory>
    <InlineData(CompressionProviderImplementation.SevenZip, True)>
    <InlineData(CompressionProviderImplementation.SevenZip, False)>
    <InlineData(CompressionProviderImplementation.XceedZip, True)>
    <InlineData(CompressionProviderImplementation.XceedZip, False)>
    Public Sub CompressFolderPacksTheFilesPassingTheMasksAndTheTextFiles(implementation As CompressionProviderImplementation, includeSubdirectories As Boolean)
        Dim compression As CompressionProvider = Engine(implementation)
        ' With the masks *.txt and skip*, a.txt and B.TXT pass (case is ignored), c.log fails the
        ' include mask and skip.txt hits the exclude mask. sub/d.txt counts only when
        ' subdirectories are included.
        Dim source As String = MakeFolder("source", ("a.txt", "A"), ("B.TXT", "B"), ("c.log", "C"), ("skip.txt", "S"), ("sub/d.txt", "D"))
        Dim archive As String = Path.Combine(root, "archive" & compression.ArchiveExtension)
        ' A text file at the path of a packed file replaces its content.
        compression.CompressFolder(archive, source, includeSubdirectories, {"*.txt"}, {"skip*"},
                                   {New TextContentFile("a.txt", "café"), New TextContentFile("notes/readme.txt", "é")}, CompressionLevel.Lowest)

        ' notes/readme.txt has no source file but is expected in every case, even without
        ' subdirectories, since text content files are added on their own. Both texts hold é,
        ' which is written as code page 1252 and read back as Latin-1.
        compression.Decompress(archive, Path.Combine(root, "out"), False, {}, {})
        Dim expected As New Dictionary(Of String, String) From {{"a.txt", "café"}, {"B.TXT", "B"}, {"notes/readme.txt", "é"}}
        If includeSubdirectories Then expected.Add("sub/d.txt", "D")
        Assert.Equal(expected, ReadFolder(Path.Combine(root, "out")))
        ' 7zz also lists zip archives, so one listing shows the method each engine used: PPMD for
        ' 7z and Deflate for zip.
        Assert.Contains(If(implementation = CompressionProviderImplementation.SevenZip, "Method = PPMD", "Method = Deflate"), Run7zz("l", "-slt", archive))
    End Sub

    <Theory>
    <InlineData(CompressionProviderImplementation.SevenZip)>
    <InlineData(CompressionProviderImplementation.XceedZip)>
    Public Sub DecompressReplacesAnExistingFileOnlyWhenAsked(implementation As CompressionProviderImplementation)
        Dim compression As CompressionProvider = Engine(implementation)
        Dim archive As String = Path.Combine(root, "archive" & compression.ArchiveExtension)
        compression.CompressFolder(archive, MakeFolder("source", ("a.txt", "new"), ("b.log", "B")), True, {}, {}, {}, CompressionLevel.Normal)
        ' The target already holds a.txt containing "old". b.log is never extracted because the
        ' include mask is *.txt, so the folder holds only a.txt after each job.
        Dim target As String = MakeFolder("target", ("a.txt", "old"))

        compression.Decompress(archive, target, False, {"*.txt"}, {})
        Assert.Equal(New Dictionary(Of String, String) From {{"a.txt", "old"}}, ReadFolder(target))
        ' This is the same job with replaceExistingFiles True; only now does the archive's "new"
        ' replace "old".
        compression.Decompress(archive, target, True, {"*.txt"}, {})
        Assert.Equal(New Dictionary(Of String, String) From {{"a.txt", "new"}}, ReadFolder(target))
    End Sub

    <Fact>
    Public Sub SevenZipDecompressSkipsEntriesOutsideTheFolder()
        File.WriteAllText(Path.Combine(root, "outside.txt"), "O")
        Dim archive As String = Path.Combine(root, "archive.7z")
        ' -spf keeps the "../" in the stored path, so the archive gets an entry pointing above any
        ' folder it is extracted into.
        Dim startInfo As New ProcessStartInfo("7zz", {"a", "-spf", archive, "../outside.txt"}) With {.WorkingDirectory = MakeFolder("source")}
        Process.Start(startInfo).WaitForExit()
        ' With the original file gone, any outside.txt found below root afterwards can only have
        ' come from Decompress.
        File.Delete(Path.Combine(root, "outside.txt"))

        Engine(CompressionProviderImplementation.SevenZip).Decompress(archive, Path.Combine(root, "out"), True, {}, {})
        Assert.Empty(Directory.GetFiles(root, "outside.txt", SearchOption.AllDirectories))
    End Sub

    <Theory>
    <InlineData(CompressionProviderImplementation.SevenZip)>
    <InlineData(CompressionProviderImplementation.XceedZip)>
    Public Sub ExtractFileWritesOneEntryAndNeverOverwrites(implementation As CompressionProviderImplementation)
        Dim compression As CompressionProvider = Engine(implementation)
        Dim archive As String = Path.Combine(root, "archive" & compression.ArchiveExtension)
        compression.CompressFolder(archive, MakeFolder("source", ("a.txt", "A"), ("sub/c.txt", "C")), True, {}, {}, {}, CompressionLevel.Normal)

        ' Entry names use "/" here and may begin with one, as "/a.txt" shows.
        compression.ExtractFile(archive, "sub/c.txt", Path.Combine(root, "c.txt"))
        compression.ExtractFile(archive, "/a.txt", Path.Combine(root, "a.txt"))
        Assert.Equal("C", File.ReadAllText(Path.Combine(root, "c.txt")))
        Assert.Equal("A", File.ReadAllText(Path.Combine(root, "a.txt")))
        ' c.txt now exists, so extracting over it must throw an IOException or a subclass and
        ' leave the "C" from the first extraction in place.
        Assert.ThrowsAny(Of IOException)(Sub() compression.ExtractFile(archive, "a.txt", Path.Combine(root, "c.txt")))
        Assert.Equal("C", File.ReadAllText(Path.Combine(root, "c.txt")))
    End Sub

    <Theory>
    <InlineData(CompressionProviderImplementation.SevenZip)>
    <InlineData(CompressionProviderImplementation.XceedZip)>
    Public Sub AnUnreadableItemIsLeftOutOnIgnoreAndStopsCompressingOnAbort(implementation As CompressionProviderImplementation)
        Dim source As String = MakeFolder("source", ("a.txt", "A"))
        ' A symbolic link to a missing target is listed like a file but cannot be opened, which
        ' makes it the unreadable item.
        File.CreateSymbolicLink(Path.Combine(source, "broken.txt"), Path.Combine(root, "missing"))
        Dim compression As CompressionProvider = Engine(implementation)
        Dim archive As String = Path.Combine(root, "archive" & compression.ArchiveExtension)
        Dim failed As New List(Of String)
        AddHandler compression.ItemException, Sub(sender As Object, e As ItemExceptionEventArgs)
                                                  failed.Add(e.ItemFullName)
                                                  Assert.IsAssignableFrom(Of IOException)(e.Exception)
                                                  e.Action = ItemExceptionAction.Ignore
                                              End Sub

        compression.CompressFolder(archive, source, True, {}, {}, {}, CompressionLevel.Normal)
        ' Exactly one item fails, the link, and with Ignore the archive still holds a.txt alone.
        Assert.EndsWith("broken.txt", Assert.Single(failed))
        compression.Decompress(archive, Path.Combine(root, "out"), False, {}, {})
        Assert.Equal(New Dictionary(Of String, String) From {{"a.txt", "A"}}, ReadFolder(Path.Combine(root, "out")))

        ' With no handler Abort stands: SevenZip returns having packed nothing, XceedZip throws.
        Dim aborted As String = Path.Combine(root, "aborted" & compression.ArchiveExtension)
        ' Engine gives a fresh object here, so the handler added above is not attached and the
        ' preset Abort stays in effect.
        Dim compressWithoutHandler As Action = Sub() Engine(implementation).CompressFolder(aborted, source, True, {}, {}, {}, CompressionLevel.Normal)
        If implementation = CompressionProviderImplementation.XceedZip Then
            Assert.ThrowsAny(Of IOException)(compressWithoutHandler)
        Else
            compressWithoutHandler()
            ' FileInfo.Length throws when the file is missing, so this also asserts that the
            ' aborted archive file was created, empty.
            Assert.Equal(0, New FileInfo(aborted).Length)
        End If
    End Sub
End Class
