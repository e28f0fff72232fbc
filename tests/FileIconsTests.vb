Imports Xunit

Public Class FileIconsTests
    <Fact>
    Public Sub FileIconsComeInTheSizesAskedFor()
        ' getIcon is expected to give the same 32 by 32 size as getLargeIcon.
        Assert.Equal(New Size(32, 32), FileIcons.getIcon("report.txt").Size)
        Assert.Equal(New Size(32, 32), FileIcons.getLargeIcon("report.txt").Size)
        Assert.Equal(New Size(16, 16), FileIcons.getSmallIcon("report.txt").Size)
    End Sub

    <Fact>
    Public Sub FolderIconsComeInTheSizesAskedFor()
        Assert.Equal(New Size(32, 32), FileIcons.getFolderIcon().Size)
        Assert.Equal(New Size(32, 32), FileIcons.getFolderLargeIcon().Size)
        Assert.Equal(New Size(16, 16), FileIcons.getFolderSmallIcon().Size)
    End Sub

    <Fact>
    Public Sub IconsLeaveNoShellHandleBehind()
        ' Ten thousand calls of each method make a handle leaked per call likely to exhaust the
        ' process's handles before the final check.
        For i As Integer = 1 To 10000
            FileIcons.getSmallIcon("report.txt").Dispose()
            FileIcons.getFolderSmallIcon().Dispose()
        Next
        Assert.NotNull(FileIcons.getSmallIcon("report.txt"))
    End Sub

    <Fact>
    Public Sub NoNameGivesNoIcon()
        ' A missing name gives Nothing rather than an exception.
        Assert.Null(FileIcons.getIcon(Nothing))
    End Sub
End Class
