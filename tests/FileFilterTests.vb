''' <summary>
''' Checks FileMatchesFilter on the file-name part only, with "|"-joined masks and case ignored; an
''' empty include list admits every file, and a folder named like a mask does not count.
''' </summary>
Public Class FileFilterTests
    <Theory>
    <InlineData("dir/a.txt", "", "", True)>
    <InlineData("dir/a.txt", "*.log|*.txt", "", True)>
    <InlineData("dir/a.log", "*.txt", "", False)>
    <InlineData("dir/a.txt", "", "a.*", False)>
    <InlineData("dir/b.txt", "", "a.*", True)>
    <InlineData("dir/a.txt", "*.txt", "?.txt", False)>
    <InlineData("dir/ab.txt", "*.txt", "?.txt", True)>
    <InlineData("DIR/A.TXT", "*.txt", "", True)>
    <InlineData("a.txt/b", "*.txt", "", False)>
    Public Sub MatchesTheFileNameAgainstIncludeAndExcludeMasks(path As String, includes As String, excludes As String, expected As Boolean)
        ' RemoveEmptyEntries turns "" into an empty array, which FileMatchesFilter reads as no
        ' masks.
        Dim split = Function(masks As String) masks.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(expected, FileMatchesFilter(path, split(includes), split(excludes)))
    End Sub
End Class
