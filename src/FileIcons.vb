' Looks up shell icons for files and for folders in large or small size. Each public wrapper only
' picks a flag combination and hands it to one of two private helpers. The helpers call
' SHGetFileInfo with either a normal-file or a directory attribute, copy the returned icon into a
' managed Icon, and destroy the native handle. Every wrapper sets SHGFI_USEFILEATTRIBUTES, so the
' path need not exist: the shell answers from the name and attribute alone.
Imports System.Runtime.InteropServices

Public Class FileIcons
    'Always check package requirements for full list of SHGFI_constants.
    Private Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As Integer
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean
    Private Const SHGFI_USEFILEATTRIBUTES As Short = &H10 'SHGFI_USEFILEATTRIBUTES takes the file name and attributes into account if it doesn't exist
    Private Const SHGFI_ICON As Short = &H100 'SHGFI_ICON retrieves the handle to the icon
    Private Const FILE_ATTRIBUTE_NORMAL As Short = &H80
    Private Const FILE_ATTRIBUTE_DIRECTORY As Short = &H10
    Private Const SHGFI_TYPENAME As Short = &H400
    Private Const SHGFI_DISPLAYNAME As Short = &H200
    Private Const SHGFI_SMALLICON As Short = &H1
    ''' <summary>
    ''' This flag is zero, so OR-ing it adds no bit; the large size is simply what the shell returns
    ''' when SHGFI_SMALLICON is absent.
    ''' </summary>
    Private Const SHGFI_LARGEICON As Short = &H0
    Public Shared Function getIcon(ByVal sFileName As String) As Icon
        'Returns large icon by default
        Return _getIcon(sFileName, SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_LARGEICON)
    End Function

    Public Shared Function getSmallIcon(ByVal sFileName As String) As Icon
        Return _getIcon(sFileName, SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_SMALLICON)
    End Function

    Public Shared Function getLargeIcon(ByVal sFileName As String) As Icon
        Return _getIcon(sFileName, SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_LARGEICON)
    End Function

    Private Shared Function _getIcon(ByVal sFileName As String, ByVal uFlags As Integer) As Icon
        Dim fi As New SHFILEINFO
        Dim oIco As Icon = Nothing
        Try
            ' The result of SHGetFileInfo is not checked. Any exception from the lookup,
            ' FromHandle or Clone is swallowed, and the caller then gets Nothing.
            SHGetFileInfo(sFileName, FILE_ATTRIBUTE_NORMAL, fi, Marshal.SizeOf(fi), uFlags)
            ' The clone owns its own copy, so the shell's handle can be destroyed.
            oIco = CType(Icon.FromHandle(fi.hIcon).Clone(), Icon)
            DestroyIcon(fi.hIcon)
        Catch
        End Try

        Return oIco
    End Function

    Public Shared Function getFolderIcon() As Icon
        Return _getFolderIcon("", SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_LARGEICON)
    End Function

    Public Shared Function getFolderSmallIcon() As Icon
        Return _getFolderIcon("", SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_SMALLICON)
    End Function

    Public Shared Function getFolderLargeIcon() As Icon
        Return _getFolderIcon("", SHGFI_USEFILEATTRIBUTES Or SHGFI_ICON Or SHGFI_LARGEICON)
    End Function

    ''' <summary>
    ''' Unlike _getIcon, this helper has no Try block, so failures reach the caller. Every caller
    ''' passes an empty name, so only the directory attribute drives the lookup.
    ''' </summary>
    Private Shared Function _getFolderIcon(ByVal sFileName As String, ByVal uFlags As Integer) As Icon
        Dim fi As New SHFILEINFO
        SHGetFileInfo(sFileName, FILE_ATTRIBUTE_DIRECTORY, fi, Marshal.SizeOf(fi), uFlags)
        Dim oIco As Icon = CType(Icon.FromHandle(fi.hIcon).Clone(), Icon)
        DestroyIcon(fi.hIcon)
        Return oIco
    End Function

    ''' <summary>
    ''' The fixed string sizes of 260 and 80 characters set the marshalled size passed as
    ''' cbFileInfo, so they must match the native structure.
    ''' </summary>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr  ' : icon
        Public iIcon As Integer  ' : icoIndex in system ImageList
        Public dwAttributes As Integer  ' : SFGAO_ flags
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

End Class
