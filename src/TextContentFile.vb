''' <summary>
''' Holds one in-memory text entry and the path it gets inside the archive.
''' </summary>
Public Class TextContentFile
    Public FilePathWithinArchive As String
    Public Text As String
    Public Sub New(filePathWithinArchive As String, text As String)
        Me.FilePathWithinArchive = filePathWithinArchive
        Me.Text = text
    End Sub
End Class
