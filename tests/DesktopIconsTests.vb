Imports System.IO
Imports Xunit

Public Class DesktopIconsTests
    Implements IDisposable

    ''' <summary>
    ''' The real HOME is kept so Dispose can put it back after each test.
    ''' </summary>
    Private ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    ''' <summary>
    ''' The GUID in "N" format gives each test instance its own temporary home.
    ''' </summary>
    Private ReadOnly TestHome As String = Path.Combine(Path.GetTempPath(), "MelreVel-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim desktop As String = Path.Combine(TestHome, "Desktop")
        Directory.CreateDirectory(Path.Combine(desktop, "Folder"))
        File.WriteAllText(Path.Combine(desktop, "b.txt"), "")
        File.WriteAllText(Path.Combine(desktop, "A.doc"), "")
        File.WriteAllText(Path.Combine(desktop, ".hidden"), "")
        ' HOME is pointed at the temporary home only after its Desktop contents exist, so
        ' GetDesktopIcons sees exactly these entries.
        Environment.SetEnvironmentVariable("HOME", TestHome)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("HOME", Home)
        ' The recursive delete removes the whole temporary desktop along with its files.
        Directory.Delete(TestHome, True)
    End Sub

    <Fact>
    Public Sub ListsTheDesktopIconsInOrder()
        Dim icons As IconParams() = GetDesktopIcons()
        ' The expected order leaves out ".hidden" and ignores case; plain ordinal order would put
        ' "Folder" before "b.txt".
        Assert.Equal({"A.doc", "b.txt", "Folder"}, icons.Select(Function(i) i.IconName))
        For Each icon As IconParams In icons
            Assert.True(icon.IconRect.Contains(icon.IconLocation))
        Next
        ' Three distinct rectangles for three icons mean no two icons share a rectangle.
        Assert.Equal(3, icons.Select(Function(i) i.IconRect).Distinct().Count())
    End Sub

    <Fact>
    Public Sub NamesTheIconUnderTheCursor()
        ' Index 1 is "b.txt" by the order asserted in the first test.
        Cursor.Position = Center(GetDesktopIcons()(1).IconRect)
        Assert.Equal("b.txt", Get_CursorPointedIcon_Name())
        ' The test takes (1000, 1000) to lie outside every icon rectangle, where the name is
        ' expected to be an empty string.
        Cursor.Position = New Point(1000, 1000)
        Assert.Equal("", Get_CursorPointedIcon_Name())
    End Sub

    <Fact>
    Public Sub DescribesTheIconUnderTheCursor()
        Dim icon As IconParams = GetDesktopIcons()(2)
        Cursor.Position = Center(icon.IconRect)
        ' The expected text joins the name, the location and the rectangle with no separators,
        ' then " Iconstate=0".
        Assert.Equal("Folder" & icon.IconLocation.ToString() & icon.IconRect.ToString() & " Iconstate=0", Get_CursorPointedIcon_Info())
        Cursor.Position = New Point(1000, 1000)
        Assert.Equal("", Get_CursorPointedIcon_Info())
    End Sub

    Private Shared Function Center(r As Rectangle) As Point
        ' Integer division floors the centre; X=10 and Width=75 give 10 + 37 = 47.
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function
End Class
