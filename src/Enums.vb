' Defines the options the compression providers switch on: which archive backend to use, how hard
' to compress, and whether a failing item stops the run. The Description texts are the user-facing
' labels.
Imports System.ComponentModel

Public Enum CompressionProviderImplementation
    <Description("XceedZip (.ZIP Archives with DEFLATE compression - most compatible format)")>
    XceedZip = 0
    <Description("SevenZip (.7z Archives with PPMd compression - highly size optimized format)")>
    SevenZip = 1
End Enum

Public Enum CompressionLevel
    <Description("None (no compression, only archiving)")>
    None = 0
    <Description("Lowest (fast compressing, but bigger archive files)")>
    Lowest = 1
    <Description("Normal (average compression time and archive file sizes)")>
    Normal = 2
    <Description("Highest (smallest possible archives, but slow compressing)")>
    Highest = 3
End Enum

''' <summary>
''' Handlers set Action to one of these values. Both providers preset Abort before raising the
''' event, so a handler that changes nothing stops the run.
''' </summary>
Public Enum ItemExceptionAction
    Abort
    Ignore
End Enum
