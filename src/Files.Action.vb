' Performs the file operations for the browser: shell copy, move, delete and rename through
' SHFileOperation, wildcard deletion, splitting and joining files, streamed copying, two-pass
' shredding, shortcut editing, signing through external tools, and access checks. Several methods
' read their input from the shared cFilesCol or cFoldersCol collections, pack the paths into one
' null-separated list and clear the collection. Copy and move can run on BackgroundWorker1, whose
' DoWork handler reads the shared FileOperation structure, so PribenixShellCopyMove must fill it
' completely before starting the worker; the completion handler then reports through RaiseMyEvent.
' Refused or failed items are added to the shared ActionLogTable instead of stopping the caller.
' Long loops call SoftFunctions.EventDo and stop when ScanResponse is Aborted, and Option Compare
' Text makes string comparisons and InStr case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Drawing.Bitmap
Imports System.IO
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports GaltaRel.Picture
Imports IWshRuntimeLibrary
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper
Partial Public Class Files
    Public Class Action
        'Action instance environment
        Enum pribenixCopyMethod
            sNone
            sCopy
            sMove
            sPasteCopy
            sPasteMove
            sDelete
        End Enum

        ''' <summary>
        ''' Runs the asynchronous shell copy or move. A second RunWorkerAsync while the worker is
        ''' still busy throws, which PribenixShellCopyMove turns into a False return through its
        ''' error handler.
        ''' </summary>
        Private Shared WithEvents BackgroundWorker1 As New BackgroundWorker
        ''' <summary>
        ''' Holds one row per item that was refused or failed, filled by CheckActionStatus,
        ''' BinaryReadWrite and Shred with an icon, the source or target path, the file name and a
        ''' status text.
        ''' </summary>
        Public Shared ActionLogTable As New HelperTables.ActionStatusDataTable
        Const FO_COPY As UShort = &H2
        Const FO_DELETE As UShort = &H3
        Const FO_MOVE As UShort = &H1
        Const FO_RENAME As UShort = &H4
        Const FOF_SILENT As UShort = &H4
        Const FOF_ALLOWUNDO As UShort = &H40
        Const FOF_CREATEPROGRESSDLG As UShort = &H0
        Const FOF_MULTIDESTFILES As UShort = &H1
        Const FOF_FILESONLY As UShort = &H80
        Const FOF_NOCONFIRMATION As UShort = &H10
        Const FOF_NOCONFIRMMKDIR As UShort = &H200
        Const FOF_RENAMEONCOLLISION As UShort = &H8
        Private Const STATUS_WAIT_0 As Short = &H0
        Const WAIT_OBJECT_0 As Int32 = STATUS_WAIT_0 + 0
        ''' <summary>
        ''' Shared between PribenixShellCopyMove and the DoWork handler, so it has to stay set until
        ''' the worker has read it.
        ''' </summary>
        Private Shared FileOperation As SHFILEOPSTRUCT
        ''' <summary>
        ''' A return of zero means the call succeeded; fAnyOperationsAborted in the structure is set
        ''' separately when the user cancels in the shell dialog.
        ''' </summary>
        <DllImportAttribute("shell32.dll", EntryPoint:= _
"SHFileOperation", CharSet:=CharSet.Unicode)> _
        Public Shared Function SHFileOperation(ByRef FileOp As SHFILEOPSTRUCT) As Integer
        End Function


        Private Declare Function GetProcAddressRegister Lib "kernel32" Alias "GetProcAddress" ( _
        ByVal hModule As Integer, _
        ByVal lpProcName As String) As Integer

        Private Declare Function LoadLibraryRegister Lib "kernel32" Alias "LoadLibraryA" ( _
        ByVal lpLibFileName As String) As Integer

        Private Declare Function FreeLibraryRegister Lib "kernel32" Alias "FreeLibrary" ( _
        ByVal hLibModule As Integer) As Integer
        Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

        Private Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Integer, ByRef lpExitCode As Integer) As Integer

        Private Declare Function CreateThreadForRegister Lib "kernel32" _
        Alias "CreateThread" (ByRef lpThreadAttributes As Long, ByVal dwStackSize As Integer, _
        ByVal lpStartAddress As Integer, ByVal lpparameter As Integer, ByVal dwCreationFlags As Integer, _
        ByRef lpThreadID As Integer) As Integer

        Private Declare Sub ExitThread Lib "kernel32" (ByVal dwExitCode As Integer)
        ''' <summary>
        ''' Deletes one file permanently, bypassing the recycle bin. With KillHiddenEtc, a hidden,
        ''' read-only, encrypted or system file first has its attributes replaced so the deletion is
        ''' not refused; On Error Resume Next hides every failure.
        ''' </summary>
        Public Shared Function KillFiles(ByVal FileSpec As String, ByVal KillHiddenEtc As Boolean) As Long
            On Error Resume Next
            If KillHiddenEtc Then
                ' The attributes are replaced with Archive alone rather than cleared bit by bit,
                ' so every other flag is dropped too.
                Dim xFAttr As FileAttributes = My.Computer.FileSystem.GetFileInfo(FileSpec).Attributes
                If (xFAttr And FileAttributes.Hidden) <> 0 _
                Or (xFAttr And FileAttributes.ReadOnly) <> 0 _
                Or (xFAttr And FileAttributes.Encrypted) <> 0 _
                Or (xFAttr And FileAttributes.System) <> 0 Then _
                My.Computer.FileSystem.GetFileInfo(FileSpec).Attributes = FileAttributes.Archive
            End If

            ' Errors show only the system error dialog, and a cancel in that dialog is ignored
            ' rather than thrown.
            FileIO.FileSystem.DeleteFile(FileSpec, FileIO.UIOption.OnlyErrorDialogs,
                                              FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)
        End Function

        ''' <summary>
        ''' Deletes every entry of cFilesCol, or of cFoldersCol when GetFromCollectionFiles is
        ''' False, in one shell call. File entries may be ShellFileInfo objects, whose Path is used,
        ''' or plain strings; folder entries are converted with CStr.
        ''' </summary>
        Public Shared Function PribenixShellDelete(ByVal GetFromCollectionFiles As Boolean, ByVal Action As Microsoft.VisualBasic.FileIO.RecycleOption, Optional ByVal Konfirm As Boolean = False) As Boolean
            On Error Resume Next
            Dim Tstr As String = "", i As Integer, j As Integer
            If GetFromCollectionFiles Then
                For i = 1 To cFilesCol.Count
                    ' The type is matched by its full name as a string; any other item is
                    ' converted with CStr.
                    If cFilesCol(i).GetType.ToString = "GaltaRel.Helper+ShellFileInfo" Then
                        With CType(cFilesCol(i), ShellFileInfo)
                            Tstr &= .Path & vbNullChar
                        End With
                    Else
                        Tstr &= CStr(cFilesCol.Item(i)) & vbNullChar
                    End If
                Next i
                ' The collection is emptied before the delete runs, so it is empty afterwards
                ' whether or not the delete succeeds.
                cFilesCol.Clear()
            Else
                For j = 1 To cFoldersCol.Count
                    Tstr &= CStr(cFoldersCol.Item(j)) & vbNullChar
                Next j
                cFoldersCol.Clear()
            End If
            'Don't forget that
            Tstr &= vbNullChar
            Return PribenixShellDelete(Tstr, Action, Konfirm)
        End Function
        ''' <summary>
        ''' Sends a null-separated list of paths to the shell delete. SendToRecycleBin requests
        ''' undo, which puts the items in the recycle bin; Konfirm False adds no-confirmation so no
        ''' prompt appears. Returns True only when SHFileOperation returns zero.
        ''' </summary>
        Public Shared Function PribenixShellDelete(ByVal FileName As String, ByVal Action As Microsoft.VisualBasic.FileIO.RecycleOption, Optional ByVal Konfirm As Boolean = False) As Boolean
            Dim strucFile As New SHFILEOPSTRUCT, dwErrCode As Integer
            ' Cleared first so that callers such as DeleteWildcardFiles, which show this text
            ' after a failure, do not show a message left by an earlier call.
            ActionState.ReturnString = ""
            Try
                With strucFile
                    .hNameMappings = IntPtr.Zero
                    .hwnd = ProcessorHwnd
                    .wFunc = FO_DELETE
                    ' pFrom must end with two nulls, one closing the last path and one closing the
                    ' list; a single "C:\a.txt" becomes "C:\a.txt", null, null.
                    .pFrom = FileName & vbNullChar & vbNullChar
                    If Action = FileIO.RecycleOption.SendToRecycleBin Then
                        .fFlags = FOF_ALLOWUNDO
                    Else
                        .fFlags = 3
                    End If

                    If Konfirm = False Then .fFlags = .fFlags Or FOF_NOCONFIRMATION
                End With

                dwErrCode = SHFileOperation(strucFile)
            Catch ex As Exception
                ActionState.ReturnString = ex.Message
            End Try

            If dwErrCode = 0 Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Gathers the paths from cFilesCol or cFoldersCol into one null-separated list and passes
        ''' it to the core overload. Items are converted with CStr, so this overload expects plain
        ''' path strings, and ClearCollection False keeps the collection for a later call.
        ''' </summary>
        Public Shared Function PribenixShellCopyMove(ByVal GetFromCollectionFiles As Boolean, ByRef DestDir As String, ByVal Action As pribenixCopyMethod, Optional ByVal Konfirm As Boolean = False, Optional ByVal MultDest As Boolean = False, Optional ByVal Asynch As Boolean = True, Optional ByVal ClearCollection As Boolean = True) As Boolean
            On Error Resume Next
            Dim Tstr As String = "", i As Integer, j As Integer
            If GetFromCollectionFiles Then
                For i = 1 To cFilesCol.Count
                    Tstr &= CStr(cFilesCol.Item(i)) & vbNullChar
                Next i
                ' Clearing happens before the operation runs, whatever its outcome.
                If ClearCollection Then cFilesCol.Clear()
            Else
                For j = 1 To cFoldersCol.Count
                    Tstr &= CStr(cFoldersCol.Item(j)) & vbNullChar
                Next j
                If ClearCollection Then cFoldersCol.Clear()
            End If

            Return PribenixShellCopyMove(Tstr, DestDir, Action, Konfirm, MultDest, Asynch)
        End Function

        'Core fucn class : 
        Public Shared Function PribenixShellCopyMove(ByVal FileName As String, ByRef DestDir As String, ByVal Action As pribenixCopyMethod, Optional ByVal Konfirm As Boolean = False, Optional ByVal MultDest As Boolean = False, Optional ByVal Asynch As Boolean = True) As Boolean
            ' Builds the shared FileOperation for a copy or move and either runs it here or hands
            ' it to BackgroundWorker1. Any runtime error, including starting the worker while it
            ' is still busy, jumps to Errors and returns False.
            On Error GoTo Errors
            ' A new structure replaces the shared one; in asynchronous mode the DoWork handler
            ' reads this same field, so every member must be set before RunWorkerAsync.
            FileOperation = New SHFILEOPSTRUCT()
            If FileName.EndsWith(vbNullChar) = False Then FileName &= ""
            FileOperation.fAnyOperationsAborted = 0
            FileOperation.hNameMappings = New IntPtr(0)
            FileOperation.hwnd = ProcessorHwnd
            ' The caller's list already ends each path with a null, so one more null closes the
            ' list; pTo gets its own double null because with MultDest it can hold several
            ' destinations.
            FileOperation.pFrom = FileName & vbNullChar
            FileOperation.pTo = DestDir & vbNullChar & vbNullChar
            ' Destination folders that do not exist are created without asking.
            FileOperation.fFlags = FOF_NOCONFIRMMKDIR

            Select Case Action
                Case pribenixCopyMethod.sCopy
                    FileOperation.wFunc = FO_COPY
                Case pribenixCopyMethod.sMove
                    FileOperation.wFunc = FO_MOVE
                Case pribenixCopyMethod.sPasteCopy
                    FileOperation.wFunc = FO_COPY
                    ' Rename-on-collision makes the shell give the copy a new name when the target
                    ' exists, instead of asking to replace it.
                    FileOperation.fFlags = FileOperation.fFlags Or FOF_RENAMEONCOLLISION
                Case pribenixCopyMethod.sPasteMove
                    FileOperation.wFunc = FO_MOVE
                    FileOperation.fFlags = FileOperation.fFlags Or FOF_RENAMEONCOLLISION
            End Select

            ' Without Konfirm the no-confirmation flag answers every shell prompt with Yes to all.
            If Not Konfirm Then FileOperation.fFlags = FileOperation.fFlags Or FOF_NOCONFIRMATION
            ' With MultDest, pTo is read as one destination per source in the same order instead
            ' of a single target folder.
            If MultDest Then FileOperation.fFlags = FileOperation.fFlags Or FOF_MULTIDESTFILES
            ' In asynchronous mode the function returns True as soon as the worker starts; the
            ' real outcome arrives later only through the events raised by RunWorkerCompleted.
            If Asynch Then
                BackgroundWorker1.RunWorkerAsync()
                Return True
            End If

            Dim dwErrCode As Integer = SHFileOperation(FileOperation), vreturn As Boolean
            If dwErrCode = 0 Then vreturn = True Else vreturn = False
            ' A user cancel counts as failure even when the call itself returned zero, and a
            ' FileCopy Control_Status event is raised with True.
            If FileOperation.fAnyOperationsAborted = 1 Then
                vreturn = False
                RaiseMyEvent(Messkeys.General, ConnectionTypes.Control_Status, 0, 0, 0, "", "", "", "FileCopy", True, 0)
            End If
            FileOperation = Nothing
            Return vreturn
