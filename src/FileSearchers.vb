' Walks a directory tree with the Win32 FindFirstFileW, FindNextFile and FindClose calls and
' reports what it finds in one of nine ways chosen by OutputStyle: FoundFile events, path lists in
' the shared Helper.cFilesCol and Helper.cFoldersCol collections, running size totals, or numbered
' entries written through Ini.SaveStrVal. A caller sets the pattern, start path, recursion and
' hidden/system flags with Init or the properties, then calls FindFiles, which dispatches to one
' recursive worker per style. Each worker lists a folder with the pattern, then, when subfolders
' are included, lists it again with *.* to find subdirectories and calls itself on each. The
' listing loops raise a GetInputFromUser message through Helper and stop once Helper.ScanResponse
' reads Aborted. SearchNextPrev uses a private FileSearchers instance to pick the first, next,
' previous or a random entry beside a given path.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32
Imports PRIBENIXCommon

''' <summary>
''' Each instance keeps its own settings and counters, but results and ScanResponse are reached
''' through the Shared Helper field, so two searches running at once in one process write into the
''' same collections and read the same abort state.
''' </summary>
Public Class FileSearchers

    ' The "With Helper" blocks below take the shared members of GaltaRel.Helper through this.
    Private Shared ReadOnly Helper As Helper

#Region "Public DLL's and constants"
    ' ===========
    ' Declare variables used in function calls.
    ' ===========
    ' The maximum length of a path string.

    Private Const MAX_LENGTH As Short = 512

    ''' <summary>
    ''' Returns a search handle, or INVALID_HANDLE_VALUE (-1) when nothing matches or the folder
    ''' cannot be opened; callers test nResult &gt; 0 before using the entry already written into
    ''' lpFindFileData, then pass the same handle to FindNextFile and FindClose.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="FindFirstFileW", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindFirstFileW(ByVal filename As String, <Out()> ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    End Function
    ''' <summary>
    ''' Returns nonzero while another entry was written into lpFindFileData and zero at the end of
    ''' the listing, which is what ends every Do While and Loop While loop below.
    ''' </summary>
    Private Declare Ansi Function FindNextFile Lib "kernel32" Alias "FindNextFileW" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Ansi Function FindClose Lib "kernel32" (ByVal hFindFile As Integer) As Integer
    ''' <summary>
    ''' Called only from IsDirek; a nonzero result means the path names an existing directory.
    ''' </summary>
    Private Declare Ansi Function PathIsDirectory Lib "shlwapi" Alias "PathIsDirectoryA" (ByVal pszPath As String) As Integer

#End Region

#Region "Public events ,statemacine and structures"
    ''' <summary>
    ''' Gate for the event, name-list and size walks, which return at once when it is False. Init
    ''' and FindFiles(True) set it; an abort, the end of the outermost event, name-list or size
    ''' walk, or a change of OutputStyle clears it.
    ''' </summary>
    Private inProgress As Boolean

#End Region

#Region "Privates "
    Private Ac As Integer
    ''' <summary>
    ''' Recursion depth for the event, name-list and size walks: each call adds one on entry and the
    ''' parent subtracts one after each child returns, so only the outermost call sees 1 at its end.
    ''' Trace: top call 0 to 1, child 1 to 2 and ends at 2 without finishing, parent drops it back
    ''' to 1, finishes and resets it to 0.
    ''' </summary>
    Private m_iRecCount As Integer
    ''' <summary>
    ''' Extension of the entry being examined. IsDirek reads this field rather than deriving it from
    ''' its argument, so every caller sets it from the same name just before calling IsDirek.
    ''' </summary>
    Private vExto As String
    Private m_bIncludeSubfolders As Boolean
    ''' <summary>
    ''' bHidden and bSystem come from Init; Allo is the per-entry verdict. All three are read only
    ''' in SetFiledataW32, so of all the modes only the event mode filters hidden and system
    ''' entries.
    ''' </summary>
    Private bHidden, bSystem, Allo As Boolean
    ''' <summary>
    ''' Reset by FindFiles(True) and Deinit. The collection modes overwrite these counts with the
    ''' collection's Count, while the event, name-list, size and text modes add one per entry.
    ''' </summary>
    Private FilesCount As Integer
    Private FoldersCount As Integer
    Private m_osOutputStyle As EFileFinderOutputStyle
    Private m_sStartPath As String
    Private m_sFilePattern As String
    ''' <summary>
    ''' Directory verdict for the current entry, taken from IsDirek and passed as the IsFolder
    ''' argument of FoundFile.
    ''' </summary>
    Private FolderFile As Boolean
