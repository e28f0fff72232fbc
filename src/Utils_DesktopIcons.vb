Imports System.Drawing
Imports System.Runtime.InteropServices

Module Utils_DesktopIcons

    Friend Structure IconParams
        Dim IconName As String
        Dim IconLocation As Point
        Dim IconRect As Rectangle
        Dim IconState As Integer
    End Structure

    Private Const LVM_FIRST As UInt32 = &H1000
    Private Const LVM_GETITEMCOUNT As UInt32 = LVM_FIRST + 4
    Private Const LVM_GETITEMRECT As UInt32 = LVM_FIRST + 14
    Private Const LVM_GETITEMSTATE As UInt32 = LVM_FIRST + 44
    Private Const LVM_GETITEMTEXT As UInt32 = LVM_FIRST + 45
    Private Const LVM_GETITEMW As UInt32 = LVM_FIRST + 75
    Private Const LVM_GETITEMPOSITION As UInt32 = LVM_FIRST + 16 ' From Win98 DDK

    Private Const PROCESS_VM_OPERATION As UInt32 = &H8
    Private Const PROCESS_VM_READ As UInt32 = &H10
    Private Const PROCESS_VM_WRITE As UInt32 = &H20

    Private Const MEM_COMMIT As UInt32 = &H1000
    Private Const MEM_RELEASE As UInt32 = &H8000
    Private Const MEM_RESERVE As UInt32 = &H2000
    Private Const PAGE_READWRITE As UInt32 = 4

    Private Const LVIF_TEXT As Integer = &H1

    Private Const LVIS_FOCUSED As UInt32 = &H1
    Private Const LVIS_SELECTED As UInt32 = &H2
    Private Const LVIS_CUT As UInt32 = &H4
    Private Const LVIS_DROPHILITED As UInt32 = &H8

    Private Const LVIR_BOUNDS As UInt32 = 0
    Private Const LVIR_ICON As UInt32 = 1
    Private Const LVIR_LABEL As UInt32 = 2
    Private Const LVIR_SELECTBOUNDS As UInt32 = 3

    ''' <summary>
    ''' The desktop list view belongs to another process, so its messages cannot take pointers into
    ''' this process. One 4096-byte block is allocated there, structures are copied in, the message
    ''' is sent, and the results are read back.
    ''' </summary>
    Friend Function GetDesktopIcons() As IconParams()

        Dim hWndProgMan As IntPtr, hWndListView As IntPtr, nRecCount As Integer

        Dim ProcHandle As IntPtr

        Dim pszBuff(511) As Byte
        Dim tLV(0) As LVITEM
        Dim pBuff As IntPtr, ProcId As UInt32, NumberOfBytesRead As UInt32, NamePos As Integer
        Dim i As Integer
        Dim DesktopIcons() As IconParams

        ' Find the handle to the Program Manager
        hWndProgMan = FindWindow("Progman", "Program Manager")
        ' Find the handle to the ShellDLL_DefView
        hWndListView = FindWindowEx(hWndProgMan, IntPtr.Zero, "SHELLDLL_DefView", vbNullString)
        ' Find the handle to the SysListView32
        hWndListView = FindWindowEx(hWndListView, IntPtr.Zero, "SysListView32", "FolderView")


        nRecCount = SendMessage(hWndListView, LVM_GETITEMCOUNT, 0, 0) ' Count the icons
        ' With no icons, or no list view found, the count is 0 and the array is empty.
        ReDim DesktopIcons(nRecCount - 1)

        ' Attempt to gain access to the process that owns the desktop
        GetWindowThreadProcessId(hWndListView, ProcId)

        ' VM_OPERATION covers VirtualAllocEx and VirtualFreeEx. VM_READ and VM_WRITE cover the
        ' memory copies.
        ProcHandle = OpenProcess(PROCESS_VM_OPERATION Or PROCESS_VM_READ Or PROCESS_VM_WRITE, False, ProcId)

        ' Create memory storage in the process that owns the desktop
        pBuff = VirtualAllocEx(ProcHandle, IntPtr.Zero, 4096, MEM_COMMIT Or MEM_RESERVE, PAGE_READWRITE)
        ' The arrays whose addresses go to the native copies are pinned, so the GC cannot move them.
        Dim hLV As GCHandle = GCHandle.Alloc(tLV, GCHandleType.Pinned)
        Dim hBuff As GCHandle = GCHandle.Alloc(pszBuff, GCHandleType.Pinned)

        Try
            For i = 0 To nRecCount - 1
                ' The LVITEM is written again on every pass, because the position and rectangle
                ' calls below overwrite the start of the shared block.
                tLV(0).mask = LVIF_TEXT           ' Return item text.
                tLV(0).iItem = i                  ' The item # in the list view
                tLV(0).iSubItem = 0
                tLV(0).cchTextMax = pszBuff.Length \ 2 ' Sizeof the buffer, in UTF-16 characters
                tLV(0).pszText = pBuff + Marshal.SizeOf(GetType(LVITEM))  ' pszText points to a memory address which is located in teh other process.
                ' This is done by adding the size of the LVITEM struct to the position of the pBuf variable - because our memory chunk contains both the memory for the LVITEM as well as for the string buffer.
                ' Writes our LVITEM structure to the allocated memory in the "other" process
                WriteProcessMemory(ProcHandle, pBuff, Marshal.UnsafeAddrOfPinnedArrayElement(tLV, 0), Marshal.SizeOf(GetType(LVITEM)), NumberOfBytesRead)
                ' The W message fills pszText with UTF-16 text, which is why the text is decoded
                ' as Unicode below.
                SendMessage(hWndListView, LVM_GETITEMW, i, pBuff)
                ' Read the contents of the same allocated memory in the other process. The text contents are read, because pszText points to the text contents memory location.
                ReadProcessMemory(ProcHandle, pBuff + Marshal.SizeOf(GetType(LVITEM)), Marshal.UnsafeAddrOfPinnedArrayElement(pszBuff, 0), pszBuff.Length, NumberOfBytesRead)
                DesktopIcons(i).IconName = System.Text.Encoding.Unicode.GetString(pszBuff, 0, CInt(NumberOfBytesRead))
                ' The whole buffer is read back, so the string carries trailing nulls and is cut
                ' at the first one. Example: bytes 44 00 6F 00 63 00 00 00 decode to "Doc" plus
                ' nulls, leaving "Doc".
                NamePos = InStr(DesktopIcons(i).IconName, Chr(0))
                If NamePos > 0 Then
                    DesktopIcons(i).IconName = Left(DesktopIcons(i).IconName, NamePos - 1)
                End If

                ' Get the icon position
                SendMessage(hWndListView, LVM_GETITEMPOSITION, i, pBuff)
                Dim d As Point() = New Point(0) {}
                Dim hD As GCHandle = GCHandle.Alloc(d, GCHandleType.Pinned)
                ' The list view writes the item position as two 32-bit values at the start of the
                ' block, the same layout as a Point.
                ReadProcessMemory(ProcHandle, pBuff, Marshal.UnsafeAddrOfPinnedArrayElement(d, 0), Marshal.SizeOf(GetType(Point)), NumberOfBytesRead)
                hD.Free()
                DesktopIcons(i).IconLocation = d(0)

                ' Get the icon rectangle
                Dim Rc As RECTAPI() = New RECTAPI(0) {}
                Dim hRc As GCHandle = GCHandle.Alloc(Rc, GCHandleType.Pinned)
                ' LVM_GETITEMRECT reads the left field as the kind of rectangle wanted, so it is
                ' set before the copy. The value 3 asks for the selection bounds.
                Rc(0).Left = LVIR_SELECTBOUNDS
                WriteProcessMemory(ProcHandle, pBuff, Marshal.UnsafeAddrOfPinnedArrayElement(Rc, 0), Marshal.SizeOf(GetType(RECTAPI)), NumberOfBytesRead)

                SendMessage(hWndListView, LVM_GETITEMRECT, i, pBuff)
                ReadProcessMemory(ProcHandle, pBuff, Marshal.UnsafeAddrOfPinnedArrayElement(Rc, 0), Marshal.SizeOf(GetType(RECTAPI)), NumberOfBytesRead)
                hRc.Free()

                ' RECT holds edges and Rectangle holds a size. Example: left 10 and right 85 give
                ' Width 75.
                DesktopIcons(i).IconRect.X = Rc(0).Left
                DesktopIcons(i).IconRect.Y = Rc(0).Top
                DesktopIcons(i).IconRect.Width = Rc(0).Right - Rc(0).Left
                DesktopIcons(i).IconRect.Height = Rc(0).Bottom - Rc(0).Top
                DesktopIcons(i).IconState = SendMessage(hWndListView, LVM_GETITEMSTATE, i, LVIS_FOCUSED Or LVIS_SELECTED Or LVIS_CUT Or LVIS_DROPHILITED)
                ' ' You can add code here to extract more information about the icon like
                ' ' the loaction in turn.
            Next
        Finally
            ' Free the previously allocated memory in the other process.
            VirtualFreeEx(ProcHandle, pBuff, 0, MEM_RELEASE)
            hLV.Free()
            hBuff.Free()
            ' The handle is closed only after VirtualFreeEx, which needs it to release the block.
            CloseHandle(ProcHandle)
        End Try
        ' There is one entry per list view item, in item index order.
        Return DesktopIcons
    End Function

    ''' <summary>
    ''' Re-reads all icons on every call and returns the first whose rectangle holds the cursor, or
    ''' "" when none does. Name, point and rectangle are joined with no separator, using their
    ''' ToString forms.
    ''' </summary>
    Friend Function Get_CursorPointedIcon_Info() As String
        Dim DesktopIcons() As IconParams
        DesktopIcons = GetDesktopIcons()
        For Each I As IconParams In DesktopIcons
            If I.IconRect.Contains(Cursor.Position) Then
                Get_CursorPointedIcon_Info = I.IconName _
                & I.IconLocation.ToString _
                & I.IconRect.ToString _
                & " Iconstate=" & I.IconState.ToString
                Exit Function
            End If
        Next I
        Get_CursorPointedIcon_Info = ""
    End Function

    ''' <summary>
    ''' Same scan as Get_CursorPointedIcon_Info, but returns only the name, or "".
    ''' </summary>
    Friend Function Get_CursorPointedIcon_Name() As String
        Dim DesktopIcons() As IconParams
        DesktopIcons = GetDesktopIcons()
        For Each I As IconParams In DesktopIcons
            If I.IconRect.Contains(Cursor.Position) Then
                Get_CursorPointedIcon_Name = I.IconName
                Exit Function
            End If
        Next I
        Get_CursorPointedIcon_Name = ""
    End Function


    ''' <summary>
    ''' Sequential layout keeps the native LVITEM field order. Marshal.SizeOf of this structure also
    ''' sets where the text buffer starts in the shared block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure LVITEM
        Dim mask As Integer
        Dim iItem As Integer
        Dim iSubItem As Integer
        Dim state As Integer
        Dim stateMask As Integer
        Dim pszText As IntPtr
        Dim cchTextMax As Integer
        Dim iImage As Integer
        Dim lParam As IntPtr
        Dim iIndent As Integer
        Dim iGroupId As Integer
        Dim cColumns As Integer
        Dim puColumns As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' The field order left, top, right, bottom matches the native RECT filled by LVM_GETITEMRECT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RECTAPI
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    ' ================================================================================================================
    '       APIs  VarPtr --> StrPtr dynamic link library --> kernel32.dll
    ' ================================================================================================================
    Private Declare Function VirtualAllocEx Lib "kernel32.dll" (ByVal hProcess As IntPtr, _
        ByVal lpAddress As IntPtr, ByVal dwSize As UInteger, ByVal flAllocationType As UInteger, ByVal flProtect As UInteger) As IntPtr
    Private Declare Function VirtualFreeEx Lib "kernel32.dll" (ByVal hProcess As IntPtr, _
        ByVal lpAddress As IntPtr, ByVal dwSize As UInteger, ByVal dwFreeType As UInteger) As Boolean
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean
    Private Declare Function WriteProcessMemory Lib "kernel32.dll" (ByVal hProcess As IntPtr, _
        ByVal lpBaseAddress As IntPtr, _
        ByVal lpBuffer As IntPtr, _
        ByVal nSize As Integer, _
        ByRef vNumberOfBytesWritten As UInteger) As Boolean
    Private Declare Function ReadProcessMemory Lib "kernel32.dll" (ByVal hProcess As IntPtr, _
        ByVal lpBaseAddress As IntPtr, _
        ByVal lpBuffer As IntPtr, _
        ByVal nSize As Integer, _
        ByRef vNumberOfBytesRead As UInteger) As Boolean
    Private Declare Function OpenProcess Lib "kernel32.dll" (ByVal dwDesiredAccess As UInteger, ByVal bInheritHandle As Boolean, ByVal dwProcessId As UInteger) As IntPtr

    ' =@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@= 
    '                                           User32.dll
    ' =@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@=@= 
    Private Declare Auto Function SendMessage Lib "user32.DLL" (ByVal hWnd As IntPtr, ByVal Msg As UInt32, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    Private Declare Auto Function FindWindow Lib "user32.DLL" (ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    Private Declare Auto Function FindWindowEx Lib "user32.DLL" (ByVal hwndParent As IntPtr, _
        ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpszWindow As String) As IntPtr
    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef dwProcessId As UInteger) As UInteger

End Module
