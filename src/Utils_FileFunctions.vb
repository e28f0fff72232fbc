' Provides path-string helpers and small file and folder operations. Most of them swallow errors
' and either return a fallback or do nothing. TestAndCreateFolder uses FolderExists to build a
' missing path one backslash at a time.
Imports System
Imports System.IO
Imports System.IO.Path

Module Utils_FileFunctions

    ' Get PATH ONLY          ex: "\prevFolder\prevFolder\lastFolder\"
    Friend Function GetPath(ByVal str As String) As String
        Try
            ' For example, "C:\a\b\f.txt" gives "C:\a\b\". A root such as "C:\" yields Nothing
            ' plus "\", which is just "\". An invalid path returns the input unchanged.
            GetPath = System.IO.Path.GetDirectoryName(str) + "\"
        Catch
            GetPath = str
        End Try
    End Function

    ' Get last folder name    ex: "prevFolder\prevFolder\lastFolder" 
    Friend Function GetLastFolder(ByVal str As String) As String
        Dim pos As Integer
        GetLastFolder = ""
        Try
            GetLastFolder = System.IO.Path.GetDirectoryName(str)
        Catch
        End Try
        If GetLastFolder Is Nothing Then GetLastFolder = str
        ' Tracing "C:\a\b\f.txt": the directory is "C:\a\b", the last separator is at 5, and Mid
        ' from 6 gives "b". A separator at position 1 is left untrimmed.
        pos = InStrRev(GetLastFolder, System.IO.Path.DirectorySeparatorChar)
        If pos > 1 Then GetLastFolder = Mid(GetLastFolder, pos + 1)
        ' A bare "f.txt" has directory "", so the input itself is returned.
        If GetLastFolder = "" Then GetLastFolder = str
    End Function

    ' Get NAME ONLY          ex: "file.ext" 
    Friend Function GetName(ByVal str As String) As String
        On Error Resume Next
        GetName = System.IO.Path.GetFileName(str)
    End Function

    ' ===============================================================
    ' file utility: test existence 
    ' ===============================================================
    Friend Function FileExists(ByVal fileName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(fileName)
    End Function

    ' ===============================================================
    ' file utility: delete and test deletion  
    ' ===============================================================
    Friend Sub File_KillFile(ByRef FileName As String)
        On Error Resume Next
        If Not My.Computer.FileSystem.FileExists(FileName) Then Exit Sub
        ' Clearing attributes such as read-only lets Kill succeed. Errors are resumed, so a failed
        ' delete stays silent.
        SetAttr(FileName, FileAttribute.Normal)
        Kill(FileName)
    End Sub

    ' ===============================================================
    ' file utility: empty file creation 
    ' ===============================================================
    Friend Sub File_CreateEmptyFile(ByVal FilePathAndName As String)
        On Error Resume Next
        File_KillFile(FilePathAndName)
        Dim f As Stream = System.IO.File.Create(FilePathAndName)
        f.Close()
    End Sub

    ' ===============================================================
    ' folder utilities 
    ' ===============================================================
    Friend Function FolderExists(ByVal FolderName As String) As Boolean

        If FolderName.Length < 2 Then Return False

        Select Case LCase(FolderName)
            ' Drive roots a to k, matched case-insensitively and only with a trailing backslash,
            ' count as existing without touching the disk.
            Case "a:\", "b:\", "c:\", "d:\", "e:\", "f:\", "g:\", "h:\", "i:\", "j:\", "k:\"
                Return True
            Case Else
                Return My.Computer.FileSystem.DirectoryExists(FolderName)
        End Select

    End Function

    Friend Sub TestAndCreateFolder(ByVal FolderName As String)
        On Error Resume Next
        If Not FolderExists(FolderName) Then

            If Right(FolderName, 1) <> "\" Then FolderName = FolderName + "\"
            ' For "C:\x\y", the loop checks "C:\", then "C:\x\", then "C:\x\y\". It creates each
            ' missing level and adds the Archive attribute to each existing one. A failing level
            ' is skipped.
            Dim pos As Integer = InStr(1, FolderName, "\")
            Dim folder As String

            While pos > 0
                folder = Left(FolderName, pos)
                If FolderExists(folder) Then
                    System.IO.File.SetAttributes(folder, System.IO.File.GetAttributes(folder) Or System.IO.FileAttributes.Archive)
                Else
                    My.Computer.FileSystem.CreateDirectory(folder)
                End If
                pos = InStr(pos + 1, FolderName, "\")
            End While
        End If
    End Sub

End Module
