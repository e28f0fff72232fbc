Imports System.IO

' Calls each job of MelreVel once and prints each result on a line of its own.
Module Program
    Sub Main(ByVal args As String())
        ' With no arguments there is no folder to work in, so only the usage line is printed and
        ' nothing is created.
        If args.Length = 0 Then
            Console.WriteLine("Usage: Example FOLDER NAME...")
            Return
        End If
        Dim folder As String = args(0)
        ' The folder must exist before any file is created inside it, and the next line should
        ' therefore print True.
        TestAndCreateFolder(folder)
        Console.WriteLine("FolderExists: " & FolderExists(folder))
        ' Every argument after the folder is taken as a file name; with only a folder given, the
        ' loop body never runs.
        For Each name As String In args.Skip(1)
            Dim file As String = Path.Combine(folder, name)
            ' Each file is created, queried and then killed within one pass, so the last line of
            ' each pass is expected to print False.
            File_CreateEmptyFile(file)
            Console.WriteLine("FileExists: " & FileExists(file))
            Console.WriteLine("GetPath: " & GetPath(file))
            Console.WriteLine("GetLastFolder: " & GetLastFolder(file))
            Console.WriteLine("GetName: " & GetName(file))
            ' Only the icon's size is printed, for example {Width=32, Height=32}.
            Console.WriteLine("getIcon: " & FileIcons.getIcon(file).Size.ToString())
            Console.WriteLine("getSmallIcon: " & FileIcons.getSmallIcon(file).Size.ToString())
            File_KillFile(file)
            Console.WriteLine("FileExists after File_KillFile: " & FileExists(file))
        Next
        Console.WriteLine("getFolderIcon: " & FileIcons.getFolderIcon().Size.ToString())
        Console.WriteLine("getFolderSmallIcon: " & FileIcons.getFolderSmallIcon().Size.ToString())
        For Each icon As IconParams In GetDesktopIcons()
            Console.WriteLine("Desktop icon: " & icon.IconName & " " & icon.IconLocation.ToString() & " " & icon.IconRect.ToString())
        Next
        ' The quotes make an empty result visible when no icon is under the cursor.
        Console.WriteLine("Get_CursorPointedIcon_Info: """ & Get_CursorPointedIcon_Info() & """")
        Console.WriteLine("FadeOut: " & Global.MelreVel.My.Resources.FadeOut.Length & " bytes")
    End Sub
End Module
