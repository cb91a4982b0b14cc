Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Windows shell declarations (shell32, shlwapi, user32) that the program's classes inherit.
''' </summary>
Public Class SystemCommons

    ''' <summary>
    ''' Windows' special folders, with the program's own places (NONE to TEMPORARY) above them.
    ''' </summary>
    Public Enum CSIDL
        ''' <summary>
        ''' These values are the shell's own folder numbers and are passed to shell calls as they
        ''' are, so they must not be renumbered; numbers the shell has but this list skips are
        ''' simply not offered.
        ''' </summary>
        DESKTOP = &H0
        PROGRAMS = &H2
        CONTROLS = &H3
        PRINTERS = &H4
        PERSONAL = &H5
        FAVORITES = &H6
        STARTUP = &H7
        RECENT = &H8
        SENDTO = &H9
        BITBUCKET = &HA
        STARTMENU = &HB
        MYDOCUMENTS = &HC
        MYMUSIC = &HD
        MYVIDEO = &HE
        DRIVES = &H11
        NETWORK = &H12
        NETHOOD = &H13
        FONTS = &H14
        TEMPLATES = &H15
        COMMON_STARTMENU = &H16
        APPDATA = &H1A
        ALTSTARTUP = &H1D
        INTERNET_CACHE = &H20
        COOKIES = &H21
        HISTORY = &H22
        SYSTEM = &H25
        PROGRAM_FILES = &H26
        MYPICTURES = &H27
        ADMINTOOLS = &H30
        CDBURN_AREA = &H3B
        ''' <summary>
        ''' NONE is -1, and the program's own places start at &amp;H70, above every shell number
        ''' listed here, so a value of &amp;H70 or more can only be one of the program's places.
        ''' </summary>
        NONE = -1
        USER = &H70
        HOMEGROUP = &H71
        LIBRARIES = &H72
        PORTABLE = &H73
        TEMPORARY = &H74
    End Enum

    <Flags()> Public Enum SHGFI
        ''' <summary>
        ''' The bits are ORed together and passed as uFlags, which SHGetFileInfo takes as Integer,
        ''' so callers convert with CInt. LARGEICON is 0 and only means SMALLICON is not set, so
        ''' HasFlag(LARGEICON) is True for any value.
        ''' </summary>
        LARGEICON = &H0
        SMALLICON = &H1
        PIDL = &H8
        USEFILEATTRIBUTES = &H10
        ICON = &H100
        DISPLAYNAME = &H200
        SYSICONINDEX = &H4000
    End Enum

    <Flags()> Public Enum SHCONTF
        FOLDERS = &H20
        NONFOLDERS = &H40
    End Enum

    Public Enum SHGDN
        FORPARSING = &H8000
    End Enum

    <Flags()> Public Enum SFGAO
        ''' <summary>
        ''' GetAttributesOf reads rgfInOut as the bits asked about and writes back only those that
        ''' hold, so FOLDER is set before the call and tested after it.
        ''' </summary>
        FOLDER = &H20000000
    End Enum

    ''' <summary>
    ''' With CharSet Auto, the 260 and 80 in the two ByValTStr fields count characters of the
    ''' system's width, which is why cbFileInfo is measured with Marshal.SizeOf.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Shared ReadOnly cbFileInfo As Integer = Marshal.SizeOf(GetType(SHFILEINFO))

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbSize As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SHGetFileInfo(ByVal pidl As IntPtr, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbSize As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' psfi is a raw pointer here, so the caller allocates at least a Unicode SHFILEINFO, passes
    ''' it, reads it back with Marshal.PtrToStructure and frees it.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Public Shared Function SHGetFileInfoW(ByVal pidl As IntPtr, ByVal dwFileAttributes As Integer, ByVal psfi As IntPtr, ByVal cbSize As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")> _
    Public Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Copies the STRRET at pstr into pszBuf, at most cchBuf characters counting the terminator,
    ''' and frees any string the STRRET held; it returns 0 on success, and the StringBuilder needs a
    ''' Capacity of at least cchBuf.
    ''' </summary>
    <DllImport("shlwapi.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function StrRetToBuf(ByVal pstr As IntPtr, ByVal pidl As IntPtr, ByVal pszBuf As StringBuilder, ByVal cchBuf As Integer) As Integer
    End Function

    ''' <summary>
    ''' It has no members and only types GetUIObjectOf's output, so the runtime wraps the pointer
    ''' and callers cast it to the interface riid names, such as IExtractImage.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000000-0000-0000-C000-000000000046")> _
    Public Interface IUnknown
    End Interface

    ''' <summary>The shell's allocator; members up to Free, in vtable order.</summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000002-0000-0000-C000-000000000046")> _
    Public Interface IMalloc
        ''' <summary>
        ''' Alloc and Realloc return a pointer, not an HRESULT, so PreserveSig keeps the runtime
        ''' from reading it as a status; calls go by slot, so the order must not change.
        ''' </summary>
        <PreserveSig()> Function Alloc(ByVal cb As Integer) As IntPtr
        <PreserveSig()> Function Realloc(ByVal pv As IntPtr, ByVal cb As Integer) As IntPtr
        <PreserveSig()> Sub Free(ByVal pv As IntPtr)
    End Interface

    ''' <summary>
    ''' Only the first slot is declared, and it maps to Next by position, not by name; any further
    ''' members must follow it in the interface's own order.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214F2-0000-0000-C000-000000000046")> _
    Public Interface IEnumIDList
        ''' <summary>IEnumIDList::Next: 0 (S_OK) while items come, 1 (S_FALSE) at the end.</summary>
        <PreserveSig()> Function GetNext(ByVal celt As Integer, ByRef rgelt As IntPtr, ByRef pceltFetched As Integer) As Integer
    End Interface

    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1")> _
    Public Interface IExtractImage
        ''' <summary>
        ''' Neither method here has PreserveSig, so a failing HRESULT throws COMException; prgSize
        ''' maps to Size because both are two 32-bit integers, width then height.
        ''' </summary>
        Sub GetLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszPathBuffer As StringBuilder, ByVal cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As Size, ByVal dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
        Sub Extract(ByRef phBmpThumbnail As IntPtr)
    End Interface

    ''' <summary>Members up to GetUIObjectOf, in vtable order.</summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214E6-0000-0000-C000-000000000046")> _
    Public Interface IShellFolder
        Sub ParseDisplayName(ByVal hwnd As IntPtr, ByVal pbc As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        ''' <summary>
        ''' EnumObjects can succeed with S_FALSE and hand back Nothing, which throws nothing, so
        ''' callers check ppenumIDList before use.
        ''' </summary>
        Sub EnumObjects(ByVal hwnd As IntPtr, ByVal grfFlags As SHCONTF, ByRef ppenumIDList As IEnumIDList)
        Sub BindToObject(ByVal pidl As IntPtr, ByVal pbc As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbc As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        ''' <summary>
        ''' The ordering travels in the HRESULT itself: its low 16 bits, read as a signed Short, are
        ''' negative, zero or positive.
        ''' </summary>
        <PreserveSig()> Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
        Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        ''' <summary>
        ''' SizeParamIndex 0 ties the array's length to cidl, the first argument; in GetUIObjectOf
        ''' it is 1 because hwndOwner comes first.
        ''' </summary>
        Sub GetAttributesOf(ByVal cidl As Integer, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0)> ByVal apidl As IntPtr(), ByRef rgfInOut As SFGAO)
        Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> ByVal apidl As IntPtr(), ByRef riid As Guid, ByRef rgfReserved As Integer, ByRef ppv As IUnknown)
    End Interface

End Class

''' <summary>
''' Windows declarations at namespace level, for the files that import PRIBENIXCommon (Unicode).
''' </summary>
Public Module Win32Api

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        ''' <summary>
        ''' The size comes as two 32-bit halves held in signed Integers, so the low half must be
        ''' read unsigned: high 1 with low 0 gives 4294967296 bytes, and low -1 alone means
        ''' 4294967295.
        ''' </summary>
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As UInteger
        ''' <summary>
        ''' pFrom and pTo each hold paths ended by a null, with one more null after the last; the
        ''' marshaler adds only one, so callers append vbNullChar themselves.
        ''' </summary>
        Public pFrom As String
        Public pTo As String
        Public fFlags As UShort
        Public fAnyOperationsAborted As Integer
        Public hNameMappings As IntPtr
        Public lpszProgressTitle As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    <Flags()> Public Enum SHGFI
        SHGFI_SMALLICON = &H1
        ''' <summary>
        ''' With USEFILEATTRIBUTES the shell answers from the path's name and dwFileAttributes
        ''' alone, so the file need not exist; with FILE_ATTRIBUTE_NORMAL this gets a type's icon or
        ''' name from its extension.
        ''' </summary>
        SHGFI_USEFILEATTRIBUTES = &H10
        SHGFI_TYPENAME = &H400
        SHGFI_SYSICONINDEX = &H4000
    End Enum

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
    Public Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbSize As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

End Module