#End Region
#Region "Events and Enums"
    ''' <summary>
    ''' FindFiles maps each value to one worker: 0 FindFilesInFolderAsync (FoundFile events), 1
    ''' FindFilesInFolderSync, 2 FindFilesInFolderSyncFF, 3 FindFilesInFolderSyncFiles, 4
    ''' FindFoldersInSyncFiles, 5 GetSizesInFolderAsync, 6 FindFilesTextOut, 7 ListFilesNamesOnly, 8
    ''' FindSpecificFile.
    ''' </summary>
    Public Enum EFileFinderOutputStyle As Integer
        eFileFinderOutputStyle_UseEvents = 0
        FillFilesFoldersCollection = 1
        FillFilesFoldersDividedCollection = 2
        FillFilesOnlyCollection = 3
        FillFoldersOnlyCollection = 4
        GetFileSizes = 5
        ListOfFiles = 6
        ListFilesNamesOnly = 7
        FillSpecificFilesOnlyCollection = 8
    End Enum
    ''' <summary>
    ''' One counter for the whole recursive walk. FindFiles zeroes it, and each file-listing loop
    ''' raises the GetInputFromUser message when it reaches 6 and then zeroes it again, so that
    ''' message goes out on every sixth FindNextFile step.
    ''' </summary>
    Private Ticker As Byte
    ''' <summary>
    ''' Raised by SetFiledataW32 with attributes, dates, size and shell type name filled in, and by
    ''' ListFilesNamesOnly with only the path, extension and IsFolder set and zero or Nothing for
    ''' the rest.
    ''' </summary>
    Public Event FoundFile(ByRef FileName As String, ByVal vAtrib As FileAttributes, ByRef vSize As Decimal, ByVal vDateModified As Date, _
                                                     ByVal vDateAccessed As Date, ByVal vDateCreated As Date, ByRef vExt As String, ByRef vDescription As String, ByRef IsFolder As Boolean)
    ''' <summary>
    ''' SearchingDirectory fires before a folder is listed in the event, name-list and size walks,
    ''' with the path already passed through AddSlash; DirectorySearched fires after a folder's own
    ''' listing and before its subfolders, in every mode except size and text output.
    ''' </summary>
    Public Event SearchingDirectory(ByRef Path As String)
    Public Event DirectorySearched(ByRef Path As String)
    ''' <summary>
    ''' Raised when the outermost event, name-list or size walk ends, and on abort inside those
    ''' walks; the collection and text modes never raise it.
    ''' </summary>
    Public Event SFinished()
    ''' <summary>
    ''' Running byte total added to by SetFiledataW32 and GetSizesInFolderAsync. Only Init zeroes
    ''' it, so consecutive FindFiles calls keep adding to the same total. CurrSize holds the current
    ''' entry's size, 0 for directories.
    ''' </summary>
    Private CurFileSizes As Decimal
    Private CurrSize As Decimal
    Private BytProcessId As Byte
#End Region

