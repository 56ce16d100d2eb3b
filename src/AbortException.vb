''' <summary>
''' Thrown by SevenZipCompressionSource when an ItemException handler decides Abort.
''' </summary>
Friend Class AbortException : Inherits Exception
End Class
