' Folder helpers for a Windows shell program: creating folders, testing whether a path is a folder
' and can be reached, checking access rules, and translating between shell special-folder ids,
' '::{GUID}' parsing names, display names and real paths. CreateNewFolder relies on IsAccessible
' before it creates anything, and both IsFolder and IsAccessible treat '::{' paths as virtual
' shell locations rather than disk paths. The nested ShellFolders class wraps shell32 calls, and
' GUIDToPath chains GUIDToCLSID, CLSIDtoPath and GuidToLiteral. It also keeps one shared
' SpecFoldersTable that PopulateSpecFoldersTable fills once through AddFoldersHelper, and
' FindSpecFolder fills it on demand before searching it by display name. Option Compare Text makes
' every '=', '>' and Select Case on strings in this file case-insensitive, while .Equals and
' StartsWith calls keep their own case-sensitive rules.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.WindowsAPICodePack.Shell
''' <summary>
''' Class containing routines for managing folders
''' </summary>
Public Class Folders

    ''' <summary>
    ''' ANSI entry point of shlwapi; it returns zero when the path is not a directory and nonzero
    ''' otherwise, and IsFolder reads that value differently for UNC and local paths.
    ''' </summary>
    Private Declare Function PathIsDirectory Lib "shlwapi" Alias "PathIsDirectoryA" (ByVal pszPath As String) As Integer

    ''' <summary>
    ''' Creates a uniquely named 'New Folder' under BaseFolderPath and returns the created path in
    ''' ReturnString with Succes and Proceed set; every early exit returns a result with none of
    ''' these filled in.
    ''' </summary>
    Public Shared Function CreateNewFolder(ByVal BaseFolderPath As String) As Helper.ActionResults
        ' With Resume Next a failing step is skipped rather than thrown, so callers see failure
        ' only through the returned result and the status event, never as an exception.
        On Error Resume Next
        Dim RaportString As Helper.ActionResults
        RaportString = Nothing

        Dim FolderName, TestFolder As String
        ' The candidate is always BaseFolderPath\New Folder, e.g. base C:\Data gives C:\Data\New
        ' Folder; the name actually created is whatever IncDirName returns for it.
        TestFolder = System.IO.Path.Combine(BaseFolderPath, "New Folder")
        FolderName = Files.MiscFileRoutines.IncDirName(TestFolder)

        ' Runs with prompts on: a missing base folder makes IsAccessible ask whether to create it,
        ' and a No, an unreachable UNC share, a CD drive or an unknown drive all end here with an
        ' empty result.
        If Folders.IsAccessible(BaseFolderPath, True) = False Then
            Return RaportString
        End If
        ' Library handling only runs when the OS check reports Windows 7; every other system goes
        ' straight to creating FolderName on disk.
        If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Then
            If Libraries.IsLibraryPath(BaseFolderPath) Then
                ' .Equals is an ordinal, case-sensitive comparison that Option Compare Text does
                ' not affect, so only an exact match of the Libraries root path takes this branch.
                If BaseFolderPath.Equals(KnownFolders.Libraries.Path) Then
                    ' No plain folder is created at the Libraries root; the user is asked
                    ' (messages 193/194, with No as the default button), Yes creates a library
                    ' through LL instead, and both answers return without a folder result.
                    If PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 193, 194, , MsgBoxStyle.YesNo Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                        Dim LL As New GaltaRel.Libraries
                        LL.CreateLibrary()
                        LL = Nothing
                        Return RaportString
                    Else : Return RaportString
                    End If
                Else
                    Dim LL As New GaltaRel.Libraries
                    ' Inside a library, FolderName is replaced by what GetDefaultSaveLocation
                    ' returns for it, so the folder is created at that returned location rather
                    ' than under the library's own path.
                    FolderName = LL.GetDefaultSaveLocation(FolderName)
                    LL = Nothing
                    ' A returned value equal to the Libraries root means there is no save location
                    ' to use; the user is informed (193/196/197) and nothing is created.
                    If FolderName.Equals(KnownFolders.Libraries.Path) Then
                        PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 193, 196, 197, MsgBoxStyle.Information)
                        Return RaportString
                    End If
                End If
            End If
        End If
        ' CreateDirectory also creates any missing parent folders; a failure is swallowed by
        ' Resume Next, so the existence check that follows is the real success test.
        My.Computer.FileSystem.CreateDirectory(FolderName)
        If My.Computer.FileSystem.DirectoryExists(FolderName) Then
            ' Status message 71 with the new path is broadcast before the result fields are filled
            ' in.
            Helper.RaiseMyEvent(Messkeys.Folder, ConnectionTypes.Status, PRIBENIXCommon.SoftFunctions.SI(Messkeys.Folder, 71), FolderName, 0, "", "", "", "", 0, 0)
            RaportString.Succes = True
            RaportString.Proceed = True
            ' ReturnString carries the final path, which can differ from the first candidate after
            ' IncDirName or the library redirect.
            RaportString.ReturnString = FolderName
            Return RaportString
        End If
        ' Reached only when the directory is still missing after the create attempt; status
        ' message 74 reports the path that failed.
        Helper.RaiseMyEvent(Messkeys.Folder, ConnectionTypes.Status, PRIBENIXCommon.SoftFunctions.SI(Messkeys.Folder, 74), FolderName, 0, "", "", "", "", 0, 0)
        Return Nothing
    End Function
    ''' <summary>
    ''' Makes sure the folder of a file or folder path exists and returns that folder path, or an
    ''' empty string when creating it threw.
    ''' </summary>
    Public Shared Function IfDirDontExistCreate(ByVal FilePath As String) As String
        ' The function name is the return variable; it is preset to the input so the result is
        ' defined before the Try, and every path below overwrites it.
        IfDirDontExistCreate = FilePath
        'If there's file of the same name in the later this action might not succeed.
        Try
            ' Any extension marks the input as a file path, so its parent folder is used:
            ' C:\Out\report.txt gives C:\Out. A folder name containing a dot, such as C:\Out\v1.0,
            ' is likewise reduced to C:\Out.
            If System.IO.Path.HasExtension(FilePath) Then
                IfDirDontExistCreate = System.IO.Path.GetDirectoryName(FilePath)
            Else
                IfDirDontExistCreate = FilePath
            End If
            If Not My.Computer.FileSystem.DirectoryExists(IfDirDontExistCreate) Then
                ' A file without extension already holding the wanted name would block
                ' CreateDirectory, so the name is first passed through IncFileName and the folder
                ' is created under the returned name, which also becomes the return value.
                If My.Computer.FileSystem.FileExists(IfDirDontExistCreate) And Not System.IO.Path.HasExtension(IfDirDontExistCreate) Then
                    IfDirDontExistCreate = Files.MiscFileRoutines.IncFileName(IfDirDontExistCreate)
                    My.Computer.FileSystem.CreateDirectory(IfDirDontExistCreate)
                Else : My.Computer.FileSystem.CreateDirectory(IfDirDontExistCreate)
                End If
            End If
        Catch ex As Exception
            ' Errors are not rethrown; they are reported as ERRORMESSAGE event 193 with the
            ' exception text, and the empty return below is the caller's only failure signal.
            Helper.RaiseMyEvent(Messkeys.Folder, PRIBENIXCommon.Helper.ConnectionTypes.ERRORMESSAGE, 193, _
                                ex.Message, 0, "", "", "", "", 0, 0)
            IfDirDontExistCreate = ""
        End Try
    End Function
    ''' <summary>
    ''' Decides whether a path should be browsed as a folder: shell parsing names count as folders,
    ''' archive files never do, and other paths are settled by PathIsDirectory or DirectoryExists.
    ''' </summary>
    Public Shared Function IsFolder(ByVal vPath As String) As Boolean
        On Error Resume Next
        'On zipped archives, the only way to determine if we're going to open an archive or a
        'subfolder path within one is to check if we are dealing with a file from the root
        'If i.e. we're no longer handling zipped archives we should just remove this part of code.
        Select Case LCase$(System.IO.Path.GetExtension(vPath))
            ' Exit Function leaves the default False, so .zip, .cab, .tib and .tar files are
            ' always treated as files to open, never as folders; LCase$ plus Option Compare Text
            ' make the match case-insensitive.
            Case ".zip", ".cab"
                Exit Function
            Case ".tib"
                Exit Function
            Case ".tar"
                Exit Function
        End Select
        ' A '::{' prefix marks a shell parsing name such as those built by CLSIDtoGUID; these have
        ' no disk directory behind them, so they are accepted without any file system check.
        If vPath.StartsWith("::{") Then
            Return True
        ElseIf vPath.StartsWith("\\") Then
            ' For UNC paths only a result of exactly 1 is taken as proof of a folder; any other
            ' value is settled by DirectoryExists.
            If PathIsDirectory(vPath) = 1 Then Return True
            If My.Computer.FileSystem.DirectoryExists(vPath) Then Return True Else : Return False
        End If
        ' Local paths: any nonzero result counts as a folder, so C:\Windows gives True while a
        ' file or a missing path gives False.
        If PathIsDirectory(vPath) = 0 Then Return False Else : Return True
    End Function
    ''' <summary>
    ''' Checks that a path can be used as a working folder; with GiveErrorInfo True it explains each
    ''' failure in a message box and may offer to create a missing folder, with False it only
    ''' answers.
    ''' </summary>
    Public Shared Function IsAccessible(ByVal vPath As String, Optional ByVal GiveErrorInfo As Boolean = True) As Boolean
        On Error Resume Next
        ' An empty path fails silently, even when messages are requested.
        If vPath = "" Then Return False
        ' UNC paths and shell parsing names are decided in this block and never reach the drive
        ' checks below; '::{' paths are accepted unconditionally.
        If vPath.StartsWith("\\") Then
            ' The share is only probed when some network interface is up; otherwise message 6 is
            ' shown without touching the share.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = True Then
                If System.IO.Directory.Exists(vPath) = False Then
                    If GiveErrorInfo = True Then PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 4, vPath, , MsgBoxStyle.Information)
                    Return False
                Else : Return True
                End If
            Else
                If GiveErrorInfo = True Then PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 6, , , MsgBoxStyle.Information)
                Return False
            End If
        ElseIf vPath.StartsWith("::{") Then : Return True
        End If
        ' The drive is built from the path root, e.g. C:\Temp gives C:\. A root that cannot form a
        ' DriveInfo, such as the empty root of a relative path, makes the constructor fail; Resume
        ' Next then leaves VDrive Nothing and the next branch reports message 74.
        Dim VDrive As New System.IO.DriveInfo(System.IO.Path.GetPathRoot(vPath))
        If VDrive Is Nothing Then
            If GiveErrorInfo = True Then PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 74, vPath, , MsgBoxStyle.Critical)
            Return False
        Else
            Select Case VDrive.DriveType
                ' Drives of unknown type or without a root directory fail with message 74.
                Case IO.DriveType.Unknown, IO.DriveType.NoRootDirectory
                    If GiveErrorInfo = True Then PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 74, vPath, , MsgBoxStyle.Critical)
                    Return False
                ' CD drives are always refused, with message 103/104 when messages are on; a
                ' silent call gets False as well.
                Case IO.DriveType.CDRom
                    If GiveErrorInfo = True Then PRIBENIXCommon.SoftFunctions.Message(Messkeys.General, 103, 104, , MsgBoxStyle.Information)
                    Return False
                Case Else
                    ' With GiveErrorInfo False the answer is just DirectoryExists, with no prompt
                    ' and no creation; only the prompting path can create the folder.
                    If GiveErrorInfo = True Then
                        If Not My.Computer.FileSystem.DirectoryExists(vPath) Then
                            If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Then
                                ' On Windows 7 a missing path that begins with the Libraries root
                                ' path is accepted without a prompt; StartsWith here is
                                ' case-sensitive despite Option Compare Text.
                                If vPath.StartsWith(KnownFolders.Libraries.Path) Then Return True
                            End If
                            ' The user is asked (119/120) whether to create the missing folder; No
                            ' returns False, Yes creates it and falls through to the True below.
                            If PRIBENIXCommon.SoftFunctions.Message(Messkeys.Folder, 119, vPath, 120, MsgBoxStyle.Information Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return False Else : My.Computer.FileSystem.CreateDirectory(vPath)

                        End If
                    Else : Return My.Computer.FileSystem.DirectoryExists(vPath)
                    End If
                    ' Reached when the folder already existed or was created after a Yes.
                    Return True
            End Select

        End If
    End Function
    ''' <summary>
    ''' Reports whether the folder's access list holds at least one Allow rule, explicit or
    ''' inherited, for any NT account; it does not test the rights of the current user, and an
    ''' unreadable access list also gives False.
    ''' </summary>
    Public Shared Function IsPermission(ByVal vFolder As String) As Boolean

        ' The shared Helper.ActionState.ReturnString is preset so the no-Allow-rule case still has
        ' a reason text for the event below; an exception overwrites it with its own message, and
        ' callers can read the field after the call.
        Helper.ActionState.ReturnString = "Unauthorized Access"
        Dim b As Boolean = False
        Try
            ' GetAccessRules(True, True, NTAccount) returns both explicit and inherited rules,
            ' with identities resolved to account names.
            Dim acl As System.Security.AccessControl.AuthorizationRuleCollection = IO.Directory.GetAccessControl(vFolder).GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
            If acl.Count > 0 Then
                ' The first Allow rule ends the scan; Deny rules are not weighed against it, and
                ' an empty list leaves b False.
                For Each accessRule As System.Security.AccessControl.FileSystemAccessRule In acl
                    If accessRule.AccessControlType = System.Security.AccessControl.AccessControlType.Allow Then
                        b = True
                        Exit For
                    End If
                Next
            End If
        Catch UnAuthEx As UnauthorizedAccessException
            b = False
            Helper.ActionState.ReturnString = UnAuthEx.Message
        Catch ex As Exception
            b = False
            Helper.ActionState.ReturnString = ex.Message
        End Try
        ' Every False result, from no Allow rule or from an exception, raises ERRORMESSAGE event
        ' 150 with the reason text.
        If b = False Then
            Helper.RaiseMyEvent(Messkeys.Folder, PRIBENIXCommon.Helper.ConnectionTypes.ERRORMESSAGE, 150, Helper.ActionState.ReturnString, 0, "", "", "", "", 0, 0)
        End If
        Return b
    End Function

    ''' <summary>
    ''' Wraps shell32 special-folder calls, holds string tables that move between CSIDL values,
    ''' '::{GUID}' names, display names and paths, and owns the shared special-folder cache.
    ''' </summary>
    Public Class ShellFolders
        ''' <summary>
        ''' The two SHGetSpecialFolderLocation overloads differ only in the enum passed as the
        ''' folder id; Environment.SpecialFolder values are CSIDL numbers, so both reach the same
        ''' entry point. The returned PIDL is allocated by the shell and owned by the caller.
        ''' </summary>
        Public Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal in_hwndOwner As IntPtr, ByVal csidl As SystemCommons.CSIDL, ByRef out_ppidl As IntPtr) As Integer
        Public Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal in_hwndOwner As IntPtr, ByVal specialFolder As System.Environment.SpecialFolder, ByRef out_ppidl As IntPtr) As Integer
        ''' <summary>
        ''' ANSI entry point that writes the folder path into a caller-supplied buffer and returns
        ''' nonzero on success.
        ''' </summary>
        Public Declare Function SHGetSpecialFolderPath Lib "shell32.dll" Alias "SHGetSpecialFolderPathA" (ByVal hWndOwner As IntPtr, ByVal lpszPath As System.Text.StringBuilder, ByVal nFolder As Integer, ByVal fCreate As Boolean) As Integer
        ''' <summary>
        ''' Writes the file system path of a PIDL into the buffer; it returns zero for PIDLs that
        ''' have no disk path.
        ''' </summary>
        Public Declare Function SHGetPathFromIDList Lib "shell32.dll" (ByVal pidl As IntPtr, ByVal vPath As System.Text.StringBuilder) As Integer
        Public Declare Function GetFolderPath Lib "shell32.dll" Alias "SHGetFolderPathA" (ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As Integer, ByVal dwFlags As Integer, ByVal lpszPath As String) As Integer

        ''' <summary>
        ''' Returns the disk path of a CSIDL folder or, when the shell has none, a fixed English
        ''' name for Desktop, My Computer, Control Panel or Recycle Bin; any other failure gives an
        ''' empty string.
        ''' </summary>
        Public Shared Function CLSIDtoPath(ByVal cID As SystemCommons.CSIDL) As String
            On Error Resume Next
            Dim tstr As String
            tstr = ""
            Dim s As Integer
            Dim PathBuffer As System.Text.StringBuilder
            ' A capacity of 500 leaves room above the 260-character path limit for the ANSI call
            ' to write into; the single space is only the initial content.
            PathBuffer = New System.Text.StringBuilder(" ", 500)
            ' fCreate False means a missing folder is not created, and the call simply fails for
            ' it.
            s = SHGetSpecialFolderPath(IntPtr.Zero, PathBuffer, cID, False)
            If s = 0 Then
                ' Example: CONTROLS has no disk path, the call returns 0 and the result is
                ' 'Control Panel'; a failing CSIDL outside these four returns ''.
                Select Case cID
                    Case SystemCommons.CSIDL.DESKTOP
                        tstr = "Desktop"
                    Case SystemCommons.CSIDL.DRIVES
                        tstr = "My Computer"
                    Case SystemCommons.CSIDL.CONTROLS
                        tstr = "Control Panel"
                    Case SystemCommons.CSIDL.BITBUCKET
                        tstr = "Recycle Bin"
                End Select

            Else
                tstr = PathBuffer.ToString

            End If
            Return tstr
        End Function
        ''' <summary>
        ''' Turns a PIDL, such as one from GetFolderPointerDirectly, into its disk path, or '' when
        ''' the shell reports no file system path; the PIDL is not freed here.
        ''' </summary>
        Public Shared Function GetPathFromIntPtr(ByVal cID As IntPtr) As String
            On Error Resume Next
            Dim s As Integer
            Dim PathBuffer As New System.Text.StringBuilder(" ", 500)
            s = SHGetPathFromIDList(cID, PathBuffer)
            ' Both the success flag and a non-empty buffer are required before the buffer text is
            ' returned.
            If s <> 0 And PathBuffer.Length > 0 Then
                Return PathBuffer.ToString
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Maps the numeric ids used by callers to folder paths; ids 10, 12 to 14, 19 and 23 to 29
        ''' all give the System folder, and any id outside 1 to 35 gives ''.
        ''' </summary>
        Public Shared Function SpecialFolderPath(ByVal FolderID As Short) As String
            On Error Resume Next
            'Common Application Data
            Select Case FolderID
                Case 1
                    ' Ids 1 to 9 use My.Computer.FileSystem.SpecialDirectories, while ids from 10
                    ' on use Environment.GetFolderPath.
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
                    'Application Data	
                Case 2
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
                    'Desktop
                Case 3
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Desktop
                    'My Documents
                Case 4
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                    'My Music
                Case 5
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyMusic
                    'My Pictures
                Case 6
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyPictures
                    'Program Files	
                Case 7
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
                    'Programs	
                Case 8
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Programs
                    'Temp	
                Case 9
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Temp
                    'Windows System
                Case 10
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    'Common Files
                Case 11
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
                Case 12
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                    'Windows System	
                Case 13
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 14
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 15 'Favorites
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
                Case 16 'Windows Startup	
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
                Case 17 '	Windows Recent item
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
                Case 18 '	Windows SendTo
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
                Case 19
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 20 'Main Start Menu
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                Case 21 'Main Desktop as it should be
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                ' Environment.SpecialFolder.MyComputer has no disk path, so GetFolderPath returns
                ' an empty string for id 22.
                Case 22 'My Computer
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
                Case 23
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 24
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 25
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)

                Case 26
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 27
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 28
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 29
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 30
                    ' Id 30 gives the same DesktopDirectory path as id 21.
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

                Case 31
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache) 'Internet Cache

                Case 32
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Templates)
                Case 33
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Case 34
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)

                Case 35
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.History)
                Case Else
                    SpecialFolderPath = ""
            End Select

        End Function
        ''' <summary>
        ''' Returns the shell PIDL for a special folder, or IntPtr.Zero (the function's default
        ''' value) when the call does not return 0; the caller owns the PIDL it receives.
        ''' </summary>
        Public Shared Function GetFolderPointerDirectly(ByVal owner As IntPtr, _
                                                       ByVal specialFolder As System.Environment.SpecialFolder) _
                                                       As System.IntPtr
            On Error Resume Next
            Dim hIdl As IntPtr
            If SHGetSpecialFolderLocation(owner, specialFolder, hIdl) = 0 Then
                GetFolderPointerDirectly = hIdl
            End If
        End Function
        ''' <summary>
        ''' Same as the SpecialFolder overload but takes the program's CSIDL enum.
        ''' </summary>
        Public Shared Function GetFolderPointerDirectly(ByVal owner As IntPtr, _
                                               ByVal csidl As SystemCommons.CSIDL) _
                            As System.IntPtr
            On Error Resume Next
            Dim hIdl As IntPtr
            If SHGetSpecialFolderLocation(owner, csidl, hIdl) = 0 Then
                GetFolderPointerDirectly = hIdl
            End If
        End Function
        ''' <summary>
        ''' Builds the '::{GUID}' parsing name for the eleven CSIDL folders listed, and '' for any
        ''' other CSIDL; names built here are the ones IsFolder and IsAccessible accept on sight.
        ''' </summary>
        Public Shared Function CLSIDtoGUID(ByVal ID As SystemCommons.CSIDL) As String
            On Error Resume Next
            Select Case ID
                Case SystemCommons.CSIDL.DESKTOP
                    CLSIDtoGUID = "00021400-0000-0000-C000-000000000046"
                Case SystemCommons.CSIDL.DRIVES
                    CLSIDtoGUID = "20D04FE0-3AEA-1069-A2D8-08002B30309D"
                Case SystemCommons.CSIDL.MYDOCUMENTS
                    CLSIDtoGUID = "450D8FBA-AD25-11D0-98A8-0800361B1103"
                Case SystemCommons.CSIDL.CONTROLS
                    CLSIDtoGUID = "21EC2020-3AEA-1069-A2DD-08002B30309D"
                Case SystemCommons.CSIDL.FAVORITES
                    CLSIDtoGUID = "1A9BA3A0-143A-11CF-8350-444553540000"
                Case SystemCommons.CSIDL.NETWORK
                    CLSIDtoGUID = "F02C1A0D-BE21-4350-88B0-7367FC96EF3C"
                Case SystemCommons.CSIDL.NETHOOD
                    CLSIDtoGUID = "208D2C60-3AEA-1069-A2D7-08002B30309D"
                Case SystemCommons.CSIDL.COMMON_STARTMENU
                    CLSIDtoGUID = "4622AD11-FF23-11D0-8D34-00A0C90F2719"
                Case SystemCommons.CSIDL.BITBUCKET
                    CLSIDtoGUID = "645FF040-5081-101B-9F08-00AA002F954E"
                Case SystemCommons.CSIDL.HOMEGROUP
                    CLSIDtoGUID = "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93"
                Case SystemCommons.CSIDL.LIBRARIES
                    CLSIDtoGUID = "031E4825-7B94-4DC3-B131-E946B44C8DD5"
                Case Else
                    CLSIDtoGUID = ""
            End Select

            ' '' > '' is False, so unknown ids stay empty instead of becoming '::{}'. Example:
            ' CONTROLS becomes '::{21EC2020-3AEA-1069-A2DD-08002B30309D}'.
            If CLSIDtoGUID > "" Then
                CLSIDtoGUID = "::{" & CLSIDtoGUID & "}"
            End If
        End Function
        ''' <summary>
        ''' Maps the GUID text that BetweenChars extracts between '{' and '}' to a CSIDL; the many
        ''' explicit NONE cases return the same as Case Else, so only GUIDs given a real CSIDL
        ''' change the outcome.
        ''' </summary>
        Public Shared Function GUIDToCLSID(ByVal vpath As String) As SystemCommons.CSIDL
            On Error Resume Next
            Dim GuidText As String = PRIBENIXCommon.DataRoutines.BetweenChars(vpath, "{", "}")
            ' Matching is case-insensitive through Option Compare Text, so lower-case GUIDs in a
            ' path match the same cases.
            Select Case GuidText
                Case "00021400-0000-0000-C000-000000000046"
                    Return SystemCommons.CSIDL.DESKTOP
                Case "00021401-0000-0000-C000-000000000046"
                    Return SystemCommons.CSIDL.NONE
                Case "00EEBF57-477D-4084-9921-7AB3C2C9459D"
                    Return SystemCommons.CSIDL.NONE
                Case "09799AFB-AD67-11D1-ABCD-00C04FC30936"
                    Return SystemCommons.CSIDL.NONE
                Case "0AFACED1-E828-11D1-9187-B532F1E9575D", "0D2E74C4-3C34-11D2-A27E-00C04FC30871", "0E5CBF21-D15F-11D0-8301-00AA005B4383"
                    Return SystemCommons.CSIDL.NONE
                Case "12518493-00B2-11D2-9FA5-9E3420524153"
                    Return SystemCommons.CSIDL.NONE
                Case "1A9BA3A0-143A-11CF-8350-444553540000"
                    Return SystemCommons.CSIDL.FAVORITES
                Case "1EBDCF80-A200-11D0-A3A4-00C04FD706EC"
                    Return SystemCommons.CSIDL.NONE
                Case "1F4DE370-D627-11D1-BA4F-00A0C91EEDBA"
                    Return SystemCommons.CSIDL.NONE
                Case "F02C1A0D-BE21-4350-88B0-7367FC96EF3C"
                    Return SystemCommons.CSIDL.NETWORK
                Case "208D2C60-3AEA-1069-A2D7-08002B30309D"
                    Return SystemCommons.CSIDL.NETHOOD
                Case "20B1CB23-6968-4EB9-B7D4-A66D00D07CEE"
                    Return SystemCommons.CSIDL.NONE
                Case "20D04FE0-3AEA-1069-A2D8-08002B30309D"
                    If InStr(vpath, "?\usb#", CompareMethod.Text) > 0 Then
                        Return SystemCommons.CSIDL.PORTABLE
                    Else : Return SystemCommons.CSIDL.DRIVES
                    End If
                Case "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93"
                    Return SystemCommons.CSIDL.HOMEGROUP
                Case "031E4825-7B94-4DC3-B131-E946B44C8DD5"
                    Return SystemCommons.CSIDL.LIBRARIES
                Case "21EC2020-3AEA-1069-A2DD-08002B30309D"
                    Return SystemCommons.CSIDL.CONTROLS
                ' Three GUIDs map to PRINTERS; GuidToLiteral names all three 'Printers'.
                Case "2227A280-3AEA-1069-A2DE-08002B30309D", "24F14F01-7B1C-11D1-838F-0000F80461CF", "24F14F02-7B1C-11D1-838F-0000F80461CF"
                    Return SystemCommons.CSIDL.PRINTERS
                Case "26FDC864-BE88-46E7-9235-032D8EA5162E"
                    Return SystemCommons.CSIDL.NONE
                Case "3F454F0E-42AE-4D7C-8EA3-328250D6E272"
                    Return SystemCommons.CSIDL.NONE
                Case "3F6953F0-5359-47FC-BD99-9F2CB95A62FD"
                    Return SystemCommons.CSIDL.STARTMENU
                Case "450D8FBA-AD25-11D0-98A8-0800361B1103"
                    Return SystemCommons.CSIDL.MYDOCUMENTS
                Case "4622AD11-FF23-11D0-8D34-00A0C90F2719"
                    Return SystemCommons.CSIDL.COMMON_STARTMENU
                ' These two GUIDs share COMMON_STARTMENU with the one above, while GuidToLiteral
                ' names them 'Start Menu Folder' instead of 'Common Start Menu'.
                Case "48E7CAAB-B918-4E58-A94D-505519C795DC", "53C74826-AB99-4D33-ACA4-3117F51D3788"
                    Return SystemCommons.CSIDL.COMMON_STARTMENU
                Case "59031A47-3F72-44A7-89C5-5595FE6B30EE"
                    Return SystemCommons.CSIDL.PERSONAL
                Case "645FF040-5081-101B-9F08-00AA002F954E"
                    Return SystemCommons.CSIDL.BITBUCKET
                Case "66742402-F9B9-11D1-A202-0000F81FEDEE"
                    Return SystemCommons.CSIDL.NONE
                Case "7BE9D83C-A729-4D97-B5A7-1B7313C39E0A"
                    Return SystemCommons.CSIDL.PROGRAMS
                Case "84720068-F106-4B58-A4C6-189382AB39BD"
                    Return SystemCommons.CSIDL.NONE
                Case "A2A9545D-A0C2-42B4-9708-A0B2BADD77C8"
                    Return SystemCommons.CSIDL.NONE
                Case "E17D4FC0-5564-11D1-83F2-00A0C90DC849"
                    Return SystemCommons.CSIDL.NONE
                Case "F3364BA0-65B9-11CE-A9BA-00AA004AE837"
                    Return SystemCommons.CSIDL.NONE
                Case "F46316E4-FB1B-46EB-AEDF-9520BFBB916A"
                    Return SystemCommons.CSIDL.NONE
                Case "FBEB8A05-BEEE-4442-804E-409D6C4515E9"
                    Return SystemCommons.CSIDL.NONE
                Case "FEF10DED-355E-4E06-9381-9B24D7F7CC88", "FEF10FA2-355E-4E06-9381-9B24D7F7CC88"
                    Return SystemCommons.CSIDL.NONE
                Case Else
                    Return SystemCommons.CSIDL.NONE
            End Select
        End Function
        ''' <summary>
        ''' Resolves a '::{GUID}' path to something showable: the folder's disk path when the GUID
        ''' maps to a CSIDL the shell can resolve, otherwise a literal name from GuidToLiteral.
        ''' </summary>
        Public Shared Function GUIDToPath(ByVal GuidPath As String) As String
            On Error Resume Next
            Dim FolderCsidl As SystemCommons.CSIDL = GUIDToCLSID(GuidPath)
            If FolderCsidl = SystemCommons.CSIDL.NONE Then
                GUIDToPath = GuidToLiteral(GuidPath)
            Else
                ' CLSIDtoPath already returns its own names for Desktop, My Computer, Control
                ' Panel and Recycle Bin, so the fallback below only applies to other CSIDLs with
                ' no disk path; if the shell gives none for NETWORK, for example, the result is
                ' 'Network'.
                GUIDToPath = CLSIDtoPath(FolderCsidl)
                If GUIDToPath = "" Then
                    GUIDToPath = GuidToLiteral(GuidPath)
                End If
            End If
        End Function
        ''' <summary>
        ''' Gives an English display name for the GUID in a shell path, and 'Unknown' when the GUID
        ''' is not listed.
        ''' </summary>
        Private Shared Function GuidToLiteral(ByVal vpath As String) As String
            On Error Resume Next
            Dim GuidText As String = PRIBENIXCommon.DataRoutines.BetweenChars(vpath, "{", "}")
            Select Case GuidText
                Case "00021400-0000-0000-C000-000000000046"
                    Return "Desktop"
                Case "00021401-0000-0000-C000-000000000046"
                    Return "Link"
                Case "00EEBF57-477D-4084-9921-7AB3C2C9459D"
                    Return "Burn Merged Folder"
                Case "09799AFB-AD67-11D1-ABCD-00C04FC30936"
                    Return "Open With Context Menu Handler"
                Case "0AFACED1-E828-11D1-9187-B532F1E9575D", "0D2E74C4-3C34-11D2-A27E-00C04FC30871", "0E5CBF21-D15F-11D0-8301-00AA005B4383"
                    Return "Folder Shortcut"
                Case "12518493-00B2-11D2-9FA5-9E3420524153"
                    Return "Mounted Volume"
                Case "1A9BA3A0-143A-11CF-8350-444553540000"
                    Return "Favorites"
                Case "1EBDCF80-A200-11D0-A3A4-00C04FD706EC"
                    Return "Thumbnails"
                Case "1F4DE370-D627-11D1-BA4F-00A0C91EEDBA"
                    Return "Computer Search Results Folder"
                Case "F02C1A0D-BE21-4350-88B0-7367FC96EF3C"
                    Return "Network"
                Case "208D2C60-3AEA-1069-A2D7-08002B30309D"
                    Return "My Network Places"
                Case "20B1CB23-6968-4EB9-B7D4-A66D00D07CEE"
                    Return "Folder View Host"
                Case "20D04FE0-3AEA-1069-A2D8-08002B30309D"
                    Return "My Computer"
                Case "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93"
                    Return "Homegroup"
                Case "031E4825-7B94-4DC3-B131-E946B44C8DD5"
                    ' A Libraries path containing 'ms' anywhere (any case) names a library.
                    ' Example: '::{031E4825-...}\Music.library-ms': LastIndexOf gives the 0-based
                    ' brace index, +2 in 1-based Mid starts just after the brace, giving
                    ' '\Music.library-ms', and GetFileNameWithoutExtension reduces that to
                    ' 'Music', so the result is 'Libraries - Music'.
                    If InStr(vpath, "ms", CompareMethod.Text) > 0 Then
                        Return "Libraries - " & System.IO.Path.GetFileNameWithoutExtension(Mid(vpath, vpath.LastIndexOf("}") + 2))
                    Else : Return "Libraries"
                    End If
                Case "21EC2020-3AEA-1069-A2DD-08002B30309D"
                    Return "Control Panel"
                Case "2227A280-3AEA-1069-A2DE-08002B30309D", "24F14F01-7B1C-11D1-838F-0000F80461CF", "24F14F02-7B1C-11D1-838F-0000F80461CF"
                    Return "Printers"
                Case "26FDC864-BE88-46E7-9235-032D8EA5162E"
                    Return "Merged Folder"
                Case "3F454F0E-42AE-4D7C-8EA3-328250D6E272"
                    Return "Automation context menu "
                Case "3F6953F0-5359-47FC-BD99-9F2CB95A62FD"
                    Return "Personal Start Menu"
                Case "450D8FBA-AD25-11D0-98A8-0800361B1103"
                    Return "My Documents"
                Case "4622AD11-FF23-11D0-8D34-00A0C90F2719"
                    Return "Common Start Menu "
                Case "48E7CAAB-B918-4E58-A94D-505519C795DC", "53C74826-AB99-4D33-ACA4-3117F51D3788"
                    Return "Start Menu Folder"
                Case "59031A47-3F72-44A7-89C5-5595FE6B30EE"
                    Return "Shared Documents Folder"
                Case "645FF040-5081-101B-9F08-00AA002F954E"
                    Return "Recycle Bin"
                Case "66742402-F9B9-11D1-A202-0000F81FEDEE"
                    ' This GUID and any unlisted one both return 'Unknown'.
                    Return "Unknown"
                Case "7BE9D83C-A729-4D97-B5A7-1B7313C39E0A"
                    Return "Programs Folder"
                Case "84720068-F106-4B58-A4C6-189382AB39BD"
                    Return "Virtual Storage Object"
                Case "A2A9545D-A0C2-42B4-9708-A0B2BADD77C8"
                    Return "Start Menu Pin"
                Case "E17D4FC0-5564-11D1-83F2-00A0C90DC849"
                    Return "Search Results Folder"
                Case "F3364BA0-65B9-11CE-A9BA-00AA004AE837"
                    Return "Shell File System Folder"
                Case "F46316E4-FB1B-46EB-AEDF-9520BFBB916A"
                    Return "Dynamic Storage Object"
                Case "FBEB8A05-BEEE-4442-804E-409D6C4515E9"
                    Return "Shell Folder for CD Burning"
                Case "FEF10DED-355E-4E06-9381-9B24D7F7CC88", "FEF10FA2-355E-4E06-9381-9B24D7F7CC88"
                    Return "Composite Folder"
                Case Else
                    Return "Unknown"
            End Select
        End Function
        ''' <summary>
        ''' Fallback English names for CSIDL values, used by AddShfiFolder when SHGetFileInfo gives
        ''' no display name; USER gives the current Windows user name and unlisted values give
        ''' 'Unknown'.
        ''' </summary>
        Private Shared Function CSLIDToLiteral(ByVal vCSLSID As SystemCommons.CSIDL) As String
            On Error Resume Next
            Select Case vCSLSID
                Case SystemCommons.CSIDL.USER
                    CSLIDToLiteral = System.Environment.UserName
                Case SystemCommons.CSIDL.DESKTOP
                    CSLIDToLiteral = "Desktop"
                Case SystemCommons.CSIDL.DRIVES
                    CSLIDToLiteral = "My Computer"
                Case SystemCommons.CSIDL.HOMEGROUP
                    CSLIDToLiteral = "Homegroup"
                Case SystemCommons.CSIDL.LIBRARIES
                    CSLIDToLiteral = "Libraries"
                Case SystemCommons.CSIDL.CONTROLS
                    CSLIDToLiteral = "Control Panel"
                Case SystemCommons.CSIDL.NETWORK
                    CSLIDToLiteral = "Network"
                Case SystemCommons.CSIDL.NETHOOD
                    CSLIDToLiteral = "My Network Places"
                Case SystemCommons.CSIDL.FAVORITES
                    CSLIDToLiteral = "Favorites"
                Case SystemCommons.CSIDL.BITBUCKET
                    CSLIDToLiteral = "Recycle Bin"
                Case SystemCommons.CSIDL.PROGRAMS
                    CSLIDToLiteral = "Programs Folder"
                Case SystemCommons.CSIDL.STARTMENU
                    CSLIDToLiteral = "Personal Start Menu"
                Case SystemCommons.CSIDL.MYDOCUMENTS
                    CSLIDToLiteral = "My Documents"
                Case SystemCommons.CSIDL.MYMUSIC
                    CSLIDToLiteral = "My Music"
                Case SystemCommons.CSIDL.MYPICTURES
                    CSLIDToLiteral = "My Pictures"
                Case SystemCommons.CSIDL.MYVIDEO
                    CSLIDToLiteral = "My Videos"
                Case SystemCommons.CSIDL.STARTUP
                    CSLIDToLiteral = "Startup Folder"
                Case SystemCommons.CSIDL.CDBURN_AREA
                    CSLIDToLiteral = "Burn Merged Folder"
                Case SystemCommons.CSIDL.ADMINTOOLS
                    CSLIDToLiteral = "Administrative Tools"
                Case SystemCommons.CSIDL.ALTSTARTUP
                    CSLIDToLiteral = "Alternative Startup"
                Case SystemCommons.CSIDL.APPDATA
                    CSLIDToLiteral = "Application Data"
                Case SystemCommons.CSIDL.COOKIES
                    CSLIDToLiteral = "Cookies"
                Case SystemCommons.CSIDL.FONTS
                    CSLIDToLiteral = "Fonts"
                Case SystemCommons.CSIDL.HISTORY
                    CSLIDToLiteral = "History"
                Case SystemCommons.CSIDL.PRINTERS
                    CSLIDToLiteral = "Printers"
                Case SystemCommons.CSIDL.RECENT
                    CSLIDToLiteral = "Recent"
                Case SystemCommons.CSIDL.SENDTO
                    CSLIDToLiteral = "Send To"
                Case SystemCommons.CSIDL.SYSTEM
                    CSLIDToLiteral = "System"
                Case SystemCommons.CSIDL.TEMPORARY
                    CSLIDToLiteral = "Temporary"
                Case SystemCommons.CSIDL.TEMPLATES
                    CSLIDToLiteral = "Templates"
                Case SystemCommons.CSIDL.COMMON_STARTMENU
                    CSLIDToLiteral = "Common Start Menu"
                Case SystemCommons.CSIDL.INTERNET_CACHE
                    CSLIDToLiteral = "Internet Cache"
                Case SystemCommons.CSIDL.PROGRAM_FILES
                    CSLIDToLiteral = "Program Files"
                Case Else
                    CSLIDToLiteral = "Unknown"
            End Select
        End Function
        ''' <summary>
        ''' Shared cache of special folders: one row per folder with display name, path, icon bytes
        ''' and either a CSIDL or a known-folder GUID. It is filled by PopulateSpecFoldersTable and
        ''' is not cleared anywhere in this class.
        ''' </summary>
        Public Shared SpecFoldersTable As New HelperTables.SpecFolderDataTable

        ''' <summary>
        ''' Fills the cache once; any existing row makes it return at once, so rows are never added
        ''' twice and a partly filled table is not completed later.
        ''' </summary>
        Public Shared Sub PopulateSpecFoldersTable()
            On Error Resume Next
            If SpecFoldersTable.Rows.Count > 0 Then
                Exit Sub
            End If
            Dim Foldertab As New AddFoldersHelper
            ' Vista and Windows 7 take the known-folder route from the Windows API Code Pack, plus
            ' three shell rows for the profile, Computer and Network; every other OS gets
            ' CSIDL-based rows only. Rows are added in the order of these calls, which decides
            ' which row FindSpecFolder returns for a repeated name.
            If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Or SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Vista Then
                'Special user folder - Under Windows 7 it's much harder
                Foldertab.AddShfiFolder(System.Environment.GetEnvironmentVariable("USERPROFILE"), SystemCommons.CSIDL.USER)
                'My Desktop
                Foldertab.AddKnownFolder(KnownFolders.Desktop, "Desktop")
                'Folder with all my system drives like in XP
                Foldertab.AddShfiFolder("Computer", SystemCommons.CSIDL.DRIVES)
                ' 'Computer' and 'Network' are labels rather than paths; AddShfiFolder looks these
                ' CSIDLs up by PIDL, so the text only ends up in the Path column.
                Foldertab.AddShfiFolder("Network", SystemCommons.CSIDL.NETWORK)
                Foldertab.AddKnownFolder(KnownFolders.Documents, "Documents")
                Foldertab.AddKnownFolder(KnownFolders.Libraries, "Libraries")
                Foldertab.AddKnownFolder(KnownFolders.Downloads, "Downloads")

                Foldertab.AddKnownFolder(KnownFolders.DocumentsLibrary, "Documents Library")
                'Folder containing my photo files
                Foldertab.AddKnownFolder(KnownFolders.Pictures, "Pictures")
                'Photos as displayed in the Library
                Foldertab.AddKnownFolder(KnownFolders.PicturesLibrary, "Pictures Library")
                'Pictures everybody can see and/or add to
                Foldertab.AddKnownFolder(KnownFolders.PublicPictures, "Public Pictures")
                'Folder of my sounds like in XP
                Foldertab.AddKnownFolder(KnownFolders.Music, "Music")
                'Folder containing my music tracks
                Foldertab.AddKnownFolder(KnownFolders.MusicLibrary, "MusicLibrary")
                'Folder for sounds everybody can see and/or add to
                Foldertab.AddKnownFolder(KnownFolders.PublicMusic, "Public Music")
                'Folder of my video like in XP
                Foldertab.AddKnownFolder(KnownFolders.Videos, "Videos")
                'Folder showing my videos by category like in the Videos Explorer
                Foldertab.AddKnownFolder(KnownFolders.VideosLibrary, "Videos Library")
                'Moving pictures everybody can see and/or add to
                Foldertab.AddKnownFolder(KnownFolders.PublicVideos, "Public Videos")
                'Folder of my TV channels on videos
                Foldertab.AddKnownFolder(KnownFolders.RecordedTV, "Recorded TV")
                'Like the Recorded TV folder, but showing my TV channels by category like in the Videos Explorer
                Foldertab.AddKnownFolder(KnownFolders.RecordedTVLibrary, "Recorded TV Library")
                'Folder of my music tracks lists
                Foldertab.AddKnownFolder(KnownFolders.Playlists, "Playlists")
                'Folder with my phone ringing sounds
                Foldertab.AddKnownFolder(KnownFolders.Ringtones, "Ringtones")
                'Folder of games
                Foldertab.AddKnownFolder(KnownFolders.Games, "Games")
                'Preferred Favorites folder 
                Foldertab.AddKnownFolder(KnownFolders.Favorites, "Favorites")
                'Folder with all my Contacts known by Vista
                Foldertab.AddKnownFolder(KnownFolders.Contacts, "Contacts")
                'Special Recycle Bin folder
                Foldertab.AddKnownFolder(KnownFolders.RecycleBin, "Recycle Bin")
                'Preferred root folder for new applications installed as needed of the operating system on Windows x86
                Foldertab.AddKnownFolder(KnownFolders.ProgramFiles, "Program Files")
                'Root folder for applications that were compiled for the x86 platform running on 64-bit Windows OSes
                Foldertab.AddKnownFolder(KnownFolders.ProgramFilesX86, "Program Files (x86)")
                'Root folder for 64-bit applications on Windows x64 installed as needed of the operating system
                Foldertab.AddKnownFolder(KnownFolders.ProgramFilesX64, "Program Files (x64)")
                'Cookies folder
                Foldertab.AddKnownFolder(KnownFolders.Cookies, "Cookies")
                'History folder
                Foldertab.AddKnownFolder(KnownFolders.History, "History")
                'Templates folder
                Foldertab.AddKnownFolder(KnownFolders.Templates, "Templates")
                'Folder for your temporary disc burning files like in XP. If there's no file the folder is hidden and generally pops up when needed
                Foldertab.AddKnownFolder(KnownFolders.CDBurning, "CD Burning")
            Else
                'My Profile
                Foldertab.AddShfiFolder(System.Environment.GetEnvironmentVariable("USERPROFILE"), SystemCommons.CSIDL.USER)
                'My Desktop
                Foldertab.AddShfiFolder("Desktop", SystemCommons.CSIDL.DESKTOP)
                'Folder with all my system drives like in XP
                Foldertab.AddShfiFolder("Computer", SystemCommons.CSIDL.DRIVES)
                Foldertab.AddShfiFolder("Network", SystemCommons.CSIDL.NETWORK)
                'Folder for my data files like in XP
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), SystemCommons.CSIDL.MYDOCUMENTS)

                'Folder containing my photo files
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), SystemCommons.CSIDL.MYPICTURES)
                'Folder of my sounds like in XP
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), SystemCommons.CSIDL.MYMUSIC)

                'Main program files folder
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), SystemCommons.CSIDL.PROGRAM_FILES)

                'Folder of multiple programs as displayed in the Start Menu
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Programs), SystemCommons.CSIDL.PROGRAMS)
                'Preferred Favorites folder
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Favorites), SystemCommons.CSIDL.FAVORITES)
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Startup), SystemCommons.CSIDL.STARTUP)
                'Personal start menu (stores icons for my programs, files constantly at work)
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), SystemCommons.CSIDL.STARTMENU)
                Foldertab.AddShfiFolder(My.Computer.FileSystem.SpecialDirectories.Temp, SystemCommons.CSIDL.TEMPORARY)
                'Cookies folder
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Cookies), SystemCommons.CSIDL.COOKIES)
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.History), SystemCommons.CSIDL.HISTORY)
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Recent), SystemCommons.CSIDL.RECENT)
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), SystemCommons.CSIDL.INTERNET_CACHE)
                'SendTo folder is becoming harder to find thanks to OLE but still worth including -shortcuts to programs
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.SendTo), SystemCommons.CSIDL.SENDTO)
                'My windows\system32 folder
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.System), SystemCommons.CSIDL.SYSTEM)
                'System Templates folder
                Foldertab.AddShfiFolder(System.Environment.GetFolderPath(Environment.SpecialFolder.Templates), SystemCommons.CSIDL.TEMPLATES)
            End If
            ' The helper has no fields of its own; all rows already sit in the shared table.
            Foldertab = Nothing
        End Sub
        ''' <summary>
        ''' Returns the first cached row whose display name equals DisplayName, compared
        ''' case-insensitively under Option Compare Text, or Nothing; an empty cache is filled
        ''' first. Display names come from the shell or known-folder localization, so matches depend
        ''' on the system language.
        ''' </summary>
        Public Shared Function FindSpecFolder(ByVal DisplayName As String) As HelperTables.SpecFolderRow
            On Error Resume Next
            Dim MyRow As HelperTables.SpecFolderRow
            If SpecFoldersTable.Rows.Count = 0 Then
                PopulateSpecFoldersTable()
            End If
            For i As Integer = 0 To SpecFoldersTable.Rows.Count - 1
                MyRow = SpecFoldersTable.Rows(i)
                If MyRow.DisplayName = DisplayName Then
                    Return MyRow
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Builds one cache row per call and appends it to SpecFoldersTable: AddShfiFolder works
        ''' from a path or CSIDL through SHGetFileInfo, AddKnownFolder from an IKnownFolder.
        ''' </summary>
        Private Class AddFoldersHelper
            Public Sub AddShfiFolder(ByVal nzPath As String, ByVal cidl As SystemCommons.CSIDL)
                Dim myPidl As IntPtr
                On Error Resume Next
                Dim myFoldRow As HelperTables.SpecFolderRow = SpecFoldersTable.NewSpecFolderRow()

                Dim shfi As SystemCommons.SHFILEINFO
                Dim cbSize As Integer
                ' SHGetFileInfo needs the structure size in bytes in order to fill the structure.
                cbSize = System.Runtime.InteropServices.Marshal.SizeOf(shfi.GetType)
                Select Case cidl
                    ' These three CSIDLs are virtual, so nzPath holds a label rather than a path;
                    ' the shell is queried with their PIDL (SHGFI.PIDL) for the small icon and
                    ' display name instead.
                    Case SystemCommons.CSIDL.DESKTOP, SystemCommons.CSIDL.NETWORK, SystemCommons.CSIDL.DRIVES
                        ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, cidl, myPidl)
                        SystemCommons.SHGetFileInfo(myPidl, 0, shfi, cbSize, SystemCommons.SHGFI.PIDL Or SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.DISPLAYNAME Or SystemCommons.SHGFI.SMALLICON)
                    Case Else
                        ' Every other CSIDL is looked up by nzPath, so an empty or wrong path
                        ' leaves the name and icon empty and the fallbacks below apply.
                        SystemCommons.SHGetFileInfo(nzPath, 0, shfi, cbSize, SystemCommons.SHGFI.ICON Or SystemCommons.SHGFI.DISPLAYNAME Or SystemCommons.SHGFI.SMALLICON)
                End Select
                ' Example: if SHGetFileInfo yields no name for CSIDL.TEMPORARY, the row is shown
                ' as 'Temporary'.
                If shfi.szDisplayName = "" Then shfi.szDisplayName = ShellFolders.CSLIDToLiteral(cidl)
                If shfi.hIcon = IntPtr.Zero Then
                    ' Without an icon handle, the row takes the default image of the Favorites
                    ' folder.
                    Dim bitm As Bitmap = SystemProcs.SystemImageListManager.GetDefaultImageFromFileDisk(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), True)
                    myFoldRow.Icon = Picture.ImageConvert.BmpToBytes(bitm)
                    bitm.Dispose()
                Else
                    Dim bTestBitmap As Bitmap = Bitmap.FromHicon(shfi.hIcon)
                    ' The row keeps the bytes from BmpToBytes, and the bitmap is disposed right
                    ' after conversion.
                    myFoldRow.Icon = Picture.ImageConvert.BmpToBytes(bTestBitmap)
                    bTestBitmap.Dispose()
                End If
                myFoldRow.DisplayName = shfi.szDisplayName
                myFoldRow.Path = nzPath
                myFoldRow.CSIDL = cidl
                myFoldRow.GUID = New Guid
                ' The icon handle returned for SHGFI.ICON belongs to the caller; it is destroyed
                ' only after its bitmap has been converted and disposed.
                SystemCommons.DestroyIcon(shfi.hIcon)
                ' Rows are appended in call order, and nothing here prevents a duplicate display
                ' name.
                SpecFoldersTable.Rows.Add(myFoldRow)
            End Sub
            ''' <summary>
            ''' Adds a row for a known folder with its localized name (Nazwa only when that is
            ''' empty), its path and its FolderId as GUID; the CSIDL column is not set.
            ''' </summary>
            Public Sub AddKnownFolder(ByVal fold As IKnownFolder, ByVal Nazwa As String)
                'Note . this function doesn't feed folder color at all
                On Error Resume Next
                ' Folders whose path does not exist are left out of the cache entirely.
                If Not fold.PathExists Then Exit Sub
                Dim myFoldRow As HelperTables.SpecFolderRow = SpecFoldersTable.NewSpecFolderRow()
                ' The icon is the default image for the folder's path, taken from the system image
                ' list manager rather than from SHGetFileInfo.
                Dim bTestBitmap As Bitmap = GaltaRel.SystemProcs.SystemImageListManager.GetDefaultImageFromFileDisk(fold.Path, True)
                myFoldRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bTestBitmap)
                bTestBitmap.Dispose()
                If fold.LocalizedName > "" Then
                    myFoldRow.DisplayName = fold.LocalizedName
                Else : myFoldRow.DisplayName = Nazwa
                End If

                myFoldRow.GUID = fold.FolderId

                myFoldRow.Path = fold.Path
                SpecFoldersTable.Rows.Add(myFoldRow)

            End Sub
        End Class

    End Class
End Class
