' Stand-in for SevenZipSharp and its native 7z DLL, neither of which can be had here: only the
' members SevenZipCompressionProvider calls, doing the work by running Debian's 7-Zip program
' 7zz (package 7zip).

Public Enum OutArchiveFormat
    SevenZip
End Enum

Public Enum CompressionMethod
    Ppmd
End Enum

''' <summary>
''' The values are 7zz's -mx levels.
''' </summary>
Public Enum CompressionLevel
    None = 0
    Fast = 1
    Normal = 5
    Ultra = 9
End Enum

Public Enum CompressionMode
    Create
End Enum

Public Class FileNameEventArgs : Inherits EventArgs
    Public ReadOnly Property FileName As String
    Public Property Cancel As Boolean

    Public Sub New(fileName As String)
        Me.FileName = fileName
    End Sub
End Class

Public Class FileOverwriteEventArgs : Inherits EventArgs
    Public Property Cancel As Boolean
End Class

Public MustInherit Class SevenZipBase
    Private Shared libraryPath As String

    ''' <summary>
    ''' Like a real loader, refuses a path with no file there; 7zz does the work, so the path is
    ''' only kept.
    ''' </summary>
    Public Shared Sub SetLibraryPath(libraryPath As String)
        If Not File.Exists(libraryPath) Then
            Throw New FileNotFoundException("No 7z library at " & libraryPath, libraryPath)
        End If
        SevenZipBase.libraryPath = libraryPath
    End Sub

    ''' <summary>
    ''' Runs 7zz and copies its standard output into output; a non-zero exit throws with 7zz's
    ''' message.
    ''' </summary>
    Protected Shared Sub Run7zz(output As Stream, workingDirectory As String, arguments As IEnumerable(Of String))
        Dim startInfo As New ProcessStartInfo("7zz", arguments) With {
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .WorkingDirectory = workingDirectory
        }
        Using sevenZip As Process = Process.Start(startInfo)
            Dim errors As Task(Of String) = sevenZip.StandardError.ReadToEndAsync()
            sevenZip.StandardOutput.BaseStream.CopyTo(output)
            sevenZip.WaitForExit()
            If sevenZip.ExitCode <> 0 Then
                Throw New IOException("7zz: " & errors.Result.Trim())
            End If
        End Using
    End Sub
End Class

Public Class SevenZipCompressor : Inherits SevenZipBase
    Public Property ArchiveFormat As OutArchiveFormat
    Public Property CompressionMethod As CompressionMethod
    Public Property CompressionLevel As CompressionLevel = CompressionLevel.Normal
    Public Property CompressionMode As CompressionMode
    ''' <summary>
    ''' Method properties, e.g. mem=16m.
    ''' </summary>
    Public ReadOnly Property CustomParameters As New Dictionary(Of String, String)

    Public Event FileCompressionStarted As EventHandler(Of FileNameEventArgs)
    Public Event FileCompressionFinished As EventHandler

    ''' <summary>
    ''' Writes each stream into a new temporary folder under its key (Cancel leaves it out),
    ''' packs them with 7zz into a new 7z archive and copies that into archiveStream.
    ''' </summary>
    Public Sub CompressStreamDictionary(streamDictionary As Dictionary(Of String, Stream), archiveStream As Stream)
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        Dim archivePath As String = folder & ".7z"
        Dim method As String = String.Join(":", CustomParameters.Select(Function(p) p.Key & "=" & p.Value).Prepend(CompressionMethod.ToString()))
        Dim arguments As New List(Of String) From {"a", "-t7z", "-mx=" & CInt(CompressionLevel), "-m0=" & method, "-spd", "--", archivePath}
        Try
            For Each entry As KeyValuePair(Of String, Stream) In streamDictionary
                Dim e As New FileNameEventArgs(entry.Key)
                RaiseEvent FileCompressionStarted(Me, e)
                If e.Cancel Then Continue For
                Dim filePath As String = Path.Combine(folder, entry.Key)
                Directory.CreateDirectory(Path.GetDirectoryName(filePath))
                Using fileStream As New FileStream(filePath, FileMode.Create)
                    entry.Value.CopyTo(fileStream)
                End Using
                arguments.Add(entry.Key)
                RaiseEvent FileCompressionFinished(Me, EventArgs.Empty)
            Next
            Run7zz(Stream.Null, folder, arguments)
            Using archive As New FileStream(archivePath, FileMode.Open, FileAccess.Read)
                archive.CopyTo(archiveStream)
            End Using
        Finally
            Directory.Delete(folder, True)
            File.Delete(archivePath)
        End Try
    End Sub
End Class

Public Class SevenZipExtractor : Inherits SevenZipBase : Implements IDisposable
    Private ReadOnly archiveFilePath As String

    Public Event FileExists As EventHandler(Of FileOverwriteEventArgs)

    Public Sub New(archiveFilePath As String)
        Me.archiveFilePath = archiveFilePath
    End Sub

    ''' <summary>
    ''' The file entries, with this system's separator, read from 7zz's technical listing.
    ''' </summary>
    Public ReadOnly Property ArchiveFileNames As IList(Of String)
        Get
            Dim listing As New MemoryStream()
            Run7zz(listing, Nothing, {"l", "-slt", "-ba", "--", archiveFilePath})
            Dim names As New List(Of String)
            For Each line As String In Text.Encoding.UTF8.GetString(listing.ToArray()).Split(ControlChars.Lf)
                If line.StartsWith("Path = ") Then
                    names.Add(line.Substring(7).Replace("/"c, Path.DirectorySeparatorChar))
                ElseIf line.StartsWith("Attributes = ") AndAlso line.Substring(13).Split(" "c)(0).Contains("D"c) Then
                    ' The entry just named is a folder.
                    names.RemoveAt(names.Count - 1)
                End If
            Next
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Extracts just these entries below folder; for each target that exists FileExists is
    ''' raised, and Cancel keeps that file as it is, otherwise it is overwritten.
    ''' </summary>
    Public Sub ExtractFiles(folder As String, ParamArray fileNames As String())
        ThrowUnlessInArchive(fileNames)
        Dim names As New List(Of String)
        For Each fileName As String In fileNames
            If File.Exists(Path.Combine(folder, fileName)) Then
                Dim e As New FileOverwriteEventArgs()
                RaiseEvent FileExists(Me, e)
                If e.Cancel Then Continue For
            End If
            names.Add(fileName)
        Next
        ' With no names 7zz would extract every entry.
        If names.Count > 0 Then
            Run7zz(Stream.Null, Nothing, {"x", "-aoa", "-spd", "-o" & folder, "--", archiveFilePath}.Concat(names))
        End If
    End Sub

    Public Sub ExtractFile(fileName As String, stream As Stream)
        ThrowUnlessInArchive({fileName})
        Run7zz(stream, Nothing, {"e", "-so", "-spd", "--", archiveFilePath, fileName})
    End Sub

    Private Sub ThrowUnlessInArchive(fileNames As String())
        Dim missing As String() = fileNames.Except(ArchiveFileNames).ToArray()
        If missing.Length > 0 Then
            Throw New FileNotFoundException("Not in the archive " & archiveFilePath & ": " & String.Join(", ", missing))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