Errors:
            Return False
        End Function

        ''' <summary>
        ''' Renames one item through the shell rename operation; OldName and NewName are full paths
        ''' and each gets a trailing null. Returns False on a non-zero result or any runtime error,
        ''' and no owner window is set.
        ''' </summary>
        Public Shared Function PribenixShellRename(ByRef OldName As String, ByRef NewName As String) As Boolean
            Dim fo As New SHFILEOPSTRUCT
            On Error GoTo Errors
            With fo
                .pFrom = OldName & vbNullChar
                .pTo = NewName & vbNullChar
                .fFlags = 28
                .wFunc = FO_RENAME
            End With
            Dim result As Integer = SHFileOperation(fo)

            If result <> 0 Then
                Return False
            End If
            Return True
Errors:
            Return False
        End Function
        ''' <summary>
        ''' Behaves exactly like PribenixShellRename; SHFileOperation is already declared with the
        ''' Unicode character set, so both pass names the same way.
        ''' </summary>
        Public Shared Function PribenixShellRenameUnicode(ByRef OldName As String, ByRef NewName As String) As Boolean
            Dim fo As New SHFILEOPSTRUCT
            On Error GoTo Errors
            With fo
                .pFrom = OldName & vbNullChar
                .pTo = NewName & vbNullChar
                .fFlags = 28
                .wFunc = FO_RENAME
            End With
            Dim result As Integer = SHFileOperation(fo)

            If result <> 0 Then
                Return False
            End If
            Return True
Errors:
            Return False
        End Function
        'Instance functions and subs 
        Sub RegisterOCX(ByRef vPath As String, ByRef Doregister As Boolean)
            ' Registers or unregisters a COM server with Regsvr32 for .ocx, .dll and .ax files;
            ' any other extension only shows message 144. The process current directory is changed
            ' to the file's folder so Regsvr32 can be given the bare file name, and that change
            ' remains after the call. The empty loop below spins until Regsvr32 exits, keeping
            ' this thread busy, and all errors are swallowed.
            On Error Resume Next
            Select Case LCase(GetExtension(vPath))
                Case ".ocx", ".dll", ".ax"
                    Dim myProcess As New Process, myProcessStartInfo As ProcessStartInfo
                    Directory.SetCurrentDirectory(Path.GetDirectoryName(vPath))
                    If Doregister = True Then
                        myProcessStartInfo = New ProcessStartInfo("Regsvr32.exe", Path.GetFileName(vPath))
                    Else
                        myProcessStartInfo = New ProcessStartInfo("Regsvr32.exe", "/u " & Path.GetFileName(vPath))
                    End If
                    myProcessStartInfo.CreateNoWindow = True
                    myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
                    ' UseShellExecute must be False for the stream redirection set below to be
                    ' allowed.
                    myProcessStartInfo.UseShellExecute = False
                    myProcessStartInfo.RedirectStandardInput = True
                    myProcessStartInfo.RedirectStandardError = True
                    myProcessStartInfo.RedirectStandardOutput = True
                    myProcess.StartInfo = myProcessStartInfo
                    myProcess.Start()

                    Do Until myProcess.HasExited
                    Loop
                    myProcess.Close()
                Case Else
                    SoftFunctions.Message(Messkeys.General, 144, 0, 0, MsgBoxStyle.Exclamation, SoftName)
            End Select
        End Sub

        ''' <summary>
        ''' Deletes files whose names match any suffix in Wildcards, a list separated by "^" such as
        ''' "^.tmp^.bak". Each folder entry of cFilesCol is searched recursively with the patterns,
        ''' and each file entry is kept when its path contains one of the suffixes. Everything found
        ''' goes to one PribenixShellDelete call with confirmation on, and the outcome is reported
        ''' through RaiseMyEvent. Returns False when the collection is empty, no suffix is given or
        ''' the delete does not succeed.
        ''' </summary>
        Public Shared Function DeleteWildcardFiles(ByVal Wildcards As String, ByVal Action As Microsoft.VisualBasic.FileIO.RecycleOption) As Boolean
            On Error Resume Next
            ' An empty collection returns at once without raising any status event.
            If cFilesCol.Count = 0 Then Return False
            Dim vReturn As Boolean

            Dim vSuffixes() As String, choosenWildcards(12) As String, _
            vPatterns() As String, FolderFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim n As Integer, j As Integer, strK As String, k As Integer, filestoDelete As String
            ' Empty suffixes are dropped, as a bare "*" would take every file of the folders.
            vSuffixes = Wildcards.Split({"^"c}, StringSplitOptions.RemoveEmptyEntries)
            If vSuffixes.Length = 0 Then Return False
            filestoDelete = ""
            ' The pattern array always has 13 slots, so missing slots repeat the first suffix and
            ' suffixes after the thirteenth are not used for folders. For "^.tmp^.bak" the slots
            ' are "*.tmp", "*.bak" and then "*.tmp" eleven more times.
            For n = 0 To 12 Step 1
                If n <= vSuffixes.Length - 1 Then
                    choosenWildcards(n) = "*" & vSuffixes(n)
                Else
                    choosenWildcards(n) = "*" & vSuffixes(0)
                End If
            Next n
            vPatterns = New String() {choosenWildcards(0), choosenWildcards(1), choosenWildcards(2), _
           choosenWildcards(3), choosenWildcards(4), choosenWildcards(5), choosenWildcards(6), _
           choosenWildcards(7), choosenWildcards(8), choosenWildcards(9), choosenWildcards(10), _
           choosenWildcards(11), choosenWildcards(12)}
            For j = 1 To cFilesCol.Count
                strK = CStr(cFilesCol.Item(j))
                If Folders.IsFolder(strK) Then
                    ' The folder and all its subfolders are searched with every pattern, and each
                    ' file found is added to the list.
                    FolderFiles = My.Computer.FileSystem.GetFiles(strK, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, vPatterns)
                    For k = 0 To FolderFiles.Count - 1 Step 1
                        filestoDelete &= FolderFiles.Item(k) & vbNullChar
                    Next k
                Else
                    ' For a file entry the test is a case-insensitive substring match anywhere in
                    ' the path, so ".tmp" also accepts "C:\x\a.tmp.txt".
                    For k = 0 To vSuffixes.Length - 1 Step 1
                        If vSuffixes(k) > "" Then
                            If InStr(strK, vSuffixes(k)) > 0 Then
                                filestoDelete &= strK & vbNullChar

                            End If
                        End If
                    Next k
                End If
            Next j
            ' Under Option Compare Text, comparing with "" using > is True for any non-empty
            ' string.
            If filestoDelete > "" Then
                ' Konfirm is passed as True here, so the shell asks before deleting, unlike the
                ' default of the delete overloads.
                If PribenixShellDelete(filestoDelete, Action, True) Then
                    RaiseMyEvent(Messkeys.Browser, ConnectionTypes.InfoStatus, 21, 0, 0, "", "", "", "", 0, 0) : vReturn = True
                Else
                    ' Status message 26 carries whatever text PribenixShellDelete left in
                    ' ActionState.ReturnString.
                    RaiseMyEvent(Messkeys.Browser, ConnectionTypes.InfoStatus, 26, ActionState.ReturnString, 0, "", "", "", "", 0, 0)
                End If
            Else
                RaiseMyEvent(Messkeys.General, ConnectionTypes.InfoStatus, 151, 0, 0, "", "", "", "", 0, 0)
            End If
            filestoDelete = ""
            Return vReturn
        End Function


        ''' <summary>
        ''' Reads the file line by line and returns True at the first line containing SearchWord,
        ''' compared case-insensitively, so a word broken across two lines is not found. The reader
        ''' is created before the Try, so a missing or locked file throws to the caller; errors
        ''' while reading are stored in Info.FII.Erroro and give False.
        ''' </summary>
        Public Shared Function SearchTextInFile(ByVal vFilePath As String, ByVal SearchWord As String) As Boolean

            Dim vString As String = String.Empty
            Dim objReader As StreamReader
            Dim vReturn As Boolean = False
            objReader = New StreamReader(vFilePath)
            Try
                Do While objReader.Peek <> -1
                    vString = objReader.ReadLine
                    If InStr(vString, SearchWord, CompareMethod.Text) > 0 Then
                        vReturn = True
                        GoTo Ender
                    End If
                Loop
' Ender is reached both after a match and at the end of the file; the Finally block closes the
' reader again, which a disposed StreamReader accepts.
Ender:
                objReader.Dispose()
            Catch mess As Exception
                Info.FII.Erroro = mess.Message
                vReturn = False

            Finally
                If objReader IsNot Nothing Then objReader.Close()
            End Try
            Return vReturn
        End Function
        ''' <summary>
        ''' Creates or overwrites a .lnk file at ShortcutPath through the Windows Script Host,
        ''' creating its folder when missing. An empty description is replaced by the shell type
        ''' name of the target, obtained by calling Info.InitFileName and then Info.FileDescription.
        ''' Errors return False with the message in ActionState.ReturnString.
        ''' </summary>
        Public Function CreateShortCut(ByVal ShortCutDescription As String, ByVal TargetFilePath As String, ByVal ShortcutPath As String, _
                         ByVal IconFile As String, ByVal Args As String, ByVal Hotkeyo As String, _
                         Optional ByVal IconNumber As Integer = -1) As Boolean

            Try
                Dim LinkName As String = ShortcutPath
                If Directory.Exists(Path.GetDirectoryName(LinkName)) = False Then _
                Directory.CreateDirectory(Path.GetDirectoryName(LinkName))

                Dim oShell As New WshShellClass
                Dim oLink As IWshShortcut = oShell.CreateShortcut(LinkName)
                oLink.TargetPath = TargetFilePath
                oLink.WindowStyle = 1	 '(Normal window)

                If ShortCutDescription = "" Then
                    Info.InitFileName(TargetFilePath)
                    ShortCutDescription = Info.FileDescription
                End If
                oLink.Description = ShortCutDescription
                oLink.Arguments = Args
                ' The working directory is always the target's own folder.
                oLink.WorkingDirectory = Path.GetDirectoryName(TargetFilePath)

                ' IconNumber 0 or more gives "file, index", so "C:\app\icons.dll" with 2 becomes
                ' "C:\app\icons.dll, 2"; otherwise IconFile alone, or the target itself when
                ' IconFile is empty.
                If IconNumber > -1 Then
                    oLink.IconLocation = IconFile & ", " & IconNumber
                ElseIf IconFile > "" Then
                    oLink.IconLocation = IconFile
                Else
                    oLink.IconLocation = TargetFilePath
                End If

                oLink.Hotkey = Hotkeyo
                oLink.Save()
                Return True
            Catch ex As Exception
                ActionState.ReturnString = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Rewrites an existing shortcut, taking each value from its argument when that is
        ''' non-empty or not -1, and otherwise from the shared Info.FII. FII must already describe
        ''' this same link, as Info.IfLink or Info.GetLinkInfo leave it, or values from another file
        ''' are written. Arguments fall back to FII.AttributesDesc, the field where those methods
        ''' store a link's arguments. Errors return False with the message in
        ''' ActionState.ReturnString.
        ''' </summary>
        Public Function EditShortCut(ByVal EditedLinkPath As String, Optional ByVal ShortCutDescription As String = "", _
                         Optional ByVal TargetFilePath As String = "", _
                         Optional ByVal IconFile As String = "", Optional ByVal Args As String = "", _
                         Optional ByVal IconNumber As Integer = -1, Optional ByVal Hotkey As String = "", _
                         Optional ByVal StartWindow As Short = -1, Optional ByVal WorkingDirectory As String = "") As Boolean

            Try
                Dim oShell As New WshShellClass
                Dim oLink As IWshShortcut = oShell.CreateShortcut(EditedLinkPath)
                If TargetFilePath > "" Then
                    oLink.TargetPath = TargetFilePath
                Else
                    ' An empty TargetFilePath keeps the target that was read from the link into
                    ' FII.
                    oLink.TargetPath = Info.FII.Path
                End If
                If StartWindow > -1 Then
                    oLink.WindowStyle = StartWindow
                Else
                    oLink.WindowStyle = Info.FII.WindowStyle
                End If
                If ShortCutDescription > "" Then
                    oLink.Description = ShortCutDescription
                Else
                    oLink.Description = Info.FII.Description
                End If
                If oLink.Description = "" Then ' should handle errors when recreating shortcuts
                    Info.InitFileName(TargetFilePath)
                    oLink.Description = Info.FileDescription
                End If
                If IconNumber > -1 Then
                    oLink.IconLocation = IconFile & ", " & IconNumber
                ElseIf IconFile > "" Then
                    oLink.IconLocation = IconFile
                Else
                    oLink.IconLocation = Info.FII.IconLocation
                End If
                If Args > "" Then
                    oLink.Arguments = Args
                Else
                    oLink.Arguments = Info.FII.AttributesDesc
                End If

                If Hotkey > "" Then
                    oLink.Hotkey = Hotkey
                Else
                    oLink.Hotkey = Info.FII.Hotkey
                End If
                If WorkingDirectory > "" Then
                    oLink.WorkingDirectory = WorkingDirectory
                Else
                    oLink.WorkingDirectory = Info.FII.WorkingDirectory
                End If
                ' When WorkingDirectory is empty and a new target is given, this replaces the value
                ' taken from FII just above with the target's folder.
                If WorkingDirectory = "" And TargetFilePath > "" Then
                    oLink.WorkingDirectory = Path.GetDirectoryName(TargetFilePath)
                End If
                oLink.Save()
                Return True
            Catch ex As Exception
                ActionState.ReturnString = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Runs on a worker thread with the structure PribenixShellCopyMove filled. A non-zero
        ''' result or a user cancel sets e.Cancel, which RunWorkerCompleted receives as e.Cancelled.
        ''' </summary>
        Private Shared Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) _
        Handles BackgroundWorker1.DoWork
            On Error Resume Next
            Dim dwErrCode As Integer = SHFileOperation(FileOperation)
            If dwErrCode <> 0 Then e.Cancel = True
            If FileOperation.fAnyOperationsAborted = 1 Then e.Cancel = True
            FileOperation = Nothing
        End Sub

        ''' <summary>
        ''' Raises Completed and then a FileCopy Control_Status event whose flag is e.Cancelled, the
        ''' only failure signal of an asynchronous copy or move. DoWork never sets e.Result, so that
        ''' argument is Nothing.
        ''' </summary>
        Private Shared Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles BackgroundWorker1.RunWorkerCompleted
            On Error Resume Next
            FileOperation = Nothing
            RaiseMyEvent(Messkeys.General, ConnectionTypes.Completed, 0, 0, 0, "", "", "", "", 0, 0)
            RaiseMyEvent(Messkeys.General, ConnectionTypes.Control_Status, 0, 0, 0, "", "", "", "FileCopy", e.Cancelled, e.Result)
        End Sub
        'Others
        Public Function SignFile(ByVal FileToSign As String, ByVal UseSignExe As Boolean) As Boolean

            ' Signing settings come from the "Sign" registry key. Returns True on success, the
            ' inverse of vFailed.
            Dim vFailed As Boolean, vCertSubjectName As String, _
            xPfx As String, xPvk As String, iDescript As String, vSpc As String, TimeS As String, Urlo As String
            xPfx = Reg.GetValue(True, "Sign", "Pfx", Nothing)
            xPvk = Reg.GetValue(True, "Sign", "Pvk", Nothing)
            iDescript = Reg.GetValue(True, "Sign", "Description", Nothing)
            vSpc = Reg.GetValue(True, "Sign", "Spc", Nothing)
            TimeS = Reg.GetValue(True, "Sign", "TimeStamp", Nothing)
            Urlo = Reg.GetValue(True, "Sign", "Url", Nothing)
            ' The signing tools are looked for in the parent of the system folder, for example
            ' C:\Windows for C:\Windows\System32, and the current directory is moved there.
            Dim dirx As String = Path.GetDirectoryName(Environment.SystemDirectory)
            ChDir(dirx) : Dim myProcess As New Process
            Dim StandardOutput As String

            myProcess.StartInfo.CreateNoWindow = True
            myProcess.StartInfo.UseShellExecute = False
            myProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

            If UseSignExe Then
                ' When the tool is missing, a warning naming it is raised and vFailed is returned
                ' while still False, so the caller sees failure, the opposite of the final Return
                ' Not vFailed.
                If My.Computer.FileSystem.FileExists(Combine(dirx, "Signcode.exe")) = False Then _
                RaiseMyEvent(Messkeys.General, ConnectionTypes.Warning, 136, 137, 0, "", "", "", "Signcode.exe", "", "") : myProcess = Nothing : Return vFailed
                myProcess.StartInfo.FileName = dirx & "\Signcode.exe"
                ' The SPC, PVK, description and file are quoted, but Urlo and TimeS are inserted
                ' unquoted, so those two values must not contain spaces.
                myProcess.StartInfo.Arguments = "-spc " & Chr(34) & vSpc & Chr(34) & " -v " & Chr(34) & xPvk & _
                Chr(34) & " -n " & Chr(34) & iDescript & Chr(34) & " -i " & Urlo & " -" & "$ individual -t " & TimeS & " " & Chr(34) & FileToSign & Chr(34)
                myProcess.StartInfo.RedirectStandardOutput = True
                myProcess.Start()
                ' The wait loop keeps the interface responsive through SoftFunctions.EventDo while
                ' the tool runs.
                Do
                    SoftFunctions.EventDo()
                Loop Until myProcess.HasExited
                ' Only a non-zero exit code leads to reading standard output, and failure is
                ' declared only when that output is non-empty and lacks the success word searched
                ' for.
                If myProcess.ExitCode Then
                    StandardOutput = myProcess.StandardOutput.ReadToEnd()
                    If StandardOutput > "" Then

                        If InStr(LCase(StandardOutput), "succedded") = 0 Then
                            vFailed = True
                            RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 126, StandardOutput, 0, "", "", "", "", "", "")
                        End If
                    End If
                End If
            Else
                If My.Computer.FileSystem.FileExists(Combine(dirx, "Signtool.exe")) = False Then _
                RaiseMyEvent(Messkeys.General, ConnectionTypes.Warning, 136, 137, 0, "", "", "", "Signtool.exe", "", "") : myProcess = Nothing : Return vFailed
                myProcess.StartInfo.FileName = dirx & "\Signtool.exe"
                ' The value after /p is the current text of ActionState.ReturnString, so the
                ' caller must place it there before calling.
                myProcess.StartInfo.Arguments = "sign /f " & Chr(34) & xPfx & Chr(34) & " /p " & ActionState.ReturnString & " /d " & _
                Chr(34) & iDescript & Chr(34) & " /du " & Urlo & " /t " & TimeS & " " & Chr(34) & FileToSign & Chr(34)
                myProcess.StartInfo.RedirectStandardOutput = True
                myProcess.StartInfo.RedirectStandardError = True
                myProcess.Start()
                Do
                    SoftFunctions.EventDo()
                Loop Until myProcess.HasExited
                ' A positive exit code is a failure; the error stream is used, falling back to
                ' standard output when it is empty, and the text goes into error status 126.
                If myProcess.ExitCode > 0 Then
                    StandardOutput = myProcess.StandardError.ReadToEnd()
                    If StandardOutput = "" Then StandardOutput = myProcess.StandardOutput.ReadToEnd()
                    vFailed = True
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 126, StandardOutput, 0, "", "", "", "", "", "")
                End If
            End If
            myProcess = Nothing
            Return Not vFailed
        End Function

        ''' <summary>
        ''' Concatenates the parts listed in JustFilesTable, in row order, into FileTarget inside
        ''' DestLocFolder. Each part's Location is combined with DestLocFolder, so relative names
        ''' are read from that same folder and rooted paths are used as they are. Errors raise
        ''' status 39; otherwise UpdateFileInfo and Completed 133 are raised, also after an abort.
        ''' </summary>
        Public Sub JoinFiles(ByVal FileTarget As String, ByVal DestLocFolder As String)
            Dim i As Int32, vPartName As String
            Dim vBufferSize As Int32
            Dim BufferSegment As Int32
            Dim bReadStream() As Byte
            ' Without listed parts or a target name nothing is joined; the folder must also pass
            ' Folders.IsAccessible.
            If JustFilesTable.Rows.Count = 0 Then _
            SoftFunctions.Message(Messkeys.FileTools, 44, 45, 0, MsgBoxStyle.Information, 0) : Exit Sub
            If FileTarget = "" Then SoftFunctions.Message(Messkeys.FileTools, 40, 0, 0, MsgBoxStyle.Information, 0) : Exit Sub
            If Not Folders.IsAccessible(DestLocFolder, True) Then Exit Sub

            ' The target is opened below with FileMode.Create, which truncates an existing file of
            ' that name, and because it is opened before the Try a failure there propagates to the
            ' caller.
            Dim WriteTargetFile As String = Combine(DestLocFolder, FileTarget), vFailed As Boolean = False
            'Create a new file and a new stream reader in target location

            Dim WriteFstream As New FileStream(WriteTargetFile, FileMode.Create, FileAccess.Write, FileShare.Write)
            Try
                For i = 1 To JustFilesTable.Rows.Count Step 1
                    vPartName = CType(JustFilesTable.Rows.Item(i - 1), HelperTables.JustFilesRow).Location
                    RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Instatus, 46, vPartName, 0, "", "", "", "", 0, 0)
                    'Create file stream to read from source location
                    Dim ReadFileFstream As New FileStream(Combine(DestLocFolder, vPartName), FileMode.Open, FileAccess.Read, FileShare.Read)
                    vBufferSize = 1048576 'One MB at a time
                    ' A part shorter than 1 MB gets a buffer of its own size; a zero-length part
                    ' gets an empty buffer, whose first Read returns 0 and ends the loop.
                    If ReadFileFstream.Length < vBufferSize Then vBufferSize = ReadFileFstream.Length
                    ReDim bReadStream(vBufferSize - 1)
                    'Actual reading from file a chunk
                    Do
                        BufferSegment = ReadFileFstream.Read(bReadStream, 0, bReadStream.Length)
                        If BufferSegment > 0 Then WriteFstream.Write(bReadStream, 0, BufferSegment) Else Exit Do
                        SoftFunctions.EventDo()
                        ' An abort ends the current part after its last chunk, and the outer check
                        ' then ends the part loop as well.
                        If ScanResponse = ScanFilesResponse.Aborted Then _
                        Exit Do
                    Loop
                    'Update progress bar
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressValue, Mathematic.PercentOf(i, JustFilesTable.Rows.Count), 0, 0, "", "", "", "", 0, 0)
                    ReadFileFstream.Close()
                    ReadFileFstream.Dispose()

                    SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then _
                    Exit For
                Next i
            Catch mess As Exception
                vFailed = True
                RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.ErrorStatus, 39, mess.Message, 0, "", "", "", "", 0, 0)
            Finally
                'Do some cleaning
                If vFailed = False Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Control_Status, WriteFstream.Name, "", "", "", "", "", "UpdateFileInfo", 0, 0)
                If vFailed = False Then RaiseMyEvent(Messkeys.General, ConnectionTypes.Completed, 133, WriteTargetFile, 0, "", "", "", "", 0, 0)
            End Try

            ' The writer is flushed and closed only after the Finally block, so the completion
            ' events are raised before the joined file is closed.
            WriteFstream.Flush()
            WriteFstream.Close()
            WriteFstream.Dispose()
        End Sub
        ''' <summary>
        ''' Cuts FileToSplit into parts of SegSize bytes, named after the source with a three-digit
        ''' counter such as "movie.avi.001", in DestLocFolder. For 2,500,000 bytes and SegSize
        ''' 1,000,000, tl is 3 and the parts hold 1,000,000, 1,000,000 and 500,000 bytes. Errors
        ''' raise status 39; otherwise Completed 132 is raised.
        ''' </summary>
        Public Sub SplitFile(ByVal FileToSplit As String, ByVal SegSize As Long, ByVal DestLocFolder As String)
            Dim WriteFstream As FileStream, tl As Int32, Idxi As Int32, vFI As FileInfo, FileLen As Long,
             FsegSize As Long, multiCD As Boolean, vSourceEnded As Boolean, cdSize As Long, bReadStream() As Byte, vBufferSize As Int32,
            TWFile As String, BufferSegment As Int32, vFailed As Boolean
            'Check inputs
            If SegSize = 0 Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Warning, 34, 32, 0, "", "", "", "", 0, 0) : Exit Sub
            ' The zero test comes first, so a zero size gets message 32 rather than the below-1024
            ' message 35.
            If SegSize < 1024 Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Warning, 34, 35, 0, "", "", "", "", 0, 0) : Exit Sub
            If Not Folders.IsAccessible(DestLocFolder, True) Then Exit Sub

            'Allocate Segment size with File, if Segment size > file size cancel
            vFI = New FileInfo(FileToSplit) : FileLen = vFI.Length : vFI = Nothing
            ' A file no larger than one segment is refused, so every split gives at least two
            ' parts.
            If SegSize >= FileLen Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Warning, 34, 33, 0, "", "", "", "", 0, 0) : Exit Sub

            'Calculate segments
            tl = CType(Math.Ceiling(FileLen / SegSize), Integer)
            'Calculate read file segments (typical 1 MB)
            vBufferSize = 1048576
            ' The read buffer never exceeds one segment, so a SegSize of 4096 reads 4096 bytes at
            ' a time.
            If SegSize < vBufferSize Then vBufferSize = SegSize
            'Check if it's a CD or Dvd and media size
            multiCD = False : vSourceEnded = False : cdSize = 0
            ' Drives.OneDriveInfo fills Drives.DRW for the destination, which the check below
            ' reads.
            Drives.OneDriveInfo(DestLocFolder)
            If Drives.DRW.DriveType = IO.DriveType.CDRom Or Drives.DRW.DriveType = IO.DriveType.Removable Then
                ' On a CD or removable destination the first segment must fit the free space, or
                ' the split is refused with warning 37.
                If SegSize > Drives.DRW.FreeSizeB Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Warning, 34, 37, 0, "", "", "", "", 0, 0) : Exit Sub
                multiCD = True
                cdSize = Drives.DRW.FreeSizeB
            End If
            'Open source file
            Dim ReadFileFstream As New FileStream(FileToSplit, FileMode.Open, FileAccess.Read, FileShare.Read)
            Try
                For Idxi = 1 To tl
                    ' The "000" format zero-pads the index: 1 gives ".001", 12 gives ".012" and
                    ' 1000 gives ".1000".
                    TWFile = IO.Path.GetFileName(FileToSplit) & "." & Microsoft.VisualBasic.Format(Idxi, "000")
                    RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Instatus, 36, TWFile, 0, "", "", "", "", 0, 0)

                    WriteFstream = New FileStream(Combine(DestLocFolder, TWFile), FileMode.Create, FileAccess.Write, FileShare.Write)

                    ' The buffer is reallocated and the byte count of the part reset for each
                    ' part.
                    ReDim bReadStream(vBufferSize - 1) : BufferSegment = 0 : FsegSize = 0 'Set variables

                    ' Read segment per segment
                    Do
                        ' Each read asks for no more than what remains of the segment, so a part
                        ' never exceeds SegSize even when SegSize is not a multiple of the buffer;
                        ' FsegSize counts the bytes of the current part.
                        BufferSegment = ReadFileFstream.Read(bReadStream, 0, CInt(Math.Min(bReadStream.Length, SegSize - FsegSize))) : FsegSize += BufferSegment
                        If BufferSegment > 0 Then WriteFstream.Write(bReadStream, 0, BufferSegment)
                        ' Check if segment is completed
                        If FsegSize >= SegSize Then Exit Do
                        'Check if reached end of file
                        If ReadFileFstream.Position >= FileLen Then vSourceEnded = True : Exit Do
                        SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then _
                        Exit Do
                    Loop
                    WriteFstream.Flush()
                    WriteFstream.Close()
                    WriteFstream.Dispose()
                    ' Progress is parts written over total parts.
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressValue, Mathematic.PercentOf(Idxi, tl), 0, 0, "", "", "", "", 0, 0)

                    RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Control_Status, WriteFstream.Name, "", "", "", "", "", "UpdateFileInfo", 0, 0)

                    ' vSourceEnded is set when the source has been read to the end, so the part
                    ' loop ends after that part is closed, as it does after a user abort.
                    If vSourceEnded Or ScanResponse = ScanFilesResponse.Aborted Then Exit For 'error checking
                    ' cdSize is the free space measured once before the loop and is not reduced as
                    ' parts are written, while FsegSize is the size of the part just closed.
                    If multiCD = True AndAlso FsegSize + vBufferSize >= cdSize Then
                        ' Only a Cancel answer stops the split; any other answer goes on with the
                        ' next part.
                        If SoftFunctions.Message(Messkeys.FileTools, 38, 0, 0, MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Information, SoftName) = MsgBoxResult.Cancel Then Exit For 'Message for media size
                    End If
                Next Idxi
            Catch mess As Exception
                vFailed = True
                RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 39, mess.Message, 0, "", "", "", "", 0, 0)
            Finally
                If vFailed = False Then RaiseMyEvent(Messkeys.General, ConnectionTypes.Completed, 132, FileToSplit, 0, "", "", "", "", 0, 0)
            End Try
            ReadFileFstream.Close()
            ReadFileFstream.Dispose()
        End Sub

        'Common Class Functions/Subs
        Public Shared Function CheckActionStatus(ByVal vFile As Helper.ShellFileInfo, ByVal ForAction As pribenixCopyMethod) As Boolean
            ' Forwards the item's path and folder flag to the string overload.
            On Error Resume Next
            With vFile
                Return CheckActionStatus(.Path, ForAction, .IsFolder)
            End With
        End Function
        ''' <summary>
        ''' Decides whether vFile may be acted on and logs a row in ActionLogTable when it may not.
        ''' Shell namespace paths starting with "::{" and empty paths pass at once. Unless
        ''' AllowShredOverwrite is set, a read-only file fails with "File is read only"; otherwise
        ''' the item passes when its access rules, explicit and inherited, read as NTAccount names,
        ''' hold at least one Allow rule. The row puts the path in SourceFile for sDelete and in
        ''' TargetFile for any other action.
        ''' </summary>
        Public Shared Function CheckActionStatus(ByVal vFile As String, ByVal ForAction As pribenixCopyMethod, ByVal isFolder As Boolean) As Boolean
            Dim vAllowed As Boolean = False
            ActionState.ReturnString = ""
            ' Or evaluates both sides, which does no harm here because both are plain string
            ' tests.
            If vFile.StartsWith("::{") Or vFile = "" Then Return True
            Try
                ' Errors in this first check are ignored, so a path whose info cannot be read goes
                ' on to the access-rule check.
                If Not CBool(Reg.GetValue(True, "Options\FileBrowser", "AllowShredOverwrite", False)) Then
                    If My.Computer.FileSystem.GetFileInfo(vFile).IsReadOnly Then ActionState.ReturnString = "File is read only" : GoTo Errors2
                End If
            Catch ex As Exception

            End Try

            Try

                If isFolder Then
                    ' Only the presence of some Allow rule is tested, not which account or right
                    ' it grants, and Deny rules are not weighed against it.
                    Dim authsD As AuthorizationRuleCollection = Directory.GetAccessControl(vFile).GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
                    If authsD.Count > 0 Then
                        For Each rar As FileSystemAccessRule In authsD
                            If rar.AccessControlType = AccessControlType.Allow Then vAllowed = True : Exit For
                        Next
                    Else
                        ActionState.ReturnString = "Unauthorized Access"
                    End If
                Else
                    Dim authsF As AuthorizationRuleCollection = File.GetAccessControl(vFile).GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))
                    If authsF.Count > 0 Then
                        For Each rar2 As FileSystemAccessRule In authsF
                            If rar2.AccessControlType = AccessControlType.Allow Then vAllowed = True : Exit For
                        Next
                    Else
                        ActionState.ReturnString = "Unauthorized Access"
                    End If
                End If

            Catch ex As UnauthorizedAccessException
                vAllowed = False
                ActionState.ReturnString = ex.Message
                RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 150, ex.Message, 0, "", "", "", "", 0, 0)
            Catch ex As Exception
                vAllowed = False
                ActionState.ReturnString = ex.Message
                RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 150, ex.Message, 0, "", "", "", "", 0, 0)
            End Try
