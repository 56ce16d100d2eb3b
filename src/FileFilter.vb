Friend Module FileFilter
    ''' <summary>
    ''' Matches the file-name part of path against wildcard masks (* and ?), ignoring case: no
    ''' include mask means every file; a file matching any exclude mask is left out.
    ''' </summary>
    Friend Function FileMatchesFilter(path As String, includeFilemasks As String(), excludeFilemasks As String()) As Boolean
        Dim fileName As String = IO.Path.GetFileName(path)
        Dim matchesAny = Function(masks As String()) masks.Any(Function(mask) IO.Enumeration.FileSystemName.MatchesSimpleExpression(mask, fileName))
        Return (includeFilemasks.Length = 0 OrElse matchesAny(includeFilemasks)) AndAlso Not matchesAny(excludeFilemasks)
    End Function
End Module
