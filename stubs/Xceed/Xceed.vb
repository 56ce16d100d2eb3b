' Stand-in for Xceed Zip for .NET, which no registry here serves: only the members
' XceedZipCompressionProvider calls. The archive work is handed to System.IO.Compression
' (ZipArchive, DEFLATE). Its licence check cannot validate a key, so it refuses every key.

Namespace FileSystem

    Public MustInherit Class AbstractFile
        Public MustOverride ReadOnly Property FullName As String
        Public MustOverride ReadOnly Property Exists As Boolean
        Friend MustOverride Function OpenRead() As Stream
        ''' <summary>
        ''' Without overwrite, an existing file makes it throw.
        ''' </summary>
        Public MustOverride Function OpenWrite(overwrite As Boolean) As Stream

        Public Sub CopyTo(destinationFile As AbstractFile, replaceExistingFile As Boolean)
            Using source As Stream = OpenRead(), destination As Stream = destinationFile.OpenWrite(replaceExistingFile)
                source.CopyTo(destination)
            End Using
        End Sub
    End Class

    Public MustInherit Class AbstractFolder
        ''' <summary>
        ''' Paths of the files below this folder, relative to it; those in subfolders only when
        ''' recursive.
        ''' </summary>
        Friend MustOverride Function GetFilePaths(recursive As Boolean) As IEnumerable(Of String)
        Public MustOverride Function GetFile(path As String) As AbstractFile

        Public Sub CopyFilesTo(destinationFolder As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Filter())
            CopyFilesTo(Nothing, Nothing, destinationFolder, recursive, replaceExistingFiles, filters)
        End Sub

        ''' <summary>
        ''' Copies the files that pass all filters, keeping their paths relative to this folder;
        ''' an existing destination file is kept unless replaceExistingFiles. A file that fails
        ''' raises events.ItemException: Ignore skips it, Abort (preset) throws its exception.
        ''' </summary>
        Public Sub CopyFilesTo(events As FileSystemEvents, userData As Object, destinationFolder As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Filter())
            For Each relativePath As String In GetFilePaths(recursive)
                Dim source As AbstractFile = GetFile(relativePath)
                Dim destination As AbstractFile = destinationFolder.GetFile(relativePath)
                If Not filters.All(Function(filter) filter.IsMatch(source)) OrElse
                   (destination.Exists AndAlso Not replaceExistingFiles) Then Continue For
                Try
                    source.CopyTo(destination, True)
                Catch ex As Exception When events IsNot Nothing
                    Dim e As New ItemExceptionEventArgs(source, ex)
                    events.OnItemException(Me, e)
                    If e.Action <> ItemExceptionAction.Ignore Then Throw
                End Try
            Next
        End Sub
    End Class

    Public Class DiskFile : Inherits AbstractFile
        Private ReadOnly filePath As String

        Public Sub New(path As String)
            filePath = path
        End Sub

        Public Overrides ReadOnly Property FullName As String
            Get
                Return Path.GetFullPath(filePath)
            End Get
        End Property

        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return File.Exists(filePath)
            End Get
        End Property

        Friend Overrides Function OpenRead() As Stream
            Return File.OpenRead(filePath)
        End Function

        Public Overrides Function OpenWrite(overwrite As Boolean) As Stream
            Directory.CreateDirectory(Path.GetDirectoryName(FullName))
            Return New FileStream(filePath, If(overwrite, FileMode.Create, FileMode.CreateNew))
        End Function
    End Class

    Public Class DiskFolder : Inherits AbstractFolder
        Private ReadOnly folderPath As String

        Public Sub New(path As String)
            folderPath = path
        End Sub

        Friend Overrides Function GetFilePaths(recursive As Boolean) As IEnumerable(Of String)
            Return Directory.GetFiles(folderPath, "*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).
                Select(Function(filePath) Path.GetRelativePath(folderPath, filePath))
        End Function

        Public Overrides Function GetFile(path As String) As AbstractFile
            Return New DiskFile(IO.Path.Combine(folderPath, path))
        End Function
    End Class

    Public MustInherit Class Filter
        Friend MustOverride Function IsMatch(item As AbstractFile) As Boolean
    End Class

    ''' <summary>
    ''' Masks joined by "|"; an item matches when its name matches one of them (* and ?),
    ''' ignoring case.
    ''' </summary>
    Public Class NameFilter : Inherits Filter
        Private ReadOnly masks As String()

        Public Sub New(masks As String)
            Me.masks = masks.Split("|"c)
        End Sub

        Friend Overrides Function IsMatch(item As AbstractFile) As Boolean
            Return masks.Any(Function(mask) Enumeration.FileSystemName.MatchesSimpleExpression(mask, Path.GetFileName(item.FullName)))
        End Function
    End Class

    Public Class NotFilter : Inherits Filter
        Private ReadOnly filter As Filter

        Public Sub New(filter As Filter)
            Me.filter = filter
        End Sub

        Friend Overrides Function IsMatch(item As AbstractFile) As Boolean
            Return Not filter.IsMatch(item)
        End Function
    End Class

    Public Class AndFilter : Inherits Filter
        Private ReadOnly filters As Filter()

        Public Sub New(ParamArray filters As Filter())
            Me.filters = filters
        End Sub

        Friend Overrides Function IsMatch(item As AbstractFile) As Boolean
            Return filters.All(Function(filter) filter.IsMatch(item))
        End Function
    End Class

    Public Enum ItemExceptionAction
        Abort
        Ignore
    End Enum

    Public Class ItemExceptionEventArgs : Inherits EventArgs
        Public ReadOnly Property CurrentItem As AbstractFile
        Public ReadOnly Property Exception As Exception
        Public Property Action As ItemExceptionAction = ItemExceptionAction.Abort

        Friend Sub New(currentItem As AbstractFile, exception As Exception)
            Me.CurrentItem = currentItem
            Me.Exception = exception
        End Sub
    End Class

    Public Class FileSystemEvents
        Public Event ItemException(sender As Object, e As ItemExceptionEventArgs)

        Friend Sub OnItemException(sender As Object, e As ItemExceptionEventArgs)
            RaiseEvent ItemException(sender, e)
        End Sub
    End Class

End Namespace

Namespace Compression

    ''' <summary>
    ''' The values are System.IO.Compression's levels, given to each new entry.
    ''' </summary>
    Public Enum CompressionLevel
        NoCompression = IO.Compression.CompressionLevel.NoCompression
        Lowest = IO.Compression.CompressionLevel.Fastest
        Normal = IO.Compression.CompressionLevel.Optimal
        Highest = IO.Compression.CompressionLevel.SmallestSize
    End Enum

End Namespace

Namespace Zip

    Public Class Licenser
        Public Shared WriteOnly Property LicenseKey As String
            Set(value As String)
                Throw New ComponentModel.LicenseException(GetType(Licenser), Nothing,
                    "Xceed Zip licence refused: this stand-in cannot validate a licence key and refuses every key.")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The archive as a folder. Reading outside an AutoBatchUpdate opens the archive file for
    ''' reading; writing needs an AutoBatchUpdate.
    ''' </summary>
    Public Class ZipArchive : Inherits FileSystem.AbstractFolder
        Friend ReadOnly ArchiveFile As FileSystem.AbstractFile
        Friend Batch As IO.Compression.ZipArchive
        Public Property DefaultCompressionLevel As Compression.CompressionLevel = Compression.CompressionLevel.Normal

        Public Sub New(archiveFile As FileSystem.AbstractFile)
            Me.ArchiveFile = archiveFile
        End Sub

        Friend Function Read(Of T)(reader As Func(Of IO.Compression.ZipArchive, T)) As T
            If Batch IsNot Nothing Then Return reader(Batch)
            Using archive As New IO.Compression.ZipArchive(ArchiveFile.OpenRead(), IO.Compression.ZipArchiveMode.Read)
                Return reader(archive)
            End Using
        End Function

        Friend Function CreateEntry(entryName As String) As IO.Compression.ZipArchiveEntry
            Return Batch.CreateEntry(entryName, CType(DefaultCompressionLevel, IO.Compression.CompressionLevel))
        End Function

        Friend Overrides Function GetFilePaths(recursive As Boolean) As IEnumerable(Of String)
            Return Read(Function(archive) archive.Entries.
                Where(Function(entry) entry.Name <> "" AndAlso (recursive OrElse Not entry.FullName.Contains("/"c))).
                Select(Function(entry) entry.FullName).ToList())
        End Function

        Public Overrides Function GetFile(path As String) As FileSystem.AbstractFile
            Return New ZippedFile(Me, path)
        End Function
    End Class

    ''' <summary>
    ''' A file in the archive; its path may use "\" or "/".
    ''' </summary>
    Public Class ZippedFile : Inherits FileSystem.AbstractFile
        Private ReadOnly archive As ZipArchive
        Private ReadOnly entryName As String

        Public Sub New(archiveFile As FileSystem.AbstractFile, path As String)
            Me.New(New ZipArchive(archiveFile), path)
        End Sub

        Friend Sub New(archive As ZipArchive, path As String)
            Me.archive = archive
            entryName = path.Replace("\"c, "/"c).TrimStart("/"c)
        End Sub

        Public Overrides ReadOnly Property FullName As String
            Get
                Return entryName
            End Get
        End Property

        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return archive.Read(Function(zip) zip.GetEntry(entryName) IsNot Nothing)
            End Get
        End Property

        Public Sub Create()
            archive.CreateEntry(entryName)
        End Sub

        Friend Overrides Function OpenRead() As Stream
            Return archive.Read(Function(zip)
                                    Dim entry As IO.Compression.ZipArchiveEntry = zip.GetEntry(entryName)
                                    If entry Is Nothing Then Throw New FileNotFoundException("Not in the archive: " & entryName)
                                    Dim content As New MemoryStream()
                                    Using entryStream As Stream = entry.Open()
                                        entryStream.CopyTo(content)
                                    End Using
                                    content.Position = 0
                                    Return content
                                End Function)
        End Function

        Public Overrides Function OpenWrite(overwrite As Boolean) As Stream
            Dim existing As IO.Compression.ZipArchiveEntry = archive.Batch.GetEntry(entryName)
            If existing IsNot Nothing Then
                If Not overwrite Then Throw New IOException(entryName & " exists in the archive.")
                existing.Delete()
            End If
            Return archive.CreateEntry(entryName).Open()
        End Function
    End Class

    ''' <summary>
    ''' Changes made to the archive while this is open are written to its file when it is
    ''' disposed.
    ''' </summary>
    Public Class AutoBatchUpdate : Implements IDisposable
        Private ReadOnly archive As ZipArchive

        Public Sub New(archive As ZipArchive)
            Me.archive = archive
            ' Opens the archive file for update and keeps it in Batch until Dispose.
            ' ZippedFile.OpenWrite and CreateEntry use only Batch, so writing outside this block
            ' fails in this stub. Xceed Zip differs: without a batch it writes each change to the
            ' archive file at once.
            archive.Batch = New IO.Compression.ZipArchive(New FileStream(archive.ArchiveFile.FullName, FileMode.OpenOrCreate), IO.Compression.ZipArchiveMode.Update)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            archive.Batch.Dispose()
            archive.Batch = Nothing
        End Sub
    End Class

End Namespace
