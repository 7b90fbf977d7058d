Imports Xunit

Public Class PathRulesTests
    <Theory>
    <InlineData("C:\dwg", "img\a.png", "C:\dwg\img\a.png")>
    <InlineData("C:\dwg\", "a.png", "C:\dwg\a.png")>
    <InlineData("C:\dwg", "\img\a.png", "\img\a.png")>
    <InlineData("C:\dwg", "D:\a.png", "D:\a.png")>
    <InlineData("C:\dwg", "", "C:\dwg")>
    <InlineData("", "a.png", "a.png")>
    Public Sub CombineWithoutCheckJoinsARelativePartAndTakesARootedOneWhole(path1 As String, path2 As String, expected As String)
        ' A rooted second part, with a leading separator or a drive, is returned whole; an empty
        ' part on either side gives the other part unchanged.
        Assert.Equal(expected, CombineWithoutCheck(path1, path2))
    End Sub

    <Theory>
    <InlineData("C:\a\b.tar.gz", "b.tar.gz", "b.tar")>
    <InlineData("img/b", "b", "b")>
    <InlineData("C:\a\", "", "")>
    Public Sub FileNamesAreCutAtTheLastSeparatorAndTheLastDot(path As String, name As String, nameWithoutExtension As String)
        ' Only the last dot is cut, so b.tar.gz gives b.tar, forward slashes count as separators,
        ' and a trailing separator gives empty names.
        Assert.Equal(name, GetFileNameWithoutCheck(path))
        Assert.Equal(nameWithoutExtension, GetFileNameWithoutExtensionAndCheck(path))
    End Sub
End Class
