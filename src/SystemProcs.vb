' Wraps Windows shell, WMI and common-control calls for a file-browsing UI: machine identity
' values, drive substitution, thumbnails, icons, shell context menus and system image lists.
' MyComputer reads hardware identifiers through WMI and holds the shared OS value. The shared
' GetThumbnail in SystemImageListManager tests that value to choose between the ShellThumbnail
' extractor and Windows API Code Pack ShellObject thumbnails. ShellThumbnail walks a parent shell
' folder's children to find the requested item and falls back to SystemImageListManager's shell
' icons when no picture can be extracted. ShellContextMenu hooks the owner window only while a
' popup menu is tracked, so shell menu messages can be forwarded. Option Compare Text makes plain
' string comparisons and Select Case on strings case-insensitive throughout.
Option Compare Text

Imports System.Runtime.InteropServices
Imports PRIBENIXCommon.Folders
Imports System.Drawing.Drawing2D
Imports System.Management
Imports System.Text
Imports PRIBENIXCommon
Imports ICSharpCode.SharpZipLib.Core
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.WindowsAPICodePack.Shell

''' <summary>
''' Holds no members of its own; the nested classes reach each other directly, e.g.
''' SystemImageListManager reads MyComputer.OS and ShellThumbnail calls SystemImageListManager for
''' fallback icons.
''' </summary>
Public Class SystemProcs


    ''' <summary>
    ''' Mixes shared members (GetMyComputerText, OS) with instance members; the instance methods
    ''' keep no per-object state, so any instance gives the same results.
    ''' </summary>
    Public Class MyComputer
        ''' <summary>
        ''' Flag for DefineDosDevice that removes a mapping instead of creating one; UnSubst passes
        ''' it together with a null target.
        ''' </summary>
        Private Const DDDREMOVEDEFINITION As Long = &H2
        ''' <summary>
        ''' Starts as NotSupported and only changes when the OS setter runs, so until some code
        ''' assigns OS the getter reports NotSupported.
        ''' </summary>
        Protected Shared vOS As KomputerSystem
        ''' <summary>
        ''' The OS setter can only produce WinXP, Vista or Win7, because every major version number
        ''' falls into one of its two tests; NotSupported appears only before the setter has run.
        ''' </summary>
        Public Enum KomputerSystem
            NotSupported = 0
            WinXP = 1
            Vista = 2
            Win7 = 3
        End Enum
        ''' <summary>
        ''' Returns the shell's display name of the drives folder by first getting that folder's
        ''' PIDL and then asking SHGetFileInfoW to write the name into a raw unmanaged buffer.
        ''' </summary>
        Public Shared Function GetMyComputerText() As String
            Dim res As Integer = 0
            Dim ppidl As IntPtr = Nothing
            ' Asks the shell for the PIDL of the drives folder (CSIDL.DRIVES); res is 0 on
            ' success, and ppidl then owns memory that the Finally block frees.
            res = Folders.ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, SystemCommons.CSIDL.DRIVES, ppidl)
            ' the display name we want to set
            Dim MyComputerName As String = String.Empty

            Dim shfi As IntPtr = Nothing
            Dim retVal As Integer
            If res = 0 Then
                ' The buffer is the wide SHFILEINFO: hIcon (IntPtr.Size bytes), iIcon and
                ' dwAttributes (4 bytes each), then 260 UTF-16 chars for the display name (520
                ' bytes) and 80 for the type name (160 bytes), so 692 bytes in a 32-bit process
                ' and 696 in a 64-bit one.
                Try

                    ' so allocate some memory to hold the SHFILEINFO structure
                    shfi = Marshal.AllocCoTaskMem(IntPtr.Size + 688)
                    ' SHGFI.PIDL tells SHGetFileInfoW that its first argument is a PIDL rather
                    ' than a path string, and DISPLAYNAME asks it to fill szDisplayName.
                    Dim uFlags As Integer
                    ' PIDL and DISPLAYNAME
                    uFlags = SystemCommons.SHGFI.PIDL Or SystemCommons.SHGFI.DISPLAYNAME
                    ' now get the pointer back from the call 


                    ' and check the return value

                    retVal = SystemCommons.SHGetFileInfoW(ppidl, 0, shfi, IntPtr.Size + 688, uFlags)
                    ' A zero return means nothing was filled in; the Finally block still frees
                    ' both allocations before the empty string is returned.
                    If retVal = 0 Then Return ""

                    ' szDisplayName follows hIcon, iIcon and dwAttributes, so the name starts at
                    ' IntPtr.Size + 4 + 4 bytes: 12 in a 32-bit process, 16 in a 64-bit one.
                    Dim ptrDisplayName As New IntPtr(shfi.ToInt64 + IntPtr.Size + 8)
                    ' so we convert the address into a string
                    MyComputerName = Marshal.PtrToStringUni(ptrDisplayName)
                Finally

                    ' Runs on every exit from the Try, including the early Return above, so
                    ' neither the buffer nor the PIDL outlives the call.
                    If Not shfi.Equals(IntPtr.Zero) Then Marshal.FreeCoTaskMem(shfi)
                    ' and free the allocated PIDL memory
                    If Not ppidl.Equals(IntPtr.Zero) Then Marshal.FreeCoTaskMem(ppidl)

                End Try
            End If
            ' Stays empty when the drives folder PIDL could not be obtained.
            Return MyComputerName
        End Function
        ''' <summary>
        ''' Maps a drive name such as "X:" onto Path with flags 0; DefineDosDevice returns nonzero
        ''' on success, and with On Error Resume Next a call that throws leaves the function
        ''' returning False.
        ''' </summary>
        Public Function Subst(ByVal Drive As String, ByVal Path As String) As Boolean
            On Error Resume Next
            Return DefineDosDevice(0, Drive, Path) <> 0
        End Function
        Public Function UnSubst(ByVal Drive As String) As Boolean
            ' Passing vbNullString as the target together with the removal flag deletes the drive
            ' mapping that Subst created; a nonzero result means it was removed.
            Return DefineDosDevice(DDDREMOVEDEFINITION, Drive, vbNullString) <> 0
        End Function
        ''' <summary>
        ''' Whatever value is assigned, the setter overwrites vOS from Environment.OSVersion. Major
        ''' 5 or below gives WinXP; with major 6 or more only the minor number decides, e.g. 6.0
        ''' gives Vista and 6.1 gives Win7.
        ''' </summary>
        Public Shared Property OS() As KomputerSystem
            Get
                Return vOS
            End Get
            Set(ByVal Value As KomputerSystem)
                vOS = Value
                Dim major As Integer = Environment.OSVersion.Version.Major
                Dim minor As Integer = Environment.OSVersion.Version.Minor
                If major <= 5 Then
                    vOS = KomputerSystem.WinXP
                End If
                If major >= 6 Then
                    If minor = 0 Then
                        vOS = KomputerSystem.Vista
                    Else
                        vOS = KomputerSystem.Win7
                    End If
                End If

            End Set
        End Property
        ''' <summary>
        ''' Queries every Win32_Processor instance and keeps the processorId of the last one
        ''' enumerated. If a value is null, ToString throws, On Error Resume Next skips the
        ''' assignment, and the earlier value (or the empty string) remains.
        ''' </summary>
        Public Function CompGetProcessorId() As String
            On Error Resume Next
            Dim moProcessor As ManagementObject
            Dim mosProcessor As ManagementObjectSearcher
            Dim moProcessorCollection As ManagementObjectCollection
            Dim ProcessorID As String

            ProcessorID = String.Empty
            Dim processorQuery As New SelectQuery("Win32_processor")
            mosProcessor = New ManagementObjectSearcher(processorQuery)
            moProcessorCollection = mosProcessor.Get()

            For Each moProcessor In moProcessorCollection
                ProcessorID = moProcessor.Item("processorId").ToString()
            Next

            Return ProcessorID
        End Function
        ''' <summary>
        ''' Returns the MacAddress of the first adapter whose IPEnabled is true, with colons
        ''' removed, e.g. "AA:BB:CC:DD:EE:FF" becomes "AABBCCDDEEFF"; returns an empty string when
        ''' no enabled adapter is found.
        ''' </summary>
        Public Function CompGetMACAddress() As String

            On Error Resume Next
            Dim ManagementClass_NetworkAdapterConfiguration As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")

            Dim ManagementObjectCollection_Adapter As ManagementObjectCollection = ManagementClass_NetworkAdapterConfiguration.GetInstances()

            Dim Result As String = String.Empty
            Dim BestAdapter As ManagementObject
            For Each BestAdapter In ManagementObjectCollection_Adapter

                ' Once Result holds an address, later adapters are skipped without being read or
                ' disposed.
                If Result.Equals(String.Empty) Then

                    If (CBool(BestAdapter.Item("IPEnabled"))) Then

                        'Get the MAC address.   
                        Result = BestAdapter.Item("MacAddress").ToString()
                    End If

                    BestAdapter.Dispose()
                End If
                ' Runs on every pass but only changes Result the first time, because later passes
                ' find no colons.
                Result = Result.Replace(":", String.Empty)
            Next

            Return Result
        End Function

        Public Function CompGetVolumeSerial() As String

            On Error Resume Next
            ' Takes the drive letter of the system folder, e.g. "C:\Windows\System32" yields "C",
            ' which selects the Win32_LogicalDisk whose DeviceID is "C:".
            Dim strLetter As String = Left(Environment.GetFolderPath(Environment.SpecialFolder.System), 1)
            Dim Res As String

            Dim disk As New ManagementObject(String.Format("win32_logicaldisk.deviceid=""{0}:""", strLetter))
            disk.Get()
            ' If the WMI lookup throws, Res is never assigned and the function returns Nothing
            ' rather than an empty string.
            Res = disk("VolumeSerialNumber").ToString()
            disk.Dispose()
            Return Res
        End Function

        ''' <summary>
        ''' Like CompGetProcessorId, keeps the SerialNumber of the last Win32_BaseBoard instance
        ''' enumerated, and returns empty when none is found.
        ''' </summary>
        Public Function CompGetMotherBoardID() As String

            On Error Resume Next
            Dim moMotherBoard As ManagementObject
            Dim moMotherBoardCollection As ManagementObjectCollection
            Dim moSearch As ManagementObjectSearcher
            Dim MotherBoardSerial As String
            MotherBoardSerial = String.Empty
            Dim Query As SelectQuery = New SelectQuery("Win32_BaseBoard")
            moSearch = New ManagementObjectSearcher(Query)
            moMotherBoardCollection = moSearch.Get()
            For Each moMotherBoard In moMotherBoardCollection
                MotherBoardSerial = moMotherBoard.Item("SerialNumber").ToString()

            Next
            Return MotherBoardSerial
        End Function
        Public Function OpenAddRemovePrograms() As Boolean
            On Error Resume Next
            ' Only the first character of the version string is read: a string starting "6." gives
            ' 6, which takes the rundll32 branch; the control.exe branch needs a first digit of 7
            ' or more.
            If Val(Left(My.Computer.Info.OSVersion, 1)) >= 7 Then
                ' Shell is called with Wait set to False, so the control panel applet opens
                ' asynchronously and the function returns at once.
                Shell("control.exe appwiz.cpl", AppWinStyle.MinimizedFocus, False)
            Else
                Shell("rundll32.exe shell32.dll,Control_RunDLL appwiz.cpl", AppWinStyle.MinimizedFocus, False)
            End If
        End Function

        ''' <summary>
        ''' The A alias makes VB marshal the strings as ANSI; lpTargetPath defaults to a null
        ''' string, which UnSubst relies on for removals.
        ''' </summary>
        Private Declare Function DefineDosDevice Lib "kernel32" Alias _
        "DefineDosDeviceA" (ByVal dwFlags As Integer, _
        ByVal lpDeviceName As String, _
        Optional ByVal lpTargetPath As String = vbNullString) _
        As Integer

        ''' <summary>
        ''' ANSI variant; VB copies the contents of the fixed-length buffer back into the String
        ''' after the call.
        ''' </summary>
        Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As String, ByVal cch As Integer) As Integer

        ''' <summary>
        ''' Fills a 255-character buffer of spaces and cuts it to the length GetWindowText reports,
        ''' so a window without a title, or a call that returns 0, gives an empty string.
        ''' </summary>
        Public Function GetComputerWindowText(ByVal vHwnd As IntPtr) As String
            On Error Resume Next
            Dim intLen As Integer
            Dim strTitle As String = Space(255)
            intLen = GetWindowText(vHwnd, strTitle, 255)
            strTitle = Left(strTitle, intLen)
            Return strTitle
        End Function

    End Class


    ''' <summary>
    ''' Produces a bitmap for one file or folder by locating it among its parent shell folder's
    ''' children and asking the shell's image extractor for a picture of DesiredSize; ThumbNail
    ''' holds the result until the next GetThumbnail call or Dispose.
    ''' </summary>
    Private Class ShellThumbnail
        Implements IDisposable

        ''' <summary>
        ''' P/Invoke entries used only inside ShellThumbnail; SHGetMalloc supplies the allocator
        ''' that frees parsed and enumerated PIDLs.
        ''' </summary>
        Private Class UnmanagedMethods
            <DllImportAttribute("shell32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, EntryPoint:="SHGetMalloc")> _
            Friend Shared Function SHGetMalloc(ByRef ppMalloc As SystemCommons.IMalloc) As Integer
            End Function

            <DllImportAttribute("shell32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, EntryPoint:="SHGetDesktopFolder")> _
            Friend Shared Function SHGetDesktopFolder(ByRef ppshf As IShellFolder) As Int32
            End Function

            <DllImportAttribute("shell32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, EntryPoint:="SHGetPathFromIDList")> _
            Friend Shared Function SHGetPathFromIDList(ByVal pidl As IntPtr, _
                                                        ByVal pszPath As Text.StringBuilder) As Int32
            End Function

            <DllImportAttribute("gdi32", CharSet:=System.Runtime.InteropServices.CharSet.Auto, EntryPoint:="DeleteObject")> _
            Friend Shared Function DeleteObject(ByVal hObject As IntPtr) As Int32
            End Function
        End Class 'UnmanagedMethods

        ''' <summary>
        ''' Flags for the image extractor's GetLocation call; only ORIGSIZE, NOBORDER and QUALITY
        ''' are combined below.
        ''' </summary>
        Private Enum EIEIFLAG

            IEIFLAG_ASYNC = &H1
            IEIFLAG_CACHE = &H2
            IEIFLAG_ASPECT = &H4
            IEIFLAG_OFFLINE = &H8
            IEIFLAG_GLEAM = &H10
            IEIFLAG_SCREEN = &H20
            IEIFLAG_ORIGSIZE = &H40
            IEIFLAG_NOSTAMP = &H80
            IEIFLAG_NOBORDER = &H100
            IEIFLAG_QUALITY = &H200

        End Enum 'EIEIFLAG

        ''' <summary>
        ''' With InterfaceIsIUnknown the methods must stay in this vtable order, because reordering
        ''' or removing one makes later calls reach the wrong native method. Apart from CompareIDs,
        ''' a failing HRESULT surfaces as a COMException.
        ''' </summary>
        <ComImport(), _
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
        Guid("000214E6-0000-0000-C000-000000000046")> _
        Private Interface IShellFolder
            Function ParseDisplayName(ByVal hwndOwner As Integer, ByVal pbcReserved As IntPtr, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszDisplayName As String, _
            ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer) As Integer

            Sub EnumObjects(ByVal hwndOwner As IntPtr, _
            <MarshalAs(UnmanagedType.U4)> ByVal grfFlags As SystemCommons.SHCONTF, _
            ByRef ppenumIDList As SystemCommons.IEnumIDList)

            Function BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, _
            ByRef riid As Guid, ByRef ppvOut As IShellFolder) As Integer

            Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, _
            ByRef riid As Guid, ByVal ppvObj As IntPtr)

            <PreserveSig()> _
            Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer

            Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByVal ppvOut As IntPtr)

            Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, _
            <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As SystemCommons.SFGAO)

            Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, _
            ByRef riid As Guid, ByRef prgfInOut As Integer, ByRef ppvOut As SystemCommons.IExtractImage)

            Function GetDisplayNameOf(ByVal pidl As IntPtr, _
            <MarshalAs(UnmanagedType.U4)> ByVal uFlags As SystemCommons.SHGDN, _
            ByVal lpName As IntPtr) As Integer

            Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, _
            <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszName As String, _
            <MarshalAs(UnmanagedType.U4)> ByVal uFlags As SystemCommons.SHCONTF, _
            ByRef ppidlOut As IntPtr)
        End Interface

        Public Sub New()
            MyBase.New()
        End Sub 'New

        ''' <summary>
        ''' The finalizer calls Dispose, so the shell allocator and the bitmap are released even
        ''' when a caller drops the object without disposing it.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Try
                Dispose()
            Finally
                MyBase.Finalize()
            End Try
        End Sub
        ''' <summary>
        ''' Width and height passed to the extractor; set it before GetThumbnail, otherwise a 0 by 0
        ''' size is requested.
        ''' </summary>
        Private _desiredSize As System.Drawing.Size
        ''' <summary>
        ''' Success is true when ThumbNail holds an image; FromSgfi is true when that image is the
        ''' fallback folder resource or shell icon rather than an extracted picture.
        ''' </summary>
        Public Structure RezultStructure
            Public FromSgfi As Boolean
            Public Success As Boolean
        End Structure

        ''' <summary>
        ''' Shell allocator obtained lazily through Allocator and released in Dispose; PIDLs from
        ''' ParseDisplayName and from the enumerator are freed through it.
        ''' </summary>
        Private alloc As SystemCommons.IMalloc = Nothing
        Private disposed As Boolean = False
        ''' <summary>
        ''' Owned by this object: GetThumbnail disposes the previous bitmap before producing a new
        ''' one, and Dispose disposes the last one.
        ''' </summary>
        Private _thumbNail As System.Drawing.Bitmap
        Public ReadOnly Property ThumbNail() As Bitmap
            Get
                Return _thumbNail
            End Get
        End Property
        Public Property DesiredSize() As Drawing.Size
            Get
                Return Me._desiredSize
            End Get
            Set(ByVal Value As Drawing.Size)
                Me._desiredSize = Value
            End Set
        End Property


        ''' <summary>
        ''' Calls SHGetMalloc on first use only; after Dispose, alloc is Nothing and disposed is
        ''' True, so the property then returns Nothing.
        ''' </summary>
        Private ReadOnly Property Allocator() As SystemCommons.IMalloc
            Get
                If Me.disposed = False AndAlso alloc Is Nothing Then

                    UnmanagedMethods.SHGetMalloc(alloc)
                End If
                Return alloc
            End Get
        End Property

        ''' <summary>
        ''' Handles one enumerated child and only extracts when the child's file name matches
        ''' fileName case-insensitively, e.g. "C:\Pics\A.JPG" and "c:\pics\a.jpg" both reduce to
        ''' "A.JPG". A non-matching child returns Success False, so GetThumbnail keeps enumerating.
        ''' </summary>
        Private Function GetThumbNailPicture(ByVal fileName As String, _
        ByVal pidl As IntPtr, ByVal item As IShellFolder, ByVal IsFolder As Boolean) As RezultStructure
            Dim currentItem As IntPtr = IntPtr.Zero
            Dim ExtractImage As SystemCommons.IExtractImage = Nothing
            Dim Rez As RezultStructure
            ' Starts True, so a matched item, or an exception thrown before the name test
            ' finishes, gets the icon fallback in Finally; only a name mismatch clears it.
            Dim DontDoSgfi As Boolean = True
            Try
                Dim HasThumbnail As Boolean = False

                If System.IO.Path.GetFileName(PathFromPidl(pidl, item)).ToUpper.Equals(System.IO.Path.GetFileName(fileName).ToUpper) Then

                    ' Requests the extractor interface for this single child-relative PIDL; a
                    ' failing HRESULT throws into the outer Catch, and the Finally fallback still
                    ' runs.
                    item.GetUIObjectOf(IntPtr.Zero, 1, _
                    pidl, New Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"), 0, _
                    ExtractImage)

                    If Not ExtractImage Is Nothing Then
                        Dim siz As New Size()
                        siz.Width = Me.DesiredSize.Width
                        siz.Height = Me.DesiredSize.Height
                        Dim location As New Text.StringBuilder(260, 260)
                        Dim priority As Integer = 0

                        Dim requestedColourDepth As Integer = 32
                        Dim flags As EIEIFLAG = EIEIFLAG.IEIFLAG_ORIGSIZE Or EIEIFLAG.IEIFLAG_NOBORDER Or EIEIFLAG.IEIFLAG_QUALITY

                        Dim flagsInt As Int32 = CType(flags, Int32)

                        Try

                            ' GetLocation must come before Extract, because it passes the
                            ' requested size, the 32-bit colour depth and the flags that Extract
                            ' then uses. A COMException from either call is swallowed, which
                            ' leaves currentItem at zero so the fallback runs.
                            ExtractImage.GetLocation(location, _
                            location.Capacity, priority, siz, _
                            requestedColourDepth, flagsInt)

                            ExtractImage.Extract(currentItem)


                        Catch comExcept As System.Runtime.InteropServices.COMException

                        End Try


                        If currentItem <> IntPtr.Zero Then
                            ' FromHbitmap copies the pixels into a managed bitmap, so the GDI
                            ' handle can be deleted in Finally without affecting _thumbNail.
                            _thumbNail = System.Drawing.Image.FromHbitmap(currentItem)
                            Rez.Success = True

                        End If

                        Runtime.InteropServices.Marshal.ReleaseComObject(ExtractImage)
                        ' Cleared so the Finally block does not release the same COM object a
                        ' second time.
                        ExtractImage = Nothing

                    End If
                Else
                    DontDoSgfi = False
                End If


            Catch ex As Exception
            Finally
                ' Every HBITMAP that Extract produced is deleted here, whether or not the managed
                ' copy succeeded.
                If currentItem <> IntPtr.Zero Then UnmanagedMethods.DeleteObject(currentItem)
                If Not ExtractImage Is Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(ExtractImage)
                ' Falls back only when the item matched (or the name test did not complete) and no
                ' picture was extracted: folders get the Folder resource, files get the shell's
                ' large icon for the path on disk.
                If DontDoSgfi = True Then
                    If Rez.Success = False Then
                        If IsFolder Then

                            Me._thumbNail = My.Resources.Folder
                        Else
                            Me._thumbNail = SystemImageListManager.GetDefaultImageFromFileDisk(fileName, False)
                        End If
                        If Not Me._thumbNail Is Nothing Then
                            Rez.Success = True
                            Rez.FromSgfi = True
                        End If
                    End If
                End If
            End Try


            Return Rez
        End Function


        ''' <summary>
        ''' Parses the item's parent folder (or the whole path for a "::{" namespace path) from the
        ''' desktop, binds to it, then enumerates its children one PIDL at a time, passing each to
        ''' GetThumbNailPicture until one succeeds. Returns a default RezultStructure (Success
        ''' False) for an empty path or when the desktop folder cannot be obtained.
        ''' </summary>
        Public Function GetThumbnail(ByVal she As Helper.ShellFileInfo) As RezultStructure
            If String.IsNullOrEmpty(she.Path) Then Return Nothing


            ' The previous picture is disposed first, so any bitmap obtained earlier from
            ' ThumbNail becomes unusable after this call.
            If Not (_thumbNail Is Nothing) Then
                Me._thumbNail.Dispose()
                Me._thumbNail = Nothing
            End If
            Dim MyFolder As IShellFolder = Nothing
            Dim Rez As New RezultStructure
            Try

                MyFolder = getDesktopFolder
            Catch ex As Exception
                Return Nothing
            End Try

            If Not (MyFolder Is Nothing) Then
                Dim ppbc As IntPtr = IntPtr.Zero

                Try
                    Dim pchEaten As Integer = 0
                    Dim pdwAttributes As Integer = 0

                    ' Namespace paths are parsed whole. For ordinary paths only the directory is
                    ' parsed, e.g. "C:\Pics\a.jpg" parses "C:\Pics", and the file itself is found
                    ' later by enumeration. ppbc receives the absolute PIDL.
                    If she.Path.StartsWith("::{") Then
                        MyFolder.ParseDisplayName _
                        (0, IntPtr.Zero, she.Path, pchEaten, _
                        ppbc, pdwAttributes)
                    Else
                        Dim folderpath As String = System.IO.Path.GetDirectoryName(she.Path)

                        MyFolder.ParseDisplayName _
                        (0, IntPtr.Zero, folderpath, pchEaten, _
                        ppbc, pdwAttributes)
                    End If


                Catch ex As Exception
                    Runtime.InteropServices.Marshal.ReleaseComObject(MyFolder)
                End Try
                ' A zero ppbc means parsing failed, so binding is skipped and Rez is returned with
                ' Success False.
                If Not ppbc = IntPtr.Zero Then

                    Dim csbIShellFolder As IShellFolder = Nothing

                    Try

                        ' Binds the parsed PIDL to an IShellFolder using the same interface Guid
                        ' declared on IShellFolder; each failure path below releases what it has
                        ' acquired and returns Rez unchanged.
                        MyFolder.BindToObject(ppbc, System.IntPtr.Zero, _
                        New Guid("000214E6-0000-0000-C000-000000000046"), _
                        csbIShellFolder)
                    Catch ex As Exception
                        Runtime.InteropServices.Marshal.ReleaseComObject(MyFolder)
                        Allocator.Free(ppbc)
                        Return Rez
                    End Try


                    If Not (csbIShellFolder Is Nothing) Then

                        Dim NextEnum As SystemCommons.IEnumIDList = Nothing

                        Try

                            ' Both folders and non-folders are listed, because the target can be
                            ' either.
                            csbIShellFolder.EnumObjects(IntPtr.Zero, SystemCommons.SHCONTF.FOLDERS Or SystemCommons.SHCONTF.NONFOLDERS, NextEnum)
                        Catch ex As Exception
                            Runtime.InteropServices.Marshal.ReleaseComObject(MyFolder)
                            Allocator.Free(ppbc)
                            Runtime.InteropServices.Marshal.ReleaseComObject(csbIShellFolder)
                            Return Rez
                        End Try

                        If Not NextEnum Is Nothing Then

                            Dim Nextresult As Integer = 0
                            Dim ptrMain As IntPtr = IntPtr.Zero
                            Dim NextHR As Integer = 0

                            Dim bDone As Boolean = False

                            While Not bDone

                                ' Fetches one child PIDL per call; any nonzero result, including
                                ' the end of the list, stops the loop.
                                Nextresult = NextEnum.GetNext(1, ptrMain, NextHR)

                                If Not Nextresult = 0 Then
                                    ptrMain = IntPtr.Zero
                                    bDone = True
                                Else

                                    Dim strData As String = Folders.ShellFolders.GetPathFromIntPtr(ptrMain)
                                    ' she.Path is the comparison name: the child's parsing path
                                    ' must end in the same file name for a match.
                                    Rez = GetThumbNailPicture(she.Path, ptrMain, csbIShellFolder, she.IsFolder)

                                    If Rez.Success Then
                                        bDone = True
                                    End If

                                End If

                                ' Each child PIDL is freed with the shell allocator after use,
                                ' whether it matched or not.
                                If Not ptrMain = IntPtr.Zero Then
                                    Allocator.Free(ptrMain)

                                End If

                            End While
                            Runtime.InteropServices.Marshal.ReleaseComObject(NextEnum)

                        End If

                        Runtime.InteropServices.Marshal.ReleaseComObject(csbIShellFolder)
                    End If
                    ' Frees the parsed folder PIDL after the enumerator and the bound folder have
                    ' been released.
                    Allocator.Free(ppbc)

                End If
                Runtime.InteropServices.Marshal.ReleaseComObject(MyFolder)
            End If

            Return Rez
        End Function


        ''' <summary>
        ''' Gets the child's parsing path: GetDisplayNameOf fills a STRRET in the 524-byte unmanaged
        ''' buffer, whose first four bytes are zeroed beforehand, and StrRetToBuf turns it into text
        ''' of at most 524 characters. On error, whatever path holds, possibly empty, is returned.
        ''' </summary>
        Private Function PathFromPidl(ByVal filepidl As IntPtr, ByVal MyFolder As IShellFolder) As String
            On Error Resume Next
            Dim shg As SystemCommons.SHGDN = SystemCommons.SHGDN.FORPARSING
            Dim pStr As IntPtr = Marshal.AllocCoTaskMem(524)
            Marshal.WriteInt32(pStr, 0, 0)
            Dim path As New StringBuilder(524)
            Dim hres As Integer = MyFolder.GetDisplayNameOf(filepidl, shg, pStr)

            ' StrRetToBuf also releases any string the STRRET points to, so only the buffer itself
            ' is freed afterwards.
            hres = SystemCommons.StrRetToBuf(pStr, filepidl, path, 524)
            Marshal.FreeCoTaskMem(pStr)

            Return path.ToString()
        End Function


        ''' <summary>
        ''' Returns Nothing when SHGetDesktopFolder fails, because its result code is not checked;
        ''' each call yields a new reference, which GetThumbnail releases.
        ''' </summary>
        Private ReadOnly Property getDesktopFolder() As IShellFolder
            Get
                Dim MyFolder As IShellFolder = Nothing
                Dim result As Integer = UnmanagedMethods.SHGetDesktopFolder(MyFolder)
                Return MyFolder
            End Get
        End Property

        ''' <summary>
        ''' Runs once and later calls do nothing. Afterwards ThumbNail still returns the disposed
        ''' bitmap object, and Allocator returns Nothing.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            If Not disposed Then

                If Not (alloc Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(alloc)
                End If
                alloc = Nothing

                If Not _thumbNail Is Nothing Then
                    Me._thumbNail.Dispose()
                End If
                Me.disposed = True
            End If
        End Sub



    End Class 'ShellThumbnail 

    ''' <summary>
    ''' Public front end: every PopupMenu call is delegated to one private internalShellContextMenu,
    ''' which shows the shell's own context menu for a special folder, a path or several paths and
    ''' reports a few recognised commands as ContextMenuResult.
    ''' </summary>
    Public Class ShellContextMenu

        ''' <summary>
        ''' Only the listed commands are recognised from the chosen id; any other command still runs
        ''' but is reported as NoUserFeedback, and any exception gives ContextMenuError.
        ''' </summary>
        Public Enum ContextMenuResult
            NoUserFeedback
            Cut
            Copy
            Paste
            CreateShortcut
            Delete
            Rename
            Properties
            ContextMenuError
            SharingAndSecurity
        End Enum

        ''' <summary>
        ''' Subclasses the owner window through NativeWindow only for the duration of one popup, so
        ''' messages sent to that window while the menu is open pass through WndProc below.
        ''' </summary>
        Private Class internalShellContextMenu
            Inherits NativeWindow

            ''' <summary>
            ''' Inherits SystemCommons, so its IShellFolder, IUnknown and other declarations can be
            ''' named as Win32 members next to the ones added here.
            ''' </summary>
            Private Class Win32
                Inherits SystemCommons

                Public Const ERROR_SUCCESS As Integer = 0

                Public Shared IID_IContextMenu As New Guid("{000214e4-0000-0000-c000-000000000046}")

                Public Class WM
                    Public Const CONTEXTMENU As Integer = &H7B

                    Public Const INITMENUPOPUP As Integer = &H117
                    Public Const DRAWITEM As Integer = &H2B
                    Public Const MEASUREITEM As Integer = &H2C
                End Class

                <DllImport("user32.dll", EntryPoint:="TrackPopupMenu")> _
                Public Shared Function TrackPopupMenu(ByVal hMenu As IntPtr, ByVal uFlags As UInteger, ByVal x As Integer, ByVal y As Integer, ByVal nReserved As Integer, ByVal hWnd As IntPtr, ByVal prcRect As IntPtr) As UInteger
                End Function

                <DllImport("shell32.dll", EntryPoint:="SHBindToParent")> _
                Public Shared Function SHBindToParent(ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid, <Out()> ByRef ppv As SystemCommons.IShellFolder, <Out()> ByRef ppidlLast As IntPtr) As Integer
                End Function

                <DllImport("shell32.dll", EntryPoint:="ILCreateFromPath", CharSet:=CharSet.Auto)> _
                Public Shared Function ILCreateFromPath(<MarshalAs(UnmanagedType.LPTStr)> ByVal pszPath As String) As IntPtr
                End Function

                Public Structure CMINVOKECOMMANDINFO
                    Public cbSize As Integer
                    Public fMask As Integer
                    Public hwnd As IntPtr
                    Public lpVerb As IntPtr
                    Public lpParameters As IntPtr
                    Public lpDirectory As IntPtr
                    Public nShow As Integer
                    Public dwHotKey As Integer
                    Public hIcon As IntPtr
                End Structure

                ''' <summary>
                ''' Declaring IContextMenu2 alone works because its vtable starts with the three
                ''' IContextMenu methods in this order, followed by HandleMenuMsg; the PreserveSig
                ''' methods return their HRESULT instead of throwing.
                ''' </summary>
                <ComImport(), _
                InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
                Guid("000214F4-0000-0000-c000-000000000046")> _
                Public Interface IContextMenu2
                    <PreserveSig()> _
                    Function QueryContextMenu( _
                    ByVal hMenu As IntPtr, _
                    ByVal indexMenu As UInteger, _
                    ByVal idCmdFirst As UInteger, _
                    ByVal idCmdLast As UInteger, _
                    ByVal uFlags As UInteger) As Integer

                    <PreserveSig()> _
                    Function InvokeCommand( _
                    ByRef pici As Win32.CMINVOKECOMMANDINFO) As Integer

                    Sub GetCommandString(ByVal idCmd As UInteger, ByVal uFlags As UInteger, ByRef pwReserved As Integer, ByVal commandstring As IntPtr, ByVal cch As UInteger)

                    <PreserveSig()> _
                    Function HandleMenuMsg(ByVal uMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

                End Interface

            End Class


            ''' <summary>
            ''' Kept after the menu closes so WndProc can forward menu messages while TrackPopupMenu
            ''' runs; released and replaced at the start of the next popup.
            ''' </summary>
            Private contextMenu2 As Win32.IContextMenu2

            ''' <summary>
            ''' All three overloads hook parent with AssignHandle before the menu is shown and
            ''' release it afterwards, so parent's messages reach WndProc only while the menu runs.
            ''' </summary>
            Public Function PopupMenu(ByVal specialFolder As Environment.SpecialFolder, ByVal parent As IntPtr) As ContextMenuResult
                AssignHandle(parent)
                ' GetFolderPointerDirectly supplies the absolute PIDL of the special folder.
                Dim result As ContextMenuResult = PopupContextMenu(Folders.ShellFolders.GetFolderPointerDirectly(parent, specialFolder), parent)
                ReleaseHandle()
                Return result
            End Function

            Public Function PopupMenu(ByVal path As String, ByVal parent As IntPtr) As ContextMenuResult
                AssignHandle(parent)
                ' ILCreateFromPath returns IntPtr.Zero for a path it cannot resolve;
                ' PopupContextMenu skips zero PIDLs, and when nothing binds, the call ends as
                ' ContextMenuError.
                Dim result As ContextMenuResult = PopupContextMenu(Win32.ILCreateFromPath(path), parent)
                ReleaseHandle()
                Return result
            End Function

            ''' <summary>
            ''' Several paths share one menu; each is converted to a PIDL in list order.
            ''' </summary>
            Public Function PopupMenu(ByVal paths As Collections.Generic.List(Of String), ByVal parent As IntPtr) As ContextMenuResult
                AssignHandle(parent)

                Dim pidls As New Generic.List(Of IntPtr)
                For Each path As String In paths
                    pidls.Add(Win32.ILCreateFromPath(path))
                Next

                Dim result As ContextMenuResult = PopupContextMenu(pidls.ToArray, parent)
                ReleaseHandle()
                Return result
            End Function

            Private Function PopupContextMenu(ByVal pidl As IntPtr, ByVal parent As IntPtr) As ContextMenuResult
                Return PopupContextMenu(New IntPtr() {pidl}, parent)
            End Function

            ''' <summary>
            ''' Binds each PIDL to its parent folder with SHBindToParent and collects the
            ''' child-relative last ids. parentFolder is overwritten on each bind, so GetUIObjectOf
            ''' is called on the last bound parent with all collected ids, and the items are
            ''' expected to share that parent.
            ''' </summary>
            Private Function PopupContextMenu(ByVal pidls() As IntPtr, ByVal parent As IntPtr) As ContextMenuResult
                Dim Result As New ContextMenuResult
                Result = ContextMenuResult.NoUserFeedback

                Dim contextMenu As New ContextMenu()
                Dim parentsArray As New List(Of IntPtr)
                Dim parentFolder As Win32.IShellFolder = Nothing

                Try

                    For Each pidl As IntPtr In pidls
                        Dim ret As Int32 = 0
                        Dim ppidlLast As IntPtr = IntPtr.Zero


                        If pidl <> IntPtr.Zero Then

                            ' The Guid matches the IShellFolder interface id; ppidlLast points
                            ' into pidl rather than being a separate allocation.
                            ret = Win32.SHBindToParent(pidl, New Guid("{000214E6-0000-0000-C000-000000000046}"), parentFolder, ppidlLast)
                            If ret = 0 AndAlso parentFolder IsNot Nothing Then
                                parentsArray.Add(ppidlLast)
                            End If
                        End If
                    Next

                    Dim parents As IntPtr() = parentsArray.ToArray
                    Dim rgfReserved As Int32 = 0
                    Dim iid As Guid = Win32.IID_IContextMenu

                    Dim menuObject As SystemCommons.IUnknown = Nothing


                    'now get the IContextMenu2 instance

                    parentFolder.GetUIObjectOf(IntPtr.Zero, parents.Length, parents, iid, rgfReserved, menuObject)

                    If Not Me.contextMenu2 Is Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(Me.contextMenu2)
                        Me.contextMenu2 = Nothing
                    End If

                    ' TryCast leaves contextMenu2 Nothing when the returned object lacks
                    ' IContextMenu2; then no menu is shown and NoUserFeedback is returned.
                    Me.contextMenu2 = TryCast(menuObject, Win32.IContextMenu2)

                    If Not Me.contextMenu2 Is Nothing Then

                        ' The menu opens at the current mouse position, and holding Shift at that
                        ' moment changes the flags handed to QueryContextMenu.
                        Dim pt As Point = Control.MousePosition
                        Dim QCM_Flag As UInteger
                        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                            QCM_Flag = &H100UI
                        Else
                            QCM_Flag = 0UI
                        End If

                        ' Fills the native menu of the WinForms ContextMenu with command ids from
                        ' 1 to &HFFFF; starting at 1 keeps 0 free to mean that nothing was chosen.
                        Me.contextMenu2.QueryContextMenu(contextMenu.Handle, 0UI, 1UI, &HFFFFUI, QCM_Flag)

                        ' The return value is taken as the chosen command id, 0 when the user
                        ' dismissed the menu; while the menu is shown, menu messages go through
                        ' WndProc.
                        Dim idCmd As UInteger = Win32.TrackPopupMenu(contextMenu.Handle, &H100UI, pt.X, pt.Y, 0, parent, IntPtr.Zero)
                        If idCmd <> 0 Then

                            Dim cmi As New Win32.CMINVOKECOMMANDINFO()
                            cmi.cbSize = Marshal.SizeOf(cmi)
                            cmi.fMask = 0
                            cmi.hwnd = Me.Handle
                            ' Converts the menu id back to the handler's offset by subtracting
                            ' idCmdFirst (1) and keeping the low 16 bits, e.g. id 26 becomes verb
                            ' offset 25.
                            cmi.lpVerb = CType(idCmd - 1L And &HFFFFL, IntPtr)
                            cmi.lpParameters = IntPtr.Zero
                            cmi.lpDirectory = IntPtr.Zero
                            cmi.nShow = 1
                            cmi.dwHotKey = 0
                            cmi.hIcon = IntPtr.Zero
                            ' Runs the chosen command with the hooked owner window as hwnd and
                            ' nShow set to 1.
                            Me.contextMenu2.InvokeCommand(cmi)

                        End If

                        ' Maps raw menu ids to results after the command has already run, e.g. id
                        ' 26 reports Copy; ids not listed keep NoUserFeedback.
                        Select Case idCmd
                            Case 0
                                Result = ContextMenuResult.NoUserFeedback
                            Case 25
                                Result = ContextMenuResult.Cut
                            Case 26
                                Result = ContextMenuResult.Copy
                            Case 27
                                Result = ContextMenuResult.Paste
                            Case 17
                                Result = ContextMenuResult.CreateShortcut
                            Case 18
                                Result = ContextMenuResult.Delete
                            Case 19
                                Result = ContextMenuResult.Rename
                            Case 20
                                Result = ContextMenuResult.Properties
                            Case 94
                                Result = ContextMenuResult.SharingAndSecurity
                        End Select


                    End If
                Catch ex As Exception
                    Result = ContextMenuResult.ContextMenuError
                Finally

                    ' Only the last bound parent folder is released here; contextMenu2 stays alive
                    ' until the next popup replaces it.
                    If Not (parentFolder Is Nothing) Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(parentFolder)
                        parentFolder = Nothing
                    End If

                    ' Disposing the WinForms ContextMenu destroys the native menu that the shell
                    ' filled.
                    If Not contextMenu Is Nothing Then contextMenu.Dispose()

                End Try
                Return Result

            End Function

            ''' <summary>
            ''' Menu setup and owner-draw messages go to the shell's HandleMenuMsg and are not
            ''' passed on, so shell submenus can draw themselves; exceptions there are ignored.
            ''' WM_CONTEXTMENU is swallowed, and all other messages reach the window's normal
            ''' procedure.
            ''' </summary>
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Select Case m.Msg
                    Case Win32.WM.INITMENUPOPUP, Win32.WM.DRAWITEM, Win32.WM.MEASUREITEM
                        If Not Me.contextMenu2 Is Nothing Then
                            Try
                                Me.contextMenu2.HandleMenuMsg(m.Msg, m.WParam, m.LParam)
                            Catch ex As Exception
                            End Try
                        End If
                    Case Win32.WM.CONTEXTMENU
                    Case Else
                        MyBase.WndProc(m)
                End Select
            End Sub

        End Class

        ''' <summary>
        ''' One internal instance per ShellContextMenu, so successive popups reuse it and replace
        ''' its contextMenu2.
        ''' </summary>
        Private iscm As New internalShellContextMenu

        Public Function PopupMenu(ByVal specialFolder As Environment.SpecialFolder, ByVal parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(specialFolder, parent)
        End Function

        Public Function PopupMenu(ByVal path As String, ByVal parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(path, parent)
        End Function

        Public Function PopupMenu(ByVal paths As Collections.Generic.List(Of String), ByVal parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(paths, parent)
        End Function

    End Class 'ShellContextMenu

    ''' <summary>
    ''' Shared helpers around the shell's system image lists: handles for the small and large lists
    ''' obtained once, icon indexes and icons for paths, and assignment of those lists to ListView
    ''' and TreeView controls.
    ''' </summary>
    Public Class SystemImageListManager
        'things from commctrl.h

        Private Const LVS_SHAREIMAGELISTS As Integer = &H40 'listview doesn't destroy our imagelist
        Private Const LVFIRST As Integer = &H1000 'listview messages
        ''' <summary>
        ''' &amp;H1000 + 3 = &amp;H1003, the ListView message that sets one of its image lists;
        ''' wParam selects the slot (LVSIL_NORMAL or LVSIL_SMALL).
        ''' </summary>
        Private Const LVSETIMAGELIST As Integer = (LVFIRST + 3)
        Private Const LVSIL_NORMAL As Integer = 0
        Private Const LVSIL_SMALL As Integer = 1
        Private Const LVSIL_STATE As Integer = 2
        Private Const TV_FIRST As Integer = &H1100 'treeview messages
        ''' <summary>
        ''' &amp;H1100 + 9 = &amp;H1109, the TreeView message that sets an image list; wParam picks
        ''' TVSIL_NORMAL or TVSIL_STATE.
        ''' </summary>
        Private Const TVSETIMAGELIST As Integer = (TV_FIRST + 9)
        Private Const TVSIL_NORMAL As Integer = 0
        Private Const TVSIL_STATE As Integer = 2
        Private Shared mCnt As Integer
        Private Shared bCnt As Integer
        Public Shared ThumbIcon As System.Drawing.Icon
        Private Shared Initialized As Boolean = False
        ''' <summary>
        ''' Zero until Initializer runs; hSmallImageList and hLargeImageList return these raw
        ''' handles without calling Initializer, so read them only after a method that initialises.
        ''' </summary>
        Private Shared smImgList As System.IntPtr = IntPtr.Zero
        Private Shared lgImgList As System.IntPtr = IntPtr.Zero
        Private Shared Table As New System.Collections.Hashtable(128)
        Private Shared Mutex As New System.Threading.Mutex

        Public Shared ImgList As New System.Windows.Forms.ImageList


        Public Shared ReadOnly Property hSmallImageList() As IntPtr
            Get
                Return smImgList
            End Get
        End Property

        Public Shared ReadOnly Property hLargeImageList() As IntPtr
            Get
                Return lgImgList
            End Get
        End Property

        Private Declare Function ImageList_GetIcon Lib "comctl32" (ByVal himl As IntPtr, ByVal i As Integer, ByVal flags As Integer) As IntPtr


        ''' <summary>
        ''' Loads both system image list handles once: SHGetFileInfo with SYSICONINDEX returns the
        ''' list handle itself, and USEFILEATTRIBUTES lets the ".txt" name be used without any file
        ''' existing. Under On Error Resume Next, Initialized becomes True even if a call failed, so
        ''' a zero handle would then stay for the rest of the process.
        ''' </summary>
        Private Shared Sub Initializer()
            On Error Resume Next
            'we just want one instance of our system image lists
            If Initialized Then Exit Sub
            'get the system image list
            Dim uFlags As Int32 = SystemCommons.SHGFI.USEFILEATTRIBUTES Or SystemCommons.SHGFI.SYSICONINDEX Or SystemCommons.SHGFI.SMALLICON
            Dim fi As New SystemCommons.SHFILEINFO

            smImgList = SystemCommons.SHGetFileInfo(".txt", _
            SystemCommons.FILE_ATTRIBUTE_NORMAL, _
            fi, SystemCommons.cbFileInfo, uFlags)


            uFlags = SystemCommons.SHGFI.USEFILEATTRIBUTES Or SystemCommons.SHGFI.SYSICONINDEX Or SystemCommons.SHGFI.LARGEICON
            lgImgList = SystemCommons.SHGetFileInfo(".txt", _
            SystemCommons.FILE_ATTRIBUTE_NORMAL, _
            fi, SystemCommons.cbFileInfo, uFlags)

            Initialized = True
        End Sub
        ''' <summary>
        ''' Returns the system image list index for the name's type without touching the disk
        ''' (USEFILEATTRIBUTES), so a non-existent "x.pdf" still yields the index for its extension;
        ''' returns 0 when SHGetFileInfo fails.
        ''' </summary>
        Public Shared Function IconIndexFromFileAttr( _
        ByVal FileName As String, Optional ByVal smallIcon As Boolean = False) As Integer
            On Error Resume Next
            Dim flags As Integer
            Dim cbFileInfo As Integer
            Dim fi As New SystemCommons.SHFILEINFO

            cbFileInfo = System.Runtime.InteropServices.Marshal.SizeOf(fi.GetType)
            Dim res As New System.IntPtr

            If smallIcon Then
                flags = SystemCommons.SHGFI.USEFILEATTRIBUTES Or _
                SystemCommons.SHGFI.SYSICONINDEX Or _
                SystemCommons.SHGFI.SMALLICON

                res = SystemCommons.SHGetFileInfo( _
                FileName, 0, _
                fi, cbFileInfo, flags)
            Else
                flags = SystemCommons.SHGFI.USEFILEATTRIBUTES Or _
                SystemCommons.SHGFI.SYSICONINDEX Or _
                SystemCommons.SHGFI.LARGEICON

                res = SystemCommons.SHGetFileInfo( _
                FileName, 0, _
                fi, cbFileInfo, flags)
            End If

            If res.Equals(IntPtr.Zero) Then
                IconIndexFromFileAttr = 0
            Else
                IconIndexFromFileAttr = fi.iIcon
            End If

        End Function

        ''' <summary>
        ''' Same as IconIndexFromFileAttr but without USEFILEATTRIBUTES, so the shell inspects the
        ''' real file or folder and can return an item-specific icon; a missing path makes
        ''' SHGetFileInfo fail, and 0 is returned.
        ''' </summary>
        Public Shared Function IconIndexFromFileDisk(ByVal FileName As String, _
            Optional ByVal smallIcon As Boolean = False) As Integer
            On Error Resume Next
            Dim flags As Integer
            Dim cbFileInfo As Integer
            Dim fi As New SystemCommons.SHFILEINFO

            cbFileInfo = System.Runtime.InteropServices.Marshal.SizeOf(fi.GetType)
            Dim res As System.IntPtr

            If smallIcon Then
                flags = SystemCommons.SHGFI.SYSICONINDEX Or _
                SystemCommons.SHGFI.SMALLICON

                res = SystemCommons.SHGetFileInfo( _
                FileName, 0, _
                fi, cbFileInfo, flags)
            Else


                flags = SystemCommons.SHGFI.SYSICONINDEX Or _
                SystemCommons.SHGFI.LARGEICON

                res = SystemCommons.SHGetFileInfo( _
                FileName, 0, _
                fi, cbFileInfo, flags)
            End If

            If res.Equals(IntPtr.Zero) Then
                IconIndexFromFileDisk = 0
            Else
                IconIndexFromFileDisk = fi.iIcon
            End If


        End Function


        ''' <summary>
        ''' Initializer runs first so the list handles are loaded. ImageList_GetIcon creates a new
        ''' icon handle, which is cloned into a managed Icon and then destroyed. Returns Nothing if
        ''' making the managed copy throws.
        ''' </summary>
        Public Shared Function GetIconFromSysImageList(ByVal Index As Integer, _
        Optional ByVal smallIcon As Boolean = False) As System.Drawing.Icon
            On Error Resume Next
            Initializer()
            Dim icn As System.Drawing.Icon = Nothing
            Dim ptrIcn As System.IntPtr = IntPtr.Zero

            If smallIcon Then

                ptrIcn = ImageList_GetIcon(smImgList, Index, 0)
            Else

                ptrIcn = ImageList_GetIcon(lgImgList, Index, 0)
            End If

            If Not IsNothing(ptrIcn) Then
                icn = CType(System.Drawing.Icon.FromHandle(ptrIcn).Clone, System.Drawing.Icon)
                SystemCommons.DestroyIcon(ptrIcn)
            End If

            Return icn

        End Function

        ''' <summary>
        ''' Asks SHGetFileInfo for the real item's icon (ICON plus a size flag); the returned icon
        ''' handle belongs to the caller, so it is copied into a Bitmap and then destroyed. If
        ''' FromHicon throws, bmp stays Nothing and Nothing is returned.
        ''' </summary>
        Public Shared Function GetDefaultImageFromFileDisk( _
        ByVal FileName As String, ByVal SmallIcon As Boolean) As Bitmap
            On Error Resume Next
            Dim SHFI As New SystemCommons.SHFILEINFO
            Dim SHFI_Size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SHFI)
            If SmallIcon Then
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, _
                System.Runtime.InteropServices.Marshal.SizeOf(SHFI), _
               SystemCommons.SHGFI.SMALLICON Or SystemCommons.SHGFI.ICON)
            Else
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, _
                System.Runtime.InteropServices.Marshal.SizeOf(SHFI), _
                SystemCommons.SHGFI.LARGEICON Or SystemCommons.SHGFI.ICON)

            End If
            Dim bmp As Bitmap = Bitmap.FromHicon(SHFI.hIcon)
            SystemCommons.DestroyIcon(SHFI.hIcon)
            Return bmp
        End Function
        ''' <summary>
        ''' New Icon(source, 16, 16) or (source, 32, 32) builds a managed icon of that size from the
        ''' shell's handle before the handle is destroyed; if any step throws, the function returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetDefaultIconFromFileDisk( _
ByVal FileName As String, ByVal SmallIcon As Boolean) As Icon
            On Error Resume Next
            Dim SHFI As New SystemCommons.SHFILEINFO
            Dim SHFI_Size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SHFI)
            If SmallIcon Then
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, SHFI_Size, _
SystemCommons.SHGFI.SMALLICON Or SystemCommons.SHGFI.ICON)
                GetDefaultIconFromFileDisk = New Icon(Icon.FromHandle(SHFI.hIcon), 16, 16)
            Else
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, SHFI_Size, _
SystemCommons.SHGFI.LARGEICON Or SystemCommons.SHGFI.ICON)
                GetDefaultIconFromFileDisk = New Icon(Icon.FromHandle(SHFI.hIcon), 32, 32)
            End If
            SystemCommons.DestroyIcon(SHFI.hIcon)

        End Function

        ''' <summary>
        ''' Attribute-based twin of GetDefaultImageFromFileDisk: with USEFILEATTRIBUTES the icon
        ''' comes from the name's extension alone, so it works for paths that do not exist on disk,
        ''' such as entries inside archives.
        ''' </summary>
        Public Shared Function GetDefaultImageFromFileAttr( _
                ByVal FileName As String, ByVal SmallIcon As Boolean) As Bitmap
            On Error Resume Next
            Dim SHFI As New SystemCommons.SHFILEINFO
            Dim SHFI_Size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SHFI)
            If SmallIcon Then
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, _
System.Runtime.InteropServices.Marshal.SizeOf(SHFI), _
SystemCommons.SHGFI.SMALLICON Or SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.USEFILEATTRIBUTES)
            Else
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, _
System.Runtime.InteropServices.Marshal.SizeOf(SHFI), _
SystemCommons.SHGFI.LARGEICON Or SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.USEFILEATTRIBUTES)
            End If
            Dim bmp As Bitmap = Bitmap.FromHicon(SHFI.hIcon)
            SystemCommons.DestroyIcon(SHFI.hIcon)
            Return bmp
        End Function

        ''' <summary>
        ''' Same lookup as GetDefaultImageFromFileAttr, returned as an Icon instead of a Bitmap.
        ''' </summary>
        Public Shared Function GetDefaultIconFromFileAttr( _
                ByVal FileName As String, ByVal SmallIcon As Boolean) As Icon
            On Error Resume Next
            Dim SHFI As New SystemCommons.SHFILEINFO
            Dim SHFI_Size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(SHFI)
            If SmallIcon Then
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, SHFI_Size, _
SystemCommons.SHGFI.SMALLICON Or SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.USEFILEATTRIBUTES)
            Else
                SystemCommons.SHGetFileInfo(FileName, 0, SHFI, SHFI_Size, _
SystemCommons.SHGFI.LARGEICON Or SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.USEFILEATTRIBUTES)
            End If
            ' Clone copies the icon, so the handle can be destroyed right after.
            GetDefaultIconFromFileAttr = CType(Icon.FromHandle(SHFI.hIcon).Clone, Icon)
            SystemCommons.DestroyIcon(SHFI.hIcon)

        End Function


        ''' <summary>
        ''' With ForSystemImages, the small and normal slots both receive the shared system lists;
        ''' otherwise only the normal slot gets ImgListHandle and the small slot is left unchanged.
        ''' </summary>
        Public Shared Sub SetListViewImageList(ByVal listView As ListView, _
        ByVal ForSystemImages As Boolean, _
        ByVal ImgListHandle As IntPtr)
            On Error Resume Next

            Initializer()
            If ForSystemImages Then
                SystemCommons.SendMessage(listView.Handle, LVSETIMAGELIST, CType(LVSIL_SMALL, IntPtr), smImgList)
                SystemCommons.SendMessage(listView.Handle, LVSETIMAGELIST, CType(LVSIL_NORMAL, IntPtr), lgImgList)
            Else
                SystemCommons.SendMessage(listView.Handle, LVSETIMAGELIST, CType(LVSIL_NORMAL, IntPtr), ImgListHandle)
            End If

        End Sub


        ''' <summary>
        ''' Always hands over the small system list; forStateImages only chooses whether it fills
        ''' the normal slot or the state slot.
        ''' </summary>
        Public Shared Sub SetTreeViewImageList(ByVal treeView As TreeView, _
        ByVal forStateImages As Boolean)
            On Error Resume Next
            Initializer()
            Dim viewIL As Integer = TVSIL_NORMAL
            If forStateImages Then
                viewIL = TVSIL_STATE
            End If
            SystemCommons.SendMessage(treeView.Handle, TVSETIMAGELIST, CType(viewIL, IntPtr), smImgList)

        End Sub
        ''' <summary>
        ''' Wraps the path in a ShellFileInfo with every other field at its default (not a folder,
        ''' disk or archive) and asks for the medium size.
        ''' </summary>
        Public Shared Function GetThumbnailKnownFile(ByVal vPath As String) As Bitmap
            On Error Resume Next
            Return GetThumbnail(New Helper.ShellFileInfo With {.Path = vPath})
        End Function

        ''' <summary>
        ''' Chooses between two strategies. When OS reports WinXP or the item is an archive entry,
        ''' it uses bundled resources, drive icons or a ShellThumbnail extraction; otherwise it asks
        ''' the Windows API Code Pack ShellObject for a thumbnail at GetLargeSize 0, 1 or 2 (medium,
        ''' large, extra large). OS is only WinXP if its setter has run on such a system. When a
        ''' ShellObject is found, any other GetLargeSize value returns Nothing.
        ''' </summary>
        Public Shared Function GetThumbnail(ByVal she As Helper.ShellFileInfo, Optional ByVal GetLargeSize As Byte = 0) As Drawing.Bitmap

            On Error Resume Next

            If MyComputer.OS = MyComputer.KomputerSystem.WinXP Or she.IsArchiveFile Then
                Dim ThumbExtension As String
                ' Archive entries and UNC paths (starting "\\") get resource images without
                ' touching the file: disks get the network image, folders the folder image,
                ' archive files an extension-based icon. A UNC file that is not an archive entry
                ' falls through to the checks below.
                If she.IsArchiveFile Or she.Path.StartsWith("\\") Then
                    If she.IsDisk Then
                        Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Network48)
                    End If
                    If she.IsFolder Then
                        Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Folder)
                    Else
                        If she.IsArchiveFile Then
                            Return New Bitmap(GetDefaultImageFromFileAttr(she.Path, False))
                        End If
                    End If
                End If
                ' Namespace items are matched by display name case-insensitively, e.g. "Recycle
                ' Bin" selects the Recycle resource; unmatched names get the generic folder or
                ' file image.
                If she.Path.StartsWith("::{") Then
                    Select Case LCase(she.DisplayName)
                        Case "computer"
                            Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Computer)
                        Case "libraries"
                            Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Libs)
                        Case "homegroup"
                            Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.HomeGroup)
                        Case "network"
                            Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.NetworkComputer)
                        Case "recycle bin"
                            Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Recycle)
                        Case Else
                            If she.IsFolder Then
                                Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.Folder)
                            Else
                                Return GaltaRel.Picture.PictureEdit.MakeTransp(My.Resources.File)
                            End If

                    End Select
                End If
                If she.IsDisk Then
                    ' Data2 must hold a System.IO.DriveInfo for disk items; otherwise the cast
                    ' throws, On Error Resume Next skips it, and execution goes on to the
                    ' ShellThumbnail path.
                    Return Drives.GetDiskDefaultIcon(DirectCast(she.Data2, System.IO.DriveInfo).DriveType, she.Path)
                End If

                Dim thumb As New ShellThumbnail
                ' The extractor is asked for a picture 80 pixels wide by 100 high.
                thumb.DesiredSize = New Drawing.Size(80, 100)
                Dim rez As ShellThumbnail.RezultStructure = thumb.GetThumbnail(she)

                ' New Bitmap copies the picture, so Bm stays valid after the ShellThumbnail's own
                ' bitmap is disposed by its finalizer; if no picture was produced, the copy
                ' throws, Bm stays Nothing and Nothing is returned.
                Dim Bm As New Bitmap(thumb.ThumbNail)

                ThumbExtension = LCase(System.IO.Path.GetExtension(she.Path))
                ' Extracted folder pictures, and any other item whose extension occurs in
                ' ".gif.png.lnk", get the default transparent colour. InStr with an empty search
                ' string returns 1, so an item without an extension also passes that test.
                If Not rez.FromSgfi And she.IsFolder Then
                    Bm.MakeTransparent()
                Else
                    If InStr(".gif.png.lnk", ThumbExtension, CompareMethod.Text) > 0 Then
                        Bm.MakeTransparent()

                    End If


                End If

                thumb = Nothing
                Return Bm


            Else
                ' If FromParsingName throws, On Error Resume Next leaves shFile as Nothing, and
                ' the bundled folder or file image is returned.
                Dim shFile As ShellObject = ShellObject.FromParsingName(she.Path)
                If shFile Is Nothing Then
                    If she.IsFolder Then
                        GetThumbnail = My.Resources.Folder
                    Else
                        GetThumbnail = My.Resources.File
                    End If
                Else
                    Dim extension As String = LCase(System.IO.Path.GetExtension(she.Path))
                    ' Items with an extension get a type-specific treatment; items without one,
                    ' such as folders, always go through MakeTransp at the chosen size.
                    If extension > "" Then
                        Select Case GetLargeSize
                            Case 0
                                ' A missing medium thumbnail sets the resource image, but the
                                ' conversions below still run; when one of them throws, On Error
                                ' Resume Next skips its assignment and the resource image is
                                ' returned.
                                If shFile.Thumbnail.MediumBitmap Is Nothing Then
                                    If she.IsFolder Then
                                        GetThumbnail = My.Resources.Folder
                                    Else
                                        GetThumbnail = My.Resources.File

                                    End If
                                End If
                                ' Checks run in a fixed order: video extensions are copied
                                ' unchanged, then extensions listed in Options.RenderedThumbnails
                                ' go through MakeTranspForSquare, then common image types are
                                ' copied unchanged, and anything else goes through MakeTransp.
                                ' InStr matches substrings, e.g. ".png" is found in the image
                                ' list, and so is ".jp".
                                If InStr(".mpg.mpeg.asf.avi.wmv", extension, CompareMethod.Text) > 0 Then
                                    GetThumbnail = New Bitmap(shFile.Thumbnail.MediumBitmap)
                                Else
                                    If InStr(Options.RenderedThumbnails, extension, CompareMethod.Text) > 0 Then
                                        GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTranspForSquare(shFile.Thumbnail.MediumBitmap)
                                    Else
                                        If InStr(".jpg.jpeg.gif.bmp.png.tif", extension, CompareMethod.Text) > 0 Then
                                            GetThumbnail = New Bitmap(shFile.Thumbnail.MediumBitmap)
                                        Else
                                            GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.MediumBitmap)

                                        End If
                                    End If
                                End If
                            ' Same order of checks as case 0, using the large thumbnail and
                            ' without the missing-thumbnail fallback.
                            Case 1
                                If InStr(".mpg.mpeg.asf.avi.wmv", extension, CompareMethod.Text) > 0 Then
                                    GetThumbnail = New Bitmap(shFile.Thumbnail.LargeBitmap)
                                Else
                                    If InStr(Options.RenderedThumbnails, extension, CompareMethod.Text) > 0 Then
                                        GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTranspForSquare(shFile.Thumbnail.LargeBitmap)
                                    Else
                                        If InStr(".jpg.jpeg.gif.bmp.png.tif", extension, CompareMethod.Text) > 0 Then
                                            GetThumbnail = New Bitmap(shFile.Thumbnail.LargeBitmap)
                                        Else
                                            GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.LargeBitmap)
                                        End If
                                    End If
                                End If
                            ' Same order again, using the extra-large thumbnail.
                            Case 2
                                If InStr(".mpg.mpeg.asf.avi.wmv", extension, CompareMethod.Text) > 0 Then
                                    GetThumbnail = New Bitmap(shFile.Thumbnail.ExtraLargeBitmap)
                                Else
                                    If InStr(Options.RenderedThumbnails, extension, CompareMethod.Text) > 0 Then
                                        GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTranspForSquare(shFile.Thumbnail.ExtraLargeBitmap)
                                    Else
                                        If InStr(".jpg.jpeg.gif.bmp.png.tif", extension, CompareMethod.Text) > 0 Then
                                            GetThumbnail = New Bitmap(shFile.Thumbnail.ExtraLargeBitmap)
                                        Else
                                            GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.ExtraLargeBitmap)
                                        End If
                                    End If
                                End If

                        End Select

                    Else
                        Select Case GetLargeSize
                            Case 0
                                GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.MediumBitmap)
                            Case 1
                                GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.LargeBitmap)
                            Case 2
                                GetThumbnail = GaltaRel.Picture.PictureEdit.MakeTransp(shFile.Thumbnail.ExtraLargeBitmap)

                        End Select

                    End If

                    ' Disposes the ShellObject once the result has been built from its thumbnail.
                    shFile.Dispose()


                End If


            End If
        End Function

    End Class

End Class
