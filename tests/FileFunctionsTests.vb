Imports System.IO
Imports Xunit

Public Class FileFunctionsTests
    Implements IDisposable

    ''' <summary>
    ''' The folder is not created here; only the tests that need it create it, hence the existence
    ''' check in Dispose.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "MelreVel-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub PathPartsFollowTheirExamples()
        ' Separators are normalized so the check holds where the separator is "/"; the trailing
        ' separator is kept.
        Assert.Equal("C:\a\b\", GetPath("C:\a\b\f.txt").Replace(Path.DirectorySeparatorChar, "\"c))
        ' A name with no separator comes back unchanged, embedded null character included.
        Assert.Equal("a" & Chr(0) & "b", GetPath("a" & Chr(0) & "b"))
        Assert.Equal("b", GetLastFolder("C:\a\b\f.txt"))
        Assert.Equal("file.ext", GetName("C:\a\file.ext"))
    End Sub

    <Fact>
    Public Sub CreatesTestsAndKillsAReadOnlyFile()
        Directory.CreateDirectory(Dir)
        Dim f As String = Path.Combine(Dir, "ro.txt")
        File_CreateEmptyFile(f)
        Assert.True(FileExists(f))
        Assert.Equal(0, New FileInfo(f).Length)
        ' Marking the file read-only checks that File_KillFile still deletes it.
        File.SetAttributes(f, FileAttributes.ReadOnly)
        File_KillFile(f)
        Assert.False(FileExists(f))
    End Sub

    <Fact>
    Public Sub FindsAndCreatesFolders()
        ' Neither level exists yet, so TestAndCreateFolder must create both.
        Dim nested As String = Path.Combine(Dir, "New Dir", "Sub")
        Assert.False(FolderExists(nested))
        TestAndCreateFolder(nested)
        Assert.True(Directory.Exists(nested))
        Assert.True(FolderExists(Path.Combine(Dir, "New Dir")))
        Assert.True(FolderExists("c:\"))
    End Sub

    <Fact>
    Public Sub FadeOutHoldsTheWav()
        Dim wav As New MemoryStream()
        Global.MelreVel.My.Resources.FadeOut.CopyTo(wav)
        ' A WAV stream starts with the ASCII chunk ID "RIFF".
        Assert.Equal("RIFF", System.Text.Encoding.ASCII.GetString(wav.ToArray(), 0, 4))
        ' Bytes 4 to 7 hold the RIFF size, which excludes the 8 bytes of ID and size; a 1000-byte
        ' stream must store 992.
        Assert.Equal(wav.Length, BitConverter.ToInt32(wav.ToArray(), 4) + 8)
    End Sub
End Class