Errors2:
            If vAllowed = False Then
                Dim ActionTableRow As HelperTables.ActionStatusRow = ActionLogTable.NewActionStatusRow
                Dim bImage As System.Drawing.Bitmap
                ' The row's icon is the default shell image for the path converted to bytes, and
                ' the bitmap is disposed once converted.
                bImage = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(vFile, True)
                ActionTableRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bImage)
                bImage.Dispose()
                Select Case ForAction
                    Case pribenixCopyMethod.sDelete
                        ActionTableRow.TargetFile = ""
                        ActionTableRow.SourceFile = vFile
                    Case Else
                        ActionTableRow.TargetFile = vFile
                        ActionTableRow.SourceFile = ""
                End Select

                ActionTableRow.FileName = GetFileName(vFile)
                ActionTableRow.Status = ActionState.ReturnString
                ' The row is added before False is returned, so callers read ActionLogTable for
                ' the list of refused items.
                ActionLogTable.Rows.Add(ActionTableRow)
                Return False
            Else
                Return vAllowed
            End If
        End Function

        ''' <summary>
        ''' Asks for a file name and creates the file in vDirpath, refusing a name that already
        ''' exists. A name ending in .zip gets a fixed 22-byte content and every other name an empty
        ''' file. Success raises Completed 152 once the file exists, and any error raises Completed
        ''' 153 with the message.
        ''' </summary>
        Public Shared Sub CreateNewFile(ByVal vDirpath As String)
            Dim vFile As String, vExt As String, vBytes() As Byte
            Try
                If Not Folders.IsAccessible(vDirpath, True) Then Exit Sub

                SoftFunctions.SetInputDialog(SoftName, SoftFunctions.SI(Messkeys.General, 111), "", False, 0, 0)

                If SoftFunctions.InputDialogSet.Accepted Then
                    vFile = Combine(vDirpath, SoftFunctions.InputDialogSet.UserAnswer)
                    ' An existing file is never replaced: message 55 names it and the sub ends.
                    If My.Computer.FileSystem.FileExists(vFile) Then _
                    SoftFunctions.Message(Messkeys.Browser, 55, vFile, 0, MsgBoxStyle.Exclamation, SoftName) : Exit Sub
                    vExt = LCase(GetExtension(vFile))
                    If vExt = ".zip" Then

                        ' ReDim with 21 gives 22 bytes, indexes 0 to 21; only the first four are
                        ' set and the rest stay zero.
                        ReDim vBytes(21)
                        vBytes(0) = 80
                        vBytes(1) = 75
                        vBytes(2) = 5
                        vBytes(3) = 6


                        System.IO.File.WriteAllBytes(vFile, vBytes)
                    Else
                        ' File.Create returns an open stream, which is disposed at once so the new
                        ' file is not left locked.
                        File.Create(vFile).Dispose()
                    End If

                    If My.Computer.FileSystem.FileExists(vFile) Then _
                    RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Completed, 152, 0, 0, "", "", "", "", 0, 0)
                End If
            Catch ex As Exception
                RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Completed, 153, 0, 0, "", "", "", ex.Message, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Copies one file by streaming it in chunks of about 1 MB, then gives the copy the
        ''' source's last write time and attributes. A read-only or hidden destination is replaced
        ''' only with AllowOverwriteHidden; otherwise the copy is skipped, returns True and is
        ''' logged when FeedToActionTable is set. Size mismatches and exceptions are logged when
        ''' FeedToActionTable is set and make the result False only when it is not, so with logging
        ''' on ActionLogTable holds the outcome.
        ''' </summary>
        Public Shared Function BinaryReadWrite(ByVal SourceFile As String, ByVal DestinationFile As String, _
                                               ByVal ErrorMessages As Boolean, ByVal AllowOverwriteHidden As Boolean, _
                                               ByVal FeedToActionTable As Boolean) As Boolean
            Dim vFailed As Boolean = False, ReadFileFstream As FileStream, WriteFstream As FileStream, _
            bReadStream() As Byte, vLenFile As Long, vPercent As Integer, UsePrg As Boolean = False, _
            vAttributes As FileAttributes, vDAttributes As FileAttributes, SpecTrue As Boolean = False, vProceed As Boolean = True
            Try
                Dim SourceInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(SourceFile)
                vAttributes = SourceInfo.Attributes : vDAttributes = vAttributes

                If My.Computer.FileSystem.FileExists(DestinationFile) Then
                    Dim TargetInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(DestinationFile)
                    If (TargetInfo.Attributes And FileAttributes.ReadOnly) <> 0 _
                        Or (TargetInfo.Attributes And FileAttributes.Hidden) <> 0 Then
                        ' The log row is written only when overwriting is not allowed, because an
                        ' allowed overwrite goes ahead.
                        If FeedToActionTable And AllowOverwriteHidden = False Then
                            Dim ActionTableRow As HelperTables.ActionStatusRow = ActionLogTable.NewActionStatusRow
                            Dim bImage As System.Drawing.Bitmap
                            bImage = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(DestinationFile, True)
                            ActionTableRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bImage)
                            bImage.Dispose()
                            ActionTableRow.TargetFile = DestinationFile
                            ActionTableRow.SourceFile = SourceFile
                            ActionTableRow.FileName = GetFileName(DestinationFile)
                            ActionTableRow.Status = SoftFunctions.SI(Messkeys.FileTools, 17)
                            ActionLogTable.Rows.Add(ActionTableRow)
                        End If
                        ' With overwriting allowed, the old destination's attributes are kept in
                        ' vDAttributes for the new copy, then reset to Archive so Delete is not
                        ' refused.
                        If AllowOverwriteHidden Then
                            vDAttributes = TargetInfo.Attributes
                            SpecTrue = True
                            TargetInfo.Attributes = FileAttributes.Archive
                            TargetInfo.Delete()
                        Else
                            vProceed = False
                        End If
                    End If
                End If

                If vProceed Then
                    Folders.IfDirDontExistCreate(DestinationFile)
                    ReadFileFstream = New FileStream(SourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                    WriteFstream = New FileStream(DestinationFile, FileMode.Create, FileAccess.Write, FileShare.Write)

                    ' Only files over 10 MB, 10,485,760 bytes, open the progress display and get a
                    ' percentage per chunk.
                    If ReadFileFstream.Length > 10485760 Then _
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressControl, 0, 0, 0, "", "", "", "openprogress", 0, 0) : _
                    RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressControl, 0, 0, 0, "", "", "", "destlistviewendupdate", 0, 0) : UsePrg = True

                    ' VB arrays include their upper bound, so this buffer holds 1,048,577 bytes.
                    ReDim bReadStream(1048576) : Dim knt As Integer
                    Do
                        knt = ReadFileFstream.Read(bReadStream, 0, bReadStream.Length)
                        If knt > 0 Then WriteFstream.Write(bReadStream, 0, knt) Else Exit Do
                        ' Bytes are counted only when the progress display was opened.
                        If UsePrg Then vLenFile += knt : _
                        vPercent = Mathematic.PercentOf(vLenFile, ReadFileFstream.Length) : _
                        RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressValue, vPercent, ReadFileFstream.Length, 0, "", "", "", "", 0, 0)
                        SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then _
                        Exit Do
                    Loop
                    ' Files over 250 MB, 262,144,000 bytes, also raise status 100 after the copy.
                    If ReadFileFstream.Length > 262144000 Then RaiseMyEvent(Messkeys.FileTools, ConnectionTypes.Instatus, 100, SourceFile, 0, "", "", "", "", 0, 0)
                    WriteFstream.Flush()
                    WriteFstream.Close()
                    WriteFstream.Dispose()

                    ReadFileFstream.Close()
                    ReadFileFstream.Dispose()

                    Dim DestinationInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(DestinationFile)

                    ' The time is set before the attributes, because a read-only attribute applied
                    ' first would make changing the time fail.
                    DestinationInfo.LastWriteTime = SourceInfo.LastWriteTime
                    ' vDAttributes is the source's attributes, or the replaced destination's when
                    ' an overwrite was allowed, so a read-only source gives a read-only copy.
                    DestinationInfo.Attributes = vDAttributes

                    ' An aborted or short copy fails this length check.
                    If DestinationInfo.Length <> SourceInfo.Length Then
                        If FeedToActionTable Then
                            Dim ActionTableRow As HelperTables.ActionStatusRow = ActionLogTable.NewActionStatusRow
                            Dim bImage As System.Drawing.Bitmap
                            bImage = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(SourceFile, True)
                            ActionTableRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bImage)
                            bImage.Dispose()
                            ActionTableRow.TargetFile = DestinationFile
                            ActionTableRow.SourceFile = SourceFile
                            ActionTableRow.FileName = GetFileName(DestinationFile)
                            ActionTableRow.Status = SoftFunctions.SI(Messkeys.General, 165)
                            ActionLogTable.Rows.Add(ActionTableRow)
                        Else
                            vFailed = True
                        End If
                    End If
                End If
            Catch ex As Exception
                ' ErrorMessages only controls the message box; FeedToActionTable decides whether
                ' the error is logged or returned as False, and ActionState.ReturnString gets the
                ' text in both cases.
                If ErrorMessages Then SoftFunctions.Message(Messkeys.General, 112, ex.Message, 0, MsgBoxStyle.Critical, 0)
                If FeedToActionTable Then
                    Dim ActionTableRow As HelperTables.ActionStatusRow = ActionLogTable.NewActionStatusRow
                    Dim bImage As System.Drawing.Bitmap
                    bImage = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(SourceFile, True)
                    ActionTableRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bImage)
                    bImage.Dispose()
                    ActionTableRow.TargetFile = DestinationFile
                    ActionTableRow.SourceFile = SourceFile
                    ActionTableRow.FileName = GetFileName(DestinationFile)
                    ActionTableRow.Status = ex.Message
                    ActionLogTable.Rows.Add(ActionTableRow)
                Else
                    vFailed = True
                End If
                ActionState.ReturnString = ex.Message
            End Try
            Return Not vFailed
        End Function
        ''' <summary>
        ''' Overwrites a file twice in place, first with zeros and then with random bytes, and then
        ''' deletes it permanently. A missing file counts as done and returns True. Hidden or
        ''' read-only files are refused and logged unless the AllowShredOverwrite option is set, in
        ''' which case their attributes are reset first; an abort ends the passes early.
        ''' </summary>
        Public Function Shred(ByVal filepath As String, ByVal UseProgres As Boolean, Optional ByVal GiveMess As Boolean = True) As Boolean
            Dim rnd As Random, vLen As Integer, fsWrite As FileStream, bReadStream() As Byte, realWrite As Boolean
            Dim bw As BinaryWriter, vPercent As Integer, vFailed As Boolean = False
            Try
                If My.Computer.FileSystem.FileExists(filepath) = False Then GoTo Finishing

                RaiseMyEvent(Messkeys.General, ConnectionTypes.InfoStatus, 117, filepath, 0, "", "", "", "", 0, 0)

                Dim xoverwrite As Boolean = CBool(Reg.GetValue(True, "Options\FileBrowser", "AllowShredOverwrite", False))
                rnd = New Random
                Dim sourceInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(filepath)
                If UseProgres Then
                    If sourceInfo.Length > 1048576 Then
                        RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressControl, 0, 0, 0, "", "", "", "openprogress", 0, 0)
                    End If
                End If
                If (sourceInfo.Attributes And FileAttributes.Hidden) <> 0 Or (sourceInfo.Attributes And FileAttributes.ReadOnly) <> 0 Then
                    If xoverwrite = False Then
                        Dim ActionTableRow As HelperTables.ActionStatusRow = ActionLogTable.NewActionStatusRow
                        Dim bImage As System.Drawing.Bitmap
                        bImage = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(filepath, True)
                        ActionTableRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(bImage)
                        bImage.Dispose()
                        ActionTableRow.TargetFile = ""
                        ActionTableRow.SourceFile = filepath
                        ActionTableRow.FileName = GetFileName(filepath)
                        ActionTableRow.Status = SoftFunctions.SI(Messkeys.FileTools, 19)
                        ActionLogTable.Rows.Add(ActionTableRow)
                        Return False
                    Else
                        ' Setting Archive alone removes both the hidden and read-only flags, so
                        ' the file can be opened for writing.
                        sourceInfo.Attributes = FileAttributes.Archive
                    End If

                End If

                ' Each pass reopens the file and walks it from the start, reading a chunk only to
                ' learn how many bytes are there, stepping back by that count and writing as many
                ' new bytes, so the file's length never changes.
                For i As Long = 1 To 2 Step 1
                    'Allocate filestreams
                    fsWrite = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    bw = New BinaryWriter(fsWrite)
                    realWrite = fsWrite.CanWrite 'Is really writable
                    ReDim bReadStream(1048576) 'one MB segments
                    'Start from first byte
                    fsWrite.Seek(0, SeekOrigin.Begin)

                    Select Case i
                        Case 1
                            Do
                                vLen = fsWrite.Read(bReadStream, 0, bReadStream.Length)
                                Array.Clear(bReadStream, 0, bReadStream.Length)
                                ' Seeking back by vLen lands at the start of the chunk just read,
                                ' so the zeros replace exactly those bytes.
                                If vLen > 0 Then fsWrite.Seek(-vLen, SeekOrigin.Current) : bw.Write(bReadStream, 0, vLen) Else Exit Do
                                SoftFunctions.EventDo()
                                RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressValue, vPercent, fsWrite.Length, 0, "", "", "", "", 0, 0)
                                If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                                ' The percentage spans both passes: position plus the length times
                                ' the passes done, over twice the length; a 4 MB file at 2 MB in
                                ' pass 2 gives (2 + 4) / 8, 75 percent. In pass 1 it is computed
                                ' after the event, so each event shows the previous chunk's
                                ' figure.
                                vPercent = Mathematic.PercentOfCurr(fsWrite.Position + (fsWrite.Length * (i - 1)), fsWrite.Length * 2)
                            Loop
                        Case 2
                            Do
                                vLen = fsWrite.Read(bReadStream, 0, bReadStream.Length)
                                ' The whole buffer is refilled with new random values for every
                                ' chunk, although only vLen bytes are written.
                                For j As Integer = 0 To bReadStream.Length - 1 Step 1 ' Randomise Bytes
                                    bReadStream(j) = CByte(rnd.Next(0, 255))
                                Next j
                                If vLen > 0 Then fsWrite.Seek(-vLen, SeekOrigin.Current) : bw.Write(bReadStream, 0, vLen) Else Exit Do
                                SoftFunctions.EventDo()
                                vPercent = Mathematic.PercentOfCurr(fsWrite.Position + (fsWrite.Length * (i - 1)), fsWrite.Length * 2)
                                RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressValue, vPercent, fsWrite.Length, 0, "", "", "", "", 0, 0)
                                If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                            Loop
                    End Select

                    ' Each pass flushes and closes its writer before the next pass reopens the
                    ' file.
                    bw.Flush()
                    bw.Close()
                    fsWrite.Close()
                    fsWrite.Dispose()
                Next i

                ' The file is deleted permanently rather than sent to the recycle bin.
                FileIO.FileSystem.DeleteFile(filepath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            Catch ex As Exception
                vFailed = True
                If GiveMess Then SoftFunctions.Message(Messkeys.General, 112, ex.Message, 0, MsgBoxStyle.Critical, 0)
            End Try
' Finishing closes the progress display whenever UseProgres is set, including after the
' missing-file jump, which never opened it.
Finishing:
            If UseProgres Then
                RaiseMyEvent(Messkeys.General, ConnectionTypes.ProgressControl, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            End If
            Return Not vFailed
        End Function

    End Class
End Class
