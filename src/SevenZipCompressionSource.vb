' Collects what goes into a 7z archive as a map from path inside the archive to an open readable
' stream, combining files found under a source folder with in-memory text entries. The map is
' built on the first read of StreamDictionary and kept until Dispose, which closes every stream in
' it, so this instance owns those streams. A file that cannot be opened raises ItemException, and
' the Action the listener leaves decides between leaving that file out and aborting with
' AbortException.
Imports System.IO
Imports NLog

Friend Class SevenZipCompressionSource : Implements IDisposable


    Private ReadOnly sourceFolderPath As String
    Private ReadOnly includeSubdirectories As Boolean
    Private ReadOnly includeFilemasks As String()
    Private ReadOnly excludeFilemasks As String()
    Private ReadOnly textContentFiles As TextContentFile()
    ''' <summary>
    ''' Nothing until StreamDictionary is first read and again after Dispose. In between it holds
    ''' every open stream.
    ''' </summary>
    Private _streamDictionary As Dictionary(Of String, Stream)

    Protected Shared Log As ILogger = LogManager.GetCurrentClassLogger()

    Public Sub New(sourceFolderPath As String, includeSubdirectories As Boolean, includeFilemasks As String(), excludeFilemasks As String(), textContentFiles As TextContentFile())
        Me.sourceFolderPath = sourceFolderPath
        Me.includeSubdirectories = includeSubdirectories
        Me.includeFilemasks = includeFilemasks
        Me.excludeFilemasks = excludeFilemasks
        Me.textContentFiles = textContentFiles
    End Sub

    Public ReadOnly Property StreamDictionary As Dictionary(Of String, Stream)
        Get
            ' Builds once; later reads return the same dictionary and the same already-positioned
            ' streams.
            If _streamDictionary Is Nothing Then
                _streamDictionary = BuildStreamDictionary()
            End If

            Return _streamDictionary
        End Get
    End Property

    Private Function BuildStreamDictionary() As Dictionary(Of String, Stream)
        Log.Trace("GetFilesToCompress()")
        Dim filesByArchivePathDictionary As Dictionary(Of String, String) = GetFilesToCompress()
        Log.Trace("GetStreamsToCompress()")
        Dim textStreamDictionary As Dictionary(Of String, Stream) = GetStreamsToCompress()

        Log.Trace("Creating result dictionary for {0} elements", filesByArchivePathDictionary.Count + textStreamDictionary.Count)
        ' The capacity is the sum of both counts; keys shared by both sources end up as a single
        ' entry.
        Dim result As New Dictionary(Of String, Stream)(filesByArchivePathDictionary.Count + textStreamDictionary.Count)

        'Add file based streams
        If Log.IsTraceEnabled Then
            Dim sb As New Text.StringBuilder
            For Each fileEntry As KeyValuePair(Of String, String) In filesByArchivePathDictionary
                sb.AppendLine()
                sb.Append(fileEntry.Key)
            Next
            Log.Trace(String.Format("Loading all file based source data: {0}", sb))
        End If

        ' A failed open raises ItemException with Abort preset; Ignore leaves that file out,
        ' Abort closes the streams opened so far and throws AbortException.
        For Each fileEntry As KeyValuePair(Of String, String) In filesByArchivePathDictionary
            Try
                Log.Trace("Adding file source: {0}", fileEntry.Key)
                ' FileShare.ReadWrite allows a file to be read while another process has it open
                ' for writing.
                Dim fs As New FileStream(fileEntry.Value, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                result.Add(fileEntry.Key, fs)
            Catch ex As Exception
                Log.Debug("Error: {0}", ex.Message)

                'Handle exception
                Dim ea As New ItemExceptionEventArgs With
                {
                    .ItemFullName = fileEntry.Key,
                    .Action = ItemExceptionAction.Abort,
                    .Exception = ex
                }
                ' Action is preset to Abort, so a listener that does nothing stops the whole
                ' build.
                RaiseEvent ItemException(Me, ea)

                'Abort or continue?
                If ea.Action = ItemExceptionAction.Abort Then
                    ' These streams are not yet in _streamDictionary, so Dispose could not reach
                    ' them. The text streams are built before files are opened, so they are closed
                    ' here too.
                    For Each openedStream As Stream In result.Values.Concat(textStreamDictionary.Values)
                        openedStream.Dispose()
                    Next
                    Throw New AbortException
                End If
            End Try
        Next

        'Add stream based streams (take prefference!)
        If Log.IsTraceEnabled Then
            Dim sb As New Text.StringBuilder
            For Each streamEntry As KeyValuePair(Of String, Stream) In textStreamDictionary
                sb.AppendLine()
                sb.Append(streamEntry.Key)
            Next
            Log.Trace(String.Format("Adding all stream based source data: {0}", sb))
        End If
        ' A text entry takes the place of a folder file with the same key, whose stream is closed.
        For Each streamEntry As KeyValuePair(Of String, Stream) In textStreamDictionary
            If result.ContainsKey(streamEntry.Key) Then result(streamEntry.Key).Dispose()
            ' Assigning through the indexer adds new keys and replaces existing ones, without the
            ' duplicate-key error that Add would raise.
            result(streamEntry.Key) = streamEntry.Value
        Next

        Log.Trace("Returning results.")
        Return result
    End Function

    Private Function GetFilesToCompress() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ' Without subdirectories, only files directly in the source folder are listed.
        Dim searchOption As SearchOption = If(includeSubdirectories, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        For Each filePath As String In Directory.GetFiles(sourceFolderPath, "*", searchOption)
            'If file matches filmasks, add to result
            If FileMatchesFilter(filePath, includeFilemasks, excludeFilemasks) Then
                ' The archive path is the file path with the source folder prefix and one leading
                ' separator removed. For example, source "C:\data" and file "C:\data\sub\a.txt"
                ' give "\sub\a.txt", then "sub\a.txt". A source given as "C:\data\" yields
                ' "sub\a.txt" directly.
                Dim pathWithinArchive As String = filePath.Substring(sourceFolderPath.Length)
                If pathWithinArchive.StartsWith(Path.DirectorySeparatorChar) Then pathWithinArchive = pathWithinArchive.Substring(1)
                result.Add(pathWithinArchive, filePath)
            End If
        Next
        Return result
    End Function

    Private Function GetStreamsToCompress() As Dictionary(Of String, Stream)
        Dim result As New Dictionary(Of String, Stream)
        For Each tcf As TextContentFile In textContentFiles
            'Write text to stream
            Dim data As Byte() = Text.Encoding.GetEncoding(1252).GetBytes(tcf.Text)
            Dim ms As New MemoryStream(data)
            ' Add throws on two text entries with the same FilePathWithinArchive, so duplicates
            ' stop the build.
            result.Add(tcf.FilePathWithinArchive, ms)
        Next

        Return result
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        If _streamDictionary IsNot Nothing Then
            For Each sourceStream As Stream In _streamDictionary.Values
                If sourceStream IsNot Nothing Then
                    sourceStream.Dispose()
                End If
            Next
        End If

        ' Clearing the field makes a second Dispose do nothing. A later read of StreamDictionary
        ' would build and open everything again.
        _streamDictionary = Nothing
    End Sub

    Public Event ItemException(sender As Object, e As ItemExceptionEventArgs)


End Class
