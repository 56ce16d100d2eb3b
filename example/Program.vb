''' <summary>
''' Packs a folder, unpacks an archive or extracts one entry through the library's public API.
''' </summary>
Module Program
    Private Const Usage As String = "Usage: <XceedZip|SevenZip> compress <archive> <folder> | decompress <archive> <folder> | extract <archive> <entry> <file>"

    Function Main(args As String()) As Integer
        ' The extract command needs five arguments and the others need four. For example,
        ' "SevenZip extract a.7z x.txt" has only four, so it prints the usage text and returns
        ' exit code 2.
        If args.Length < If(args.Length > 1 AndAlso args(1) = "extract", 5, 4) Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        Try
            ' Enum.Parse matches the engine name case-sensitively, so "sevenzip" throws. The Catch
            ' below turns that into exit code 1, the same code any failure of the job itself gets.
            Dim provider As CompressionProvider = CompressionProvider.Create([Enum].Parse(Of CompressionProviderImplementation)(args(0)))
            Select Case args(1)
                Case "compress"
                    provider.CompressFolder(args(2), args(3), True, {}, {}, {}, CompressionLevel.Normal)
                    Console.WriteLine("Compressed {0} into {1}", args(3), args(2))
                Case "decompress"
                    provider.Decompress(args(2), args(3), True, {}, {})
                    Console.WriteLine("Decompressed {0} into {1}", args(2), args(3))
                Case "extract"
                    provider.ExtractFile(args(2), args(3), args(4))
                    Console.WriteLine("Extracted {0} from {1} into {2}", args(3), args(2), args(4))
                ' An unknown command after a valid engine name is still a usage error (code 2),
                ' even though the engine has already been created by then.
                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
