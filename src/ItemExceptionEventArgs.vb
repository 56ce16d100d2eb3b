''' <summary>
''' An item that failed while compressing; a handler sets Action to go on (Ignore) or stop
''' (Abort).
''' </summary>
Public Class ItemExceptionEventArgs : Inherits EventArgs
    Public Property ItemFullName As String
    Public Property Action As ItemExceptionAction
    Public Property Exception As Exception
End Class