#Region "Properties"
    Property ProcessId As Byte 'Threading
        Get
            On Error Resume Next
            ProcessId = BytProcessId
        End Get
        Set(ByVal Value As Byte)
            On Error Resume Next
            BytProcessId = Value
        End Set
    End Property

    ReadOnly Property FileSizes As Decimal
        Get
            On Error Resume Next
            FileSizes = CurFileSizes
        End Get
    End Property

    ''' <summary>
    ''' In FillFilesFoldersCollection mode every match goes into cFilesCol and FoldersCount stays 0,
    ''' so this total equals the file count there.
    ''' </summary>
    ReadOnly Property TotalFoundCount() As Integer
        Get
            On Error Resume Next

            TotalFoundCount = FilesCount + FoldersCount
        End Get
    End Property

    ''' <summary>
    ''' Writable so a caller can seed the count. FindFilesTextOut numbers its output from this
    ''' value, so setting it to 10 before FindFiles(False) makes the next entry File11.
    ''' </summary>
    Property CountFiles() As Integer
        Get
            On Error Resume Next
            CountFiles = FilesCount
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            FilesCount = value

        End Set
    End Property
    ReadOnly Property CountFolders() As Integer
        Get
            On Error Resume Next
            CountFolders = FoldersCount
        End Get

    End Property
    Property FilePattern() As String
        Get
            On Error Resume Next
            FilePattern = m_sFilePattern
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            m_sFilePattern = value
        End Set
    End Property

    Property IncludeSubfolders() As Boolean
        Get
            On Error Resume Next
            IncludeSubfolders = m_bIncludeSubfolders
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            m_bIncludeSubfolders = value
        End Set
    End Property

    Public Property OutputStyle() As EFileFinderOutputStyle
        Get
            On Error Resume Next
            OutputStyle = m_osOutputStyle
        End Get
        Set(ByVal value As EFileFinderOutputStyle)
            On Error Resume Next
            ' Changing the style clears inProgress, so a following FindFiles(False) in the event,
            ' name-list or size style returns without searching until Init or FindFiles(True) sets
            ' the flag again. Assigning the style already in use leaves the flag alone.
            If (m_osOutputStyle <> value) Then
                inProgress = False
                m_osOutputStyle = value
            End If
        End Set
    End Property

    Property StartPath() As String
        Get
            On Error Resume Next
            StartPath = m_sStartPath
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            m_sStartPath = value
        End Set
    End Property

    ReadOnly Property ProgressStatus() As Boolean
        Get
            On Error Resume Next
            ProgressStatus = inProgress
        End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' ResetData True (the default) zeroes the counters and recursion depth, sets inProgress and
    ''' resets ScanResponse to Accepted; False keeps them so a second search can add to the first.
    ''' Ticker is zeroed in both cases, and CurFileSizes is not touched here.
    ''' </summary>
    Public Sub FindFiles(Optional ByRef ResetData As Boolean = True)
        On Error Resume Next

        Ticker = 0
        If ResetData Then
            'Reset Counters
            FilesCount = 0
            FoldersCount = 0
            inProgress = True
            Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
            m_iRecCount = 0
        End If

        ' Styles 1, 2 and 4 empty the shared collections first. Style 3 empties cFilesCol only
        ' when resetting, so several FindFiles(False) calls with different start paths accumulate
        ' into one list. Styles 5 to 8 clear nothing, so style 8 keeps matches from earlier runs
        ' unless Deinit or another style has emptied cFilesCol.
        If (m_osOutputStyle = EFileFinderOutputStyle.eFileFinderOutputStyle_UseEvents) Then
            FindFilesInFolderAsync(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.FillFilesFoldersCollection) Then
            Helper.cFilesCol.Clear()
            Helper.cFoldersCol.Clear()
            FindFilesInFolderSync(m_sStartPath)
        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillFilesFoldersDividedCollection Then
            Helper.cFilesCol.Clear()
            Helper.cFoldersCol.Clear()
            FindFilesInFolderSyncFF(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.FillFilesOnlyCollection) Then
            If ResetData Then Helper.cFilesCol.Clear()
            FindFilesInFolderSyncFiles(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.FillFoldersOnlyCollection) Then
            Helper.cFoldersCol.Clear()
            FindFoldersInSyncFiles(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.GetFileSizes) Then
            GetSizesInFolderAsync(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.ListFilesNamesOnly) Then
            ListFilesNamesOnly(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.ListOfFiles) Then
            FindFilesTextOut(m_sStartPath)
        ElseIf (m_osOutputStyle = EFileFinderOutputStyle.FillSpecificFilesOnlyCollection) Then
            FindSpecificFile(m_sStartPath)
        End If
    End Sub

    ''' <summary>
    ''' FilePattern is ByRef, so the caller's variable receives the adjusted pattern. An empty or
    ''' Nothing pattern (Len gives 0 for both) becomes *.*, and one without an asterisk gets one in
    ''' front: "txt" becomes "*txt" and ".log" becomes "*.log". Init does not reset FilesCount,
    ''' FoldersCount or the recursion depth; FindFiles(True) does.
    ''' </summary>
    Public Sub Init(ByRef FilePattern As String, ByRef StartPath As String, ByVal IncludeSubfolders As Boolean, ByVal OutputStyle As EFileFinderOutputStyle, ByVal IncludeHidden As Boolean, ByVal IncludeSystem As Boolean)
        On Error Resume Next
        If Len(FilePattern) = 0 Or FilePattern = vbNullString Then
            FilePattern = "*.*"
        End If
        If InStr(FilePattern, "*") = 0 Then
            FilePattern = "*" & FilePattern
        End If

        bHidden = IncludeHidden
        bSystem = IncludeSystem

        m_sFilePattern = FilePattern
        m_sStartPath = StartPath
        m_bIncludeSubfolders = IncludeSubfolders
        m_osOutputStyle = OutputStyle
        CurFileSizes = 0
        CurrSize = 0
        inProgress = True
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        BytProcessId = 0
    End Sub

    ''' <summary>
    ''' Empties the shared collections and counters and sets ScanResponse back to Accepted, but
    ''' leaves CurFileSizes and inProgress as they are.
    ''' </summary>
    Public Sub Deinit()
        On Error Resume Next
        Helper.cFilesCol.Clear()
        Helper.cFoldersCol.Clear()
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        FilesCount = 0
        FoldersCount = 0
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Turns one WIN32_FIND_DATA entry into a FoundFile event and updates the counts and size total
    ''' on the way. The System test runs after the Hidden test and overwrites Allo, so System
    ''' decides when both flags are set: with bHidden False and bSystem True, an entry marked Hidden
    ''' and System is still reported.
    ''' </summary>
    Private Sub SetFiledataW32(ByVal wfd As WIN32_FIND_DATA, ByVal sFolder As String)
        On Error Resume Next
        Dim vDateModified, vDateAccessed, vDateCreated As Date
        Dim vAtrib As FileAttributes
        Dim vFindFileW32 As String = wfd.cFileName
        If vFindFileW32 <> "." And vFindFileW32 <> ".." Then

            vAtrib = wfd.dwFileAttributes
            Allo = True
            If ((vAtrib And FileAttributes.Hidden) <> 0) Then
                Allo = bHidden
            End If
            If ((vAtrib And FileAttributes.System) <> 0) Then
                Allo = bSystem
            End If

            If Allo Then

                ' vExto must be set before IsDirek reads it; an entry ending in .zip, .cab or .tib
                ' is therefore counted and reported as a file even when it is a folder.
                vExto = Path.GetExtension(vFindFileW32)

                FolderFile = Me.IsDirek(sFolder & vFindFileW32)

                ' Directories add 0 bytes and raise FoldersCount; files add their combined 64-bit
                ' size to CurFileSizes and raise FilesCount.
                If FolderFile Then
                    CurrSize = 0
                    FoldersCount += 1
                Else
                    CurrSize = Me.FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
                    CurFileSizes += CurrSize 'Total sizes
                    FilesCount += 1
                End If

                ' The three timestamps come from separate GetFileInfo lookups on the full path
                ' rather than from wfd; if a lookup throws, On Error Resume Next skips that
                ' assignment and the date keeps its default value.
                vDateModified = My.Computer.FileSystem.GetFileInfo(sFolder & vFindFileW32).LastWriteTime
                vDateAccessed = My.Computer.FileSystem.GetFileInfo(sFolder & vFindFileW32).LastAccessTime
                vDateCreated = My.Computer.FileSystem.GetFileInfo(sFolder & vFindFileW32).CreationTime
                Dim Siw As New SHFILEINFO

                ' Folders are queried on disk for their type name; for files
                ' SHGFI_USEFILEATTRIBUTES makes the shell derive the type name from the name alone
                ' without opening the file.
                If FolderFile Then
                    SHGetFileInfo(sFolder & vFindFileW32, 0&, Siw, System.Runtime.InteropServices.Marshal.SizeOf(Siw), SHGFI.SHGFI_TYPENAME)
                Else
                    SHGetFileInfo(sFolder & vFindFileW32, 0&, Siw, System.Runtime.InteropServices.Marshal.SizeOf(Siw), SHGFI.SHGFI_USEFILEATTRIBUTES Or SHGFI.SHGFI_TYPENAME)
                End If

                RaiseEvent FoundFile(sFolder & vFindFileW32, vAtrib, CurrSize, vDateModified, vDateAccessed, vDateCreated, vExto, Siw.szTypeName, FolderFile)

            End If
        End If
    End Sub
    'SLOW method IO
    'BUT doesn't toch all files (locked) like Ole has to
    'Faster in this instance than SearchDirecotry
    Private Sub FindFilesInFolderAsync(ByRef Folder As String)
        ' Event-mode walk: every entry matching the pattern goes through SetFiledataW32, which
        ' filters, counts and raises FoundFile, and the subfolder pass recurses into each
        ' directory. Completion is signalled by SFinished from the outermost call, found through
        ' m_iRecCount.
        On Error Resume Next
        If inProgress = False Then Exit Sub
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer

        Dim wfd As WIN32_FIND_DATA
        wfd = New WIN32_FIND_DATA
        m_iRecCount += 1

        ' Folder is ByRef and FindFiles passes the field m_sStartPath itself, so after a run
        ' StartPath reads back in its slashed form; nested calls receive a concatenated temporary,
        ' so the parent's Folder is not changed by them.
        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        RaiseEvent SearchingDirectory(Folder)

        ' The first entry is handled outside the loop because FindFirstFileW has already written
        ' it into wfd; SetFiledataW32 drops the . and .. entries itself.
        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            SetFiledataW32(wfd, Folder)
        End If

        ' An abort seen here skips both the file loop and the subfolder pass and falls through to
        ' the final block, which clears inProgress and raises SFinished.
        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
        Else

            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If
                SetFiledataW32(wfd, Folder)
                ' The abort test comes after each entry is reported, so a response set by a
                ' FoundFile handler or by the GetInputFromUser message stops the loop before the
                ' next FindNextFile.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
            Loop

            FindClose(nResult)

            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
            Else

                RaiseEvent DirectorySearched(Folder)
                ' The second listing uses *.* instead of the pattern so subfolders are found even
                ' when their names don't match: with pattern *.mp3 a folder named Music is still
                ' searched.
                If m_bIncludeSubfolders Then
                    nResult = FindFirstFileW(Folder & "*.*", wfd)
                    If nResult > 0 Then
                        'First file
                        Do
                            ' In the subfolder pass the GetInputFromUser message goes out for
                            ' every entry, not every sixth, and the abort test follows it straight
                            ' away.
                            With Helper
                                .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                            End With
                            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                                Exit Do
                            End If

                            sFindFile = wfd.cFileName
                            If sFindFile <> "." And sFindFile <> ".." Then
                                ' Directories are detected with a bit test here, so a folder whose
                                ' attributes also carry ReadOnly or Hidden is still descended
                                ' into.
                                If (wfd.dwFileAttributes And FileAttributes.Directory) <> 0 Then
                                    ' Call this routine recursively for all
                                    'subdirectories to get all filesf
                                    FindFilesInFolderAsync(Folder & sFindFile)
                                    ' Undoes the child's increment so the depth is back at this
                                    ' level's value once the child returns.
                                    m_iRecCount -= 1
                                End If
                            End If

                        Loop While FindNextFile(nResult, wfd)
                        ' An abort during the subfolder pass ends this level at once: the handle
                        ' is closed, inProgress cleared and SFinished raised before returning to
                        ' the parent.
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                            inProgress = False
                            FindClose(nResult)
                            RaiseEvent SFinished()
                            Exit Sub
                        End If
                    End If
                    FindClose(nResult)
                End If
            End If
        End If

        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
            inProgress = False
            FindClose(nResult)
            RaiseEvent SFinished()
        Else
            ' Only the outermost call sees depth 1 here; it ends the run, raises SFinished and
            ' resets the depth for the next FindFiles.
            If (m_iRecCount = 1) Then
                inProgress = False
                RaiseEvent SFinished()
                m_iRecCount = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Name-only event walk: FoundFile carries the path, extension and IsFolder with zero or
    ''' Nothing for size and dates, no hidden/system filter is applied, and FilesCount rises for
    ''' every entry, folders included.
    ''' </summary>
    Private Sub ListFilesNamesOnly(ByRef Folder As String)
        On Error Resume Next
        If inProgress = False Then Exit Sub
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer

        Dim wfd As WIN32_FIND_DATA
        wfd = New WIN32_FIND_DATA
        m_iRecCount += 1

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        RaiseEvent SearchingDirectory(Folder)

        ' Shares the event walk's gate, depth counting, SearchingDirectory/DirectorySearched
        ' events and SFinished rule, but reports entries itself instead of calling SetFiledataW32.
        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                FilesCount += 1
                vExto = Path.GetExtension(sFindFile)
                ' vExto is set on the line before so IsDirek sees this entry's extension.
                FolderFile = Me.IsDirek(Folder & sFindFile)

                RaiseEvent FoundFile(Folder & sFindFile, 0, 0, Nothing, Nothing, Nothing, Path.GetExtension(sFindFile), "", FolderFile)
            End If
            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If

                ' Checked after the periodic GetInputFromUser message, so an abort set in response
                ' stops the loop before the next entry is reported.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If

                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then

                    FilesCount += 1
                    vExto = Path.GetExtension(sFindFile)
                    FolderFile = Me.IsDirek(Folder & sFindFile)

                    RaiseEvent FoundFile(Folder & sFindFile, 0, Nothing, Nothing, Nothing, Nothing, Path.GetExtension(sFindFile), "", FolderFile)

                End If
            Loop

            ' On abort the handle is closed and SFinished raised at this level immediately,
            ' skipping the subfolder pass.
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                RaiseEvent SFinished()
                Exit Sub
            End If
        End If

        FindClose(nResult)
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If

                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            ' Call this routine recursively for all
                            'subdirectories to get all filesf
                            ListFilesNamesOnly(Folder & sFindFile)
                            ' Restores this level's depth after the child returns, so only the
                            ' outermost call reaches the finishing test with 1.
                            m_iRecCount -= 1
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    RaiseEvent SFinished()
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If

        If (m_iRecCount = 1) Then
            inProgress = False
            RaiseEvent SFinished()
            m_iRecCount = 0
        End If
    End Sub
    ''' <summary>
    ''' Size-only walk: each entry whose attribute value is not exactly Directory adds 1 to
    ''' FilesCount and its size to CurFileSizes, and no FoundFile or DirectorySearched event is
    ''' raised. Example: an entry with high part 1 and low part 0 adds 4,294,967,296 bytes.
    ''' </summary>
    Private Sub GetSizesInFolderAsync(ByRef Folder As String)
        On Error Resume Next
        If inProgress = False Then Exit Sub
        'setfile32 too slow
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        Dim wfd As WIN32_FIND_DATA
        wfd = New WIN32_FIND_DATA
        m_iRecCount += 1

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        RaiseEvent SearchingDirectory(Folder)

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            ' The first entry needs its own filter because FindFirstFileW has already returned it
            ' before the loop starts.
            If sFindFile <> "." And sFindFile <> ".." And wfd.dwFileAttributes <> FileAttributes.Directory Then
                FilesCount += 1
                CurFileSizes += Me.FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
            End If
            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If

                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." And wfd.dwFileAttributes <> FileAttributes.Directory Then
                    FilesCount += 1
                    CurFileSizes += Me.FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
                End If

            Loop

            ' On abort the size total keeps whatever was summed so far; SFinished is raised here,
            ' from the level that saw the abort.
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                RaiseEvent SFinished()
                Exit Sub
            End If
        End If
        FindClose(nResult)
        If m_bIncludeSubfolders Then
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If

                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            ' Call this routine recursively for all
                            'subdirectories
                            GetSizesInFolderAsync(Folder & sFindFile)
                            ' Restores the depth after each child so the outermost call alone sees
                            ' 1 when it finishes.
                            m_iRecCount -= 1
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    RaiseEvent SFinished()
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
        If (m_iRecCount = 1) Then
            inProgress = False
            RaiseEvent SFinished()
            m_iRecCount = 0
        End If
    End Sub
    ''' <summary>
    ''' Returns False without touching the disk when vExto, set by the caller and not derived from
    ''' vPath, is .zip, .cab or .tib; Option Compare Text makes these cases match whatever the
    ''' letter case, so .ZIP is caught too. Otherwise PathIsDirectory decides, and an error leaves
    ''' the default False.
    ''' </summary>
    Private Function IsDirek(ByRef vPath As String) As Boolean
        On Error Resume Next
        Select Case vExto
            Case ".zip", ".cab"
                Exit Function
            Case ".tib"
                Exit Function
        End Select
        If PathIsDirectory(vPath) <> False Then
            IsDirek = True
        End If
    End Function
    ' ===========
    ' The FileSizeWFD function is good for all reasonable file sizes.
    '(64-bit sizes are shown low and high.)
    ' ===========
    Private Function FileSizeWFD(ByRef plngFileSizeHigh As Decimal, ByRef plngFileSizeLow As Decimal) As Decimal
        ' Combines the two 32-bit halves into one Decimal: size = low + high × 2^32, with a
        ' negative low, a DWORD read as signed, first lifted by 2^32. Example: high 1 and low -1
        ' give (-1 + 4,294,967,296) + 4,294,967,296 = 8,589,934,591. A zero or negative high part
        ' adds nothing.
        On Error Resume Next
        Const MAXDWORD As Decimal = 2 ^ 32
        Dim dblFileSizeLow As Decimal
        Dim dblFileSizeHigh As Decimal
        dblFileSizeLow = plngFileSizeLow
        If plngFileSizeLow < 0 Then
            'Low is signed, convert.
            dblFileSizeLow = dblFileSizeLow + MAXDWORD
        End If
        If plngFileSizeHigh > 0 Then
            'There's data in High part.
            dblFileSizeHigh = plngFileSizeHigh * MAXDWORD
        End If
        'Return size in dblFileSizeLow.
        Return dblFileSizeLow + dblFileSizeHigh
    End Function
    ''' <summary>
    ''' Adds every non-dot entry matching the pattern to cFilesCol, folders included, and leaves
    ''' cFoldersCol empty. There is no inProgress check, no SearchingDirectory and no SFinished: the
    ''' call returns when the tree is done or on abort.
    ''' </summary>
    Private Sub FindFilesInFolderSync(ByRef Folder As String)
        On Error Resume Next
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                ' Entries are stored as full paths built from the slashed folder, so two folders
                ' holding the same name still give distinct items.
                Helper.cFilesCol.Add(Folder & sFindFile)
            End If
            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then
                    Helper.cFilesCol.Add(Folder & sFindFile)
                End If
            Loop
            ' FilesCount mirrors the whole shared collection, so it includes entries added from
            ' folders searched earlier in the run.
            FilesCount = Helper.cFilesCol.Count
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                FilesCount = Helper.cFilesCol.Count
                Exit Sub
            End If
        End If
        FindClose(nResult)
        'Loops through all files in this directory using recursion.
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            ' No depth counter is kept in the collection modes, because nothing
                            ' here depends on knowing which call is outermost.
                            FindFilesInFolderSync(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    ' On abort inProgress is cleared and the count refreshed, and the call returns
                    ' to its parent, whose own loop then sees Aborted and stops too.
                    inProgress = False
                    FindClose(nResult)
                    FilesCount = Helper.cFilesCol.Count
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub

    'Splitted FF
    Private Sub FindFilesInFolderSyncFF(ByRef Folder As String)
        ' Same walk as FindFilesInFolderSync, but each entry is split by IsDirek: directories go
        ' to cFoldersCol and everything else to cFilesCol. A folder named Backup.zip therefore
        ' lands among the files, since IsDirek answers False for that extension.
        On Error Resume Next
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                vExto = Path.GetExtension(sFindFile)
                If Not Me.IsDirek(Folder & sFindFile) Then
                    Helper.cFilesCol.Add(Folder & sFindFile)
                Else
                    Helper.cFoldersCol.Add(Folder & sFindFile)
                End If
            End If
            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then
                    vExto = Path.GetExtension(sFindFile)
                    If Not Me.IsDirek(Folder & sFindFile) Then
                        Helper.cFilesCol.Add(Folder & sFindFile)
                    Else
                        Helper.cFoldersCol.Add(Folder & sFindFile)
                    End If
                End If
            Loop
            ' Both counts are taken from the shared collections after each folder, so they always
            ' reflect everything collected so far in this run.
            FilesCount = Helper.cFilesCol.Count
            FoldersCount = Helper.cFoldersCol.Count
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                FilesCount = Helper.cFilesCol.Count
                FoldersCount = Helper.cFoldersCol.Count
                Exit Sub
            End If
        End If
        FindClose(nResult)
        'Loops through all files in this directory using recursion.
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            FindFilesInFolderSyncFF(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    FilesCount = Helper.cFilesCol.Count
                    FoldersCount = Helper.cFoldersCol.Count
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub
    'End Splitted
    'Splitted FO
    Private Sub FindFilesInFolderSyncFiles(ByRef Folder As String)
        ' Keeps only entries that IsDirek does not report as directories. Because FindFiles clears
        ' cFilesCol for this style only when ResetData is True, FindFiles(False) appends to the
        ' list; SearchNextPrev uses this style with a default FindFiles call to get a fresh
        ' top-level file list.
        On Error Resume Next
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                ' vExto is refreshed for each entry before IsDirek, which reads it to let archives
                ' through as files.
                vExto = Path.GetExtension(sFindFile)
                If Not Me.IsDirek(Folder & sFindFile) Then
                    Helper.cFilesCol.Add(Folder & sFindFile)
                End If
            End If

            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then
                    vExto = Path.GetExtension(sFindFile)
                    If Not Me.IsDirek(Folder & sFindFile) Then
                        Helper.cFilesCol.Add(Folder & sFindFile)
                    End If
                End If
            Loop
            FilesCount = Helper.cFilesCol.Count
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                FilesCount = Helper.cFilesCol.Count
                Exit Sub
            End If
        End If
        FindClose(nResult)
        'Loops through all files in this directory using recursion.
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            FindFilesInFolderSyncFiles(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    FilesCount = Helper.cFilesCol.Count
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub
    'End Splitted
    'Splitted FO
    Private Sub FindFoldersInSyncFiles(ByRef Folder As String)
        ' Keeps only entries that IsDirek confirms as directories and that also match the pattern:
        ' with pattern *.txt a folder is listed only if its own name ends in .txt, though the *.*
        ' pass still descends into every subfolder.
        On Error Resume Next
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                vExto = Path.GetExtension(sFindFile)
                If Me.IsDirek(Folder & sFindFile) Then
                    Helper.cFoldersCol.Add(Folder & sFindFile)
                End If
            End If

            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then
                    vExto = Path.GetExtension(sFindFile)
                    If Me.IsDirek(Folder & sFindFile) Then
                        Helper.cFoldersCol.Add(Folder & sFindFile)
                    End If
                End If
            Loop
            ' FoldersCount follows cFoldersCol.Count, while FilesCount stays at whatever FindFiles
            ' or Deinit last set.
            FoldersCount = Helper.cFoldersCol.Count
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                FoldersCount = Helper.cFoldersCol.Count
                Exit Sub
            End If
        End If
        FindClose(nResult)
        'Loops through all files in this directory using recursion.
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then

            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            FindFoldersInSyncFiles(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    FoldersCount = Helper.cFoldersCol.Count
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub
    'End Splitted
    'Splitted s

    Private Sub FindSpecificFile(ByRef Folder As String)
        ' The target is the file-name part of Helper.ActionState.ReturnString, read again on each
        ' recursive call, and only files whose name equals it are added, with their full paths, to
        ' cFilesCol. The pattern filters first, so the target must also match m_sFilePattern.
        On Error Resume Next
        Dim vFileName As String = Path.GetFileName(Helper.ActionState.ReturnString)
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim sSrcName As String
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sSrcName = wfd.cFileName

            If sSrcName <> "." And sSrcName <> ".." Then

                vExto = Path.GetExtension(sSrcName)
                If Not Me.IsDirek(Folder & sSrcName) Then
                    ' CompareMethod.Binary overrides Option Compare Text here, so with target
                    ' Song.mp3 an entry named song.mp3 is not added.
                    If StrComp(sSrcName, vFileName, CompareMethod.Binary) = 0 Then
                        Helper.cFilesCol.Add(Folder & sSrcName)
                    End If
                End If

            End If

            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If

                sSrcName = wfd.cFileName
                If sSrcName <> "." And sSrcName <> ".." Then
                    vExto = Path.GetExtension(sSrcName)
                    If Not Me.IsDirek(Folder & sSrcName) Then
                        If StrComp(sSrcName, vFileName, CompareMethod.Binary) = 0 Then
                            Helper.cFilesCol.Add(Folder & sSrcName)
                        End If
                    End If
                End If
            Loop
            FilesCount = Helper.cFilesCol.Count
            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                FilesCount = Helper.cFilesCol.Count
                Exit Sub
            End If
        End If
        FindClose(nResult)
        'Loops through all files in this directory using recursion.
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            FindSpecificFile(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    FilesCount = Helper.cFilesCol.Count
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub
    ''' <summary>
    ''' 0 sorts cFilesCol, 1 cFoldersCol and 2 both, each ascending by the items themselves; any
    ''' other value does nothing. The On Error Resume Next here also swallows errors thrown inside
    ''' SortCollection, which has no handler of its own.
    ''' </summary>
    Public Sub SortAry(ByRef Fil0Fol1Both2 As Byte)
        On Error Resume Next
        Select Case Fil0Fol1Both2
            Case 0
                SortCollection(Helper.cFilesCol, "", True, "")
            Case 1
                SortCollection(Helper.cFoldersCol, "", True, "")
            Case 2
                SortCollection(Helper.cFilesCol, "", True, "")
                SortCollection(Helper.cFoldersCol, "", True, "")
        End Select
    End Sub
    ''' <summary>
    ''' Writes each non-directory entry's full path through Ini.SaveStrVal with "Files" as the first
    ''' argument and a running name File1, File2, ... built from FilesCount. It raises no
    ''' DirectorySearched or SFinished and returns on abort after clearing inProgress.
    ''' </summary>
    Private Sub FindFilesTextOut(ByRef Folder As String)
        On Error Resume Next
        Dim wfd As WIN32_FIND_DATA
        Dim sFindFile As String 'Is the returned filename from FindNextFile
        Dim nResult As Integer
        wfd = New WIN32_FIND_DATA

        Folder = Files.MiscFileRoutines.AddSlash(Folder) 'Make sure we have trailing \

        nResult = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If nResult > 0 Then
            'First file
            sFindFile = wfd.cFileName
            If sFindFile <> "." And sFindFile <> ".." Then
                vExto = Path.GetExtension(sFindFile)
                If Not Me.IsDirek(Folder & sFindFile) Then
                    FilesCount += 1
                    ' FilesCount rises before the write, so after FindFiles(True) three files are
                    ' written as File1, File2 and File3; FindFiles(False) continues the numbering
                    ' from the current count.
                    Ini.SaveStrVal("Files", "File" & FilesCount, Folder & sFindFile)
                End If
            End If

            Do While FindNextFile(nResult, wfd)
                Ticker += 1
                If Ticker = 6 Then 'eg Every 6th time
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    Ticker = 0
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    Exit Do
                End If
                sFindFile = wfd.cFileName
                If sFindFile <> "." And sFindFile <> ".." Then
                    vExto = Path.GetExtension(sFindFile)
                    If Not Me.IsDirek(Folder & sFindFile) Then
                        FilesCount += 1
                        Ini.SaveStrVal("Files", "File" & FilesCount, Folder & sFindFile)
                    End If
                End If
            Loop

            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                inProgress = False
                FindClose(nResult)
                Exit Sub
            End If
        End If
        FindClose(nResult)
        ' Subfolders are found with a *.* listing and each one is written through the same
        ' recursive call, sharing the running FilesCount numbering.
        If m_bIncludeSubfolders Then

            'Setup wild search for all start-/filedirectories
            'Gets all of the directories.
            nResult = FindFirstFileW(Folder & "*.*", wfd)
            If nResult > 0 Then
                'First file
                'Loop through files and call method recursively for dirs.
                Do
                    With Helper
                        .RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.GetInputFromUser, PRIBENIXCommon.Helper.ConnectionTypes.LocalHost, 0, 0, 0, "", "", "", "", 0, 0)
                    End With
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                        Exit Do
                    End If
                    sFindFile = wfd.cFileName
                    If sFindFile <> "." And sFindFile <> ".." Then
                        'If the attribute of what we find is a directory then loop..
                        'Track found directories for more recursive searhing.
                        If wfd.dwFileAttributes = FileAttributes.Directory Then
                            FindFilesTextOut(Folder & sFindFile)
                        End If
                    End If
                Loop While FindNextFile(nResult, wfd)

                'Loop until we bail, or are done finding files.
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
                    inProgress = False
                    FindClose(nResult)
                    Exit Sub
                End If
            End If
            FindClose(nResult)
        End If
    End Sub
    ''' <summary>
    ''' Selection sort in place on a 1-based Collection: for each position i the best item among
    ''' i..Count is found, removed and re-added before position i. With psSortPropertyName empty the
    ''' items are compared directly, case-insensitively for strings under Option Compare Text;
    ''' otherwise the named property is read with CallByName and compared as Integer. An empty or
    ''' one-item collection runs no passes.
    ''' </summary>
    Public Sub SortCollection(ByVal col As Collection, ByVal psSortPropertyName As String, ByVal pbAscending As Boolean, Optional ByVal psKeyPropertyName As String = "")
        Dim bUseKey As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim jBest As Integer
        Dim Obj As Object
        Dim sKey As String
        Dim vCompare As Object
        Dim vValue As Object
        Dim blnmove As Boolean
        bUseKey = (psKeyPropertyName <> "")
        ' i stops at Count - 1 because once every earlier position holds its best item the last
        ' one is settled too.
        For i = 1 To col.Count - 1
            ' assume the next one is best
            Obj = col.Item(i)
            vCompare = If(psSortPropertyName = "", Obj, CallByName(Obj, psSortPropertyName, VbGet))
            jBest = i
            For j = i + 1 To col.Count
                ' loop through the rest to find the lowest/highest one
                Obj = col.Item(j)
                vValue = If(psSortPropertyName = "", Obj, CallByName(Obj, psSortPropertyName, VbGet))
                If (pbAscending) Then
                    ' Strict comparisons keep the first of equal items as best, so ties cause no
                    ' move.
                    blnmove = If(psSortPropertyName = "", vValue < vCompare, CInt(vValue) < CInt(vCompare))
                Else
                    blnmove = If(psSortPropertyName = "", vValue > vCompare, CInt(vValue) > CInt(vCompare))
                End If
                If (blnmove) Then
                    vCompare = vValue
                    jBest = j
                End If
                Obj = Nothing
            Next j
            ' Example ascending on c, a, b: i=1 finds a at 2, removes it and re-adds it before 1,
            ' giving a, c, b; i=2 finds b at 3, giving a, b, c.
            If (jBest <> i) Then ' is it already the best one?
                ' Remove item from the collection and sort it to our new position
                Obj = col.Item(jBest)
                col.Remove(jBest)
                ' With a key property name, the moved item is re-added under the key read from
                ' that property; without one it is re-added with no key.
                If (bUseKey) Then
                    ' put it back at the correct position using a key
                    sKey = CallByName(Obj, psKeyPropertyName, VbGet)
                    col.Add(Obj, sKey, i)
                Else
                    ' put it back at the correct position using indexing
                    col.Add(Obj, , i)
                End If
                Obj = Nothing
            End If
            Obj = Nothing
        Next i
    End Sub
#End Region
#End Region

#Region "Public Helper Routines"

    ''' <summary>
    ''' SearchNextPrev acts on p_first, p_previous, p_next and p_shuffle; p_current matches no case
    ''' there, so it returns an empty string.
    ''' </summary>
    Public Enum Directions As Byte
        p_first = 11
        p_previous = 3
        p_next = 4
        p_current = 10
        p_shuffle = 7

    End Enum
    ''' <summary>
    ''' Finding specific file at random or linearly in a directory
    ''' </summary>
    Public Function SearchNextPrev(ByVal CurrentPath As String, ByVal Direction As Directions, ByVal OrderOfSort As SortOrder, ByVal FilesOnly As Boolean, Optional ByVal Wildcard As Boolean = True, Optional ByVal WildList As String = "") As String
        ' Returns the neighbouring path, or "" when there is none. Candidates come from the folder
        ' of CurrentPath, or CurrentPath itself when Folders.IsFolder reports a folder: all
        ' top-level files, files filtered by WildList, or top-level subfolders when FilesOnly is
        ' False.
        On Error Resume Next
        Dim sFolDir As String
        Dim sFilename As String = ""
        Dim arr() As String = New String() {}
        Dim x As Integer
        sFolDir = CurrentPath
        If Not Folders.IsFolder(CurrentPath) Then sFolDir = Path.GetDirectoryName(CurrentPath)
        If FilesOnly Then
            If Not Wildcard Then
                ' Without wildcard filtering every top-level file is a candidate, whatever
                ' WildList holds.
                arr = Directory.GetFiles(sFolDir, "*.*", SearchOption.TopDirectoryOnly)
            Else
                Dim fs As New FileSearchers
                ' Turns an extension list such as ".mp3 .wav" into "*.mp3 *.wav"; each found
                ' file's extension is then looked for inside this string with InStr, which under
                ' Option Compare Text ignores case, so song.MP3 matches.
                WildList = Replace(WildList, ".", "*.")
                Dim strExt As String() = Text.RegularExpressions.Regex.Split(WildList, "\s+")
                ' A private instance does the scan, but its results land in Helper.cFilesCol,
                ' which this method then reads. Init also resets the shared ScanResponse to
                ' Accepted, and the False hidden/system flags have no effect in this collection
                ' style.
                fs.Init("*.*", sFolDir, False, EFileFinderOutputStyle.FillFilesOnlyCollection, False, False)

                fs.FindFiles()
                ' When the folder has no files, p_first runs folder-only scans: it returns "" if
                ' there are no subfolders, and otherwise lists the subfolders below the first one
                ' found.
                If Direction = Directions.p_first And Helper.cFilesCol.Count = 0 Then
                    fs.Init("*.*", sFolDir, False, EFileFinderOutputStyle.FillFoldersOnlyCollection, False, False)
                    fs.FindFiles()

                    If Helper.cFoldersCol.Count = 0 Then Return ""
                    fs.Init("*.*", CStr(Helper.cFoldersCol.Item(1)), True, EFileFinderOutputStyle.FillFoldersOnlyCollection, False, False)
                    fs.FindFiles()
                End If
                fs = Nothing
                Dim y As Integer = 0
                For x = 1 To Helper.cFilesCol.Count
                    ' Files without an extension are skipped, since an empty extension is not
                    ' greater than "".
                    If System.IO.Path.GetExtension(CStr(Helper.cFilesCol.Item(x))) > "" And InStr(WildList, System.IO.Path.GetExtension(CStr(Helper.cFilesCol.Item(x)))) > 0 Then
                        ReDim Preserve arr(y)
                        arr(y) = CStr(Helper.cFilesCol.Item(x))
                        y += 1
                    End If
                Next
            End If
            If arr.Length = 0 Then
                Return ""
            End If
        Else
            arr = Directory.GetDirectories(sFolDir, "*", SearchOption.TopDirectoryOnly)
            If arr.Length = 0 Then
                Return ""
            End If
        End If


        Select Case Direction
            Case Directions.p_next, Directions.p_previous

                Dim ars As New DataRoutines.ArrayStringSorter
                ars.OrderOfSort = OrderOfSort
                ' Next and previous work on the list sorted with ArrayStringSorter in the
                ' requested order, so the result depends on OrderOfSort as well as on CurrentPath.
                Array.Sort(arr, 0, arr.Length, ars)
                ars = Nothing

                ' Array.IndexOf compares exactly, case included, so CurrentPath must be spelled as
                ' the listing returns it. When it is not found x is -1: p_next then returns
                ' arr(0), and p_previous returns "" because -2 is below 0.
                x = Array.IndexOf(arr, CurrentPath)
                If Direction = Directions.p_previous Then
                    x -= 1
                    If x < 0 Then Return ""
                    sFilename = arr(x)
                Else
                    x += 1
                    ' Stepping past the last entry returns "" rather than wrapping: with three
                    ' entries and CurrentPath at index 2, x becomes 3 and the function ends.
                    If x > arr.Length - 1 Then Return ""
                    sFilename = arr(x)
                End If

            Case Directions.p_first
                'Return First file after sorting
                Dim ars As New DataRoutines.ArrayStringSorter
                ars.OrderOfSort = OrderOfSort
                Array.Sort(arr, 0, arr.Length, ars)
                ars = Nothing
                ' After sorting, the first entry in the requested order is returned.
                x = 0
                sFilename = arr(x)
            Case Directions.p_shuffle
                'Return a file randomly
                x = Mathematic.RandomNumber(0, arr.Length - 1, -1)
                sFilename = arr(x)
        End Select
        Return sFilename
    End Function

#End Region

End Class
