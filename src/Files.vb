' Gathers file information and small path helpers. Info keeps its results in the shared FII
' structure: OneFileInfo fills sizes, dates, versions and the shell type name, while IfLink and
' GetLinkInfo fill a shortcut's target, arguments, hotkey, icon and working directory, which
' EditShortCut in Action reads back as defaults. InitFileName and FileDescription share
' m_sFileName, so the name must be set before the description is asked for. The other Info members
' test paths and attributes and ask the user before system or whole-drive work, and
' MiscFileRoutines writes logs, adjusts trailing slashes, finds free numbered names and splits
' paths.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing.Bitmap
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Path
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports GaltaRel.Picture
Imports System.Windows.Forms
Imports IWshRuntimeLibrary
Imports ICSharpCode.SharpZipLib.Zip
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper
Partial Public Class Files
    Public Class Info
        Private m_sFileVerMajor As String
        Private m_sFileVerMinor As String
        Private m_sFileRevMinor As String
        Private m_sFileRevMajor As String
        Private m_sProdVerMajor As String
        Private m_sProdVerMinor As String
        Private m_sProdRevMinor As String
        Private m_sProdRevMajor As String
        Public CommonResponse As String
        Public Shared CommonSet As String
        Public CommonResponseInt As Integer
        Private Const EWX_SHUTDOWN As Short = 1
        Private Const MAX_PATH As Integer = 260
        Private Const StartF_USESHOWWINDOW As Short = 1
        Private Const NORMAL_PRIORITY_CLASS As Integer = &H20
        Private Const INFINITE As Short = -1
        Private Const S_ERR_InvalidDriveLetter As String = "Invalid drive letter value"
        Private Const hWnd_NOTOPMOST As Short = -2
        Private Const hWnd_TOP As Short = 0
        Private Const hWnd_TOPMOST As Short = -1
        Private Const SWP_SHOWWINDOW As Short = &H40
        Private Const SWP_NOMOVE As Short = 2
        Private Const SWP_NOSIZE As Short = 1
        Private Const SYNCHRONIZE As Integer = &H100000
        Private Const READ_CONTROL As Integer = &H20000
        Private Const STANDARD_RIGHTS_ALL As Integer = &H1F0000
        Private Const STANDARD_RIGHTS_READ As Integer = &H20000
        Private Const STANDARD_RIGHTS_WRITE As Integer = &H20000
        Private Const KEY_QUERY_VALUE As Short = &H1
        Private Const KEY_SET_VALUE As Short = &H2
        Private Const ERROR_MORE_DATA As Short = 234
        Private Const KEY_CREATE_LINK As Short = &H20
        Private Const KEY_CREATE_SUB_KEY As Short = &H4
        Private Const KEY_ENUMERATE_SUB_KEYS As Short = &H8
        Private Const KEY_NOTIFY As Short = &H10
        Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
        Private Const KEY_READ As Boolean = True
        Private Const KEY_ALL_ACCESS As Boolean = True
        Private Const KEY_WRITE As Boolean = True
        Private Const SEE_MASK_INVOKEIDLIST As Integer = &HC
        Private Const SW_SHOW As Integer = 5

        'Structures
        Private Structure SHELLEXECUTEINFO
            ''' <summary>
            ''' The fields follow the Win32 SHELLEXECUTEINFO layout in order, and cbSize must hold
            ''' the marshalled size of the structure before the call.
            ''' </summary>
            Public cbSize As Integer
            Public fMask As Integer
            Public hwnd As IntPtr
            <MarshalAs(UnmanagedType.LPTStr)> _
            Public lpVerb As String
            <MarshalAs(UnmanagedType.LPTStr)> _
            Public lpFile As String
            <MarshalAs(UnmanagedType.LPTStr)> _
            Public lpParameters As String
            <MarshalAs(UnmanagedType.LPTStr)> _
            Public lpDirectory As String
            Public nShow As Integer
            Public hInstApp As IntPtr
            Public lpIDList As IntPtr
            <MarshalAs(UnmanagedType.LPTStr)> _
            Public lpClass As String
            Public hkeyClass As IntPtr
            Public dwHotKey As Integer
            Public hIcon As IntPtr
            Public hProcess As IntPtr
        End Structure
        ''' <summary>
        ''' Declare Auto selects the ANSI or Unicode entry point, matching how the LPTStr string
        ''' fields are marshalled.
        ''' </summary>
        Private Declare Auto Function ShellExecuteEx Lib "Shell32" (ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean

        'FileInfo Structure
        Public Structure FileInformation
            ''' <summary>
            ''' Size is the byte length; the KB, MB and GB fields divide it by 1024 once, twice and
            ''' three times, so 1,572,864 bytes give SizeMB 1.5.
            ''' </summary>
            Public Size As Decimal
            Public SizeStr As String
            Public SizeKB As Decimal
            Public SizeStrKB As String
            Public SizeMB As Decimal
            Public SizeStrMB As String
            Public SizeGB As Decimal
            Public SizeStrGB As String
            Public Attributes As System.IO.FileAttributes
            Public DateCreated As Date
            Public DateModified As Date
            Public DateAccessed As Date
            Public IconIndex As Int32
            ''' <summary>
            ''' OneFileInfo clears this at its start and reports success only when it stays empty;
            ''' SearchTextInFile writes its read errors here.
            ''' </summary>
            Public Erroro As String
            Public Description As String
            Public ISDirectory As Boolean
            Public Version As String
            Public VersionProd As String
            Public ShortName As String
            Public Hotkey As String
            Public IconLocation As String
            Public WorkingDirectory As String
            ''' <summary>
            ''' Copied from a shortcut and written back by EditShortCut when no StartWindow is
            ''' given.
            ''' </summary>
            Public WindowStyle As Int16
            Public Exists As Boolean
            Public LinkFile As Boolean
            Public Extension As String
            Public Path As String
            ''' <summary>
            ''' IfLink and GetLinkInfo store a shortcut's arguments here, and EditShortCut uses it
            ''' as the default Arguments.
            ''' </summary>
            Public AttributesDesc As String
        End Structure
        ''' <summary>
        ''' Filled by IsFileFromArchive: MainPath is the archive file and BasePath the part of the
        ''' path inside it.
        ''' </summary>
        Public Structure ArchPathStatus
            Public IsMainArchiveFile As Boolean
            Public IsFromWithinArchive As Boolean
            Public MainPath As String
            Public BasePath As String
        End Structure

        'AudioInfo Structure
        Public Structure AudioInfos
            Public Bitrate As Integer
            Public BitrateMin As Integer
            Public BitrateMax As Integer
            Public BitrateStr As String
            Public Other As String
            Public Version As Byte
            Public Samples As Double
            Public Duration As Double
            Public Frequency As Integer
            Public StereoMode As String
            Public StereoModeVal As Int16
            Public Size As Int64
            Public TimeLength As String
            Public FormString As String
            Public FormatData As String
            Public LastError As String
        End Structure
        'Extension structure
        Public Structure Extension
            Public Name As String
            Public Description As String
        End Structure
        'VideoInfo Structure
        Public Structure VideoInfos
            Public Other As String
            Public Version As Byte
            Public Samples As Int64
            Public Duration As Double
            Public Frequency As Integer
            Public StereoMode As String
            Public StereoModeVal As Int16
            Public Size As Int64
            Public BitrateStr As String
            Public AudioBitrate As Single
            Public VideoBitrate As Single
            Public TimeLength As String
            Public LastError As String
            Public FormString As String
            Public FormatData As String
            Public MediaRectangle As System.Drawing.Rectangle
            Public FrameRate As Integer
            Public FrameCount As Integer
        End Structure

        Public Structure FileExtendedInformation
            Public Basic As Files.Info.FileInformation
            Public Audio As Files.Info.AudioInfos
            Public Video As Files.Info.VideoInfos
            Public Picture As GaltaRel.Picture.PictureInfo.PicturePopertiesStruct
        End Structure

        ''' <summary>
        ''' Shared by every caller, so each OneFileInfo, IfLink or GetLinkInfo call overwrites what
        ''' the previous one stored, and fields a call does not touch keep their old values.
        ''' </summary>
        Public Shared FII As FileInformation
        Public Shared FII_Extended As FileExtendedInformation
        ''' <summary>
        ''' Opens the shell Properties dialog for FileName with the properties verb;
        ''' SEE_MASK_INVOKEIDLIST lets the verb be taken from the item's shell context menu. Errors
        ''' are sent as a De_haba event.
        ''' </summary>
        Public Sub ShowProps(ByVal FileName As String)
            Try
                Dim fi As SHELLEXECUTEINFO
                fi = New SHELLEXECUTEINFO()
                fi.cbSize = Runtime.InteropServices.Marshal.SizeOf(fi)
                fi.lpVerb = "properties"
                fi.lpFile = FileName
                fi.nShow = SW_SHOW
                fi.fMask = SEE_MASK_INVOKEIDLIST
                Info.ShellExecuteEx(fi)

                fi = Nothing
            Catch ex As Exception
                RaiseMyEvent(Messkeys.General, ConnectionTypes.De_haba, ex.Message, 0, 0, "", "", "", "", 0, 0)
            End Try
        End Sub
        ''' <summary>
        ''' Fills FII for one path: attributes and directory flag, dates, and for files also the
        ''' size in several units, file and product version and internal name. The type name and
        ''' small icon index come last from SHGetFileInfo. ShowoInfo of 0 or more raises a status
        ''' message before and an error message on failure, and success is judged by FII.Erroro
        ''' staying empty.
        ''' </summary>
        Public Shared Function OneFileInfo(ByRef GivenPath As String, Optional ByRef ShowoInfo As Int16 = -1) As Boolean
            Dim ShInfo As SHFILEINFO, cbFileInfo As Integer, hImg As IntPtr
            Try
                If ShowoInfo > -1 Then _
                RaiseMyEvent(Messkeys.General, ConnectionTypes.InfoStatus, 45, 0, 0, "", "", "", GivenPath, 0, 0)

                ' Only Erroro is reset, so other fields keep values from the previous path until
                ' overwritten.
                Files.Info.FII.Erroro = ""
                FII.Attributes = My.Computer.FileSystem.GetFileInfo(GivenPath).Attributes

                If (FII.Attributes And FileAttributes.Directory) <> 0 Then
                    FII.ISDirectory = True
                Else
                    FII.ISDirectory = False
                End If
                ' For folders the size and version fields are not written and keep the previous
                ' file's values.
                If Not FII.ISDirectory Then
                    FII.Size = My.Computer.FileSystem.GetFileInfo(GivenPath).Length
                    FII.SizeKB = FII.Size / 1024
                    FII.SizeMB = FII.Size / 1024 / 1024
                    FII.SizeGB = FII.Size / 1024 / 1024 / 1024
                    FII.SizeStr = CurrencyToString(False, FII.Size, CurrencyMethoda.bytes, False)
                    FII.SizeStrKB = CurrencyToString(False, FII.Size, CurrencyMethoda.KB, False)
                    FII.SizeStrMB = CurrencyToString(False, FII.Size, CurrencyMethoda.MB, False)
                    FII.SizeStrGB = CurrencyToString(False, FII.Size, CurrencyMethoda.GB, False)
                    FII.Version = FileVersionInfo.GetVersionInfo(GivenPath).FileVersion
                    ' ProductVersion is read only when a file version exists; otherwise it is set
                    ' empty.
                    If FII.Version > "" Then
                        FII.VersionProd = FileVersionInfo.GetVersionInfo(GivenPath).ProductVersion
                    Else
                        FII.VersionProd = ""
                    End If
                    FII.ShortName = FileVersionInfo.GetVersionInfo(GivenPath).InternalName
                End If
                FII.DateCreated = My.Computer.FileSystem.GetFileInfo(GivenPath).CreationTime
                FII.DateModified = My.Computer.FileSystem.GetFileInfo(GivenPath).LastWriteTime
                FII.DateAccessed = My.Computer.FileSystem.GetFileInfo(GivenPath).LastAccessTime

                ShInfo = New SHFILEINFO()
                cbFileInfo = Runtime.InteropServices.Marshal.SizeOf(ShInfo.GetType)
                hImg = New IntPtr(0)
                ' Attributes of 0 together with USEFILEATTRIBUTES make the shell answer from the
                ' name and extension rather than from the file itself.
                hImg = SHGetFileInfo(GivenPath, 0, ShInfo, cbFileInfo, SHGFI.SHGFI_SYSICONINDEX Or SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_USEFILEATTRIBUTES Or SHGFI.SHGFI_SMALLICON)
                FII.Description = ShInfo.szTypeName
                FII.IconIndex = ShInfo.iIcon
            Catch exo As Exception
                FII.Erroro = exo.Message
                If ShowoInfo > -1 Then _
                RaiseMyEvent(Messkeys.General, ConnectionTypes.ErrorStatus, 56, 0, 0, Path.GetFileName(GivenPath), "", "", exo.Message, 0, 0)
                Return False
            Finally
                If FII.Erroro = "" Then OneFileInfo = True Else OneFileInfo = False
            End Try
        End Function
        ''' <summary>
        ''' Set by InitFileName and read by FileDescription; being shared, it holds whichever name
        ''' was set last by any caller.
        ''' </summary>
        Private Shared m_sFileName As String

        Public Shared Sub InitFileName(ByRef FileName As String)
            On Error Resume Next
            m_sFileName = FileName
        End Sub
        ''' <summary>
        ''' Returns the shell type name for the name set by InitFileName, taken from its extension
        ''' alone; errors are ignored.
        ''' </summary>
        Public Shared Function FileDescription() As String
            On Error Resume Next
            Dim dwFlags As Integer, tFI As New SHFILEINFO
            dwFlags = SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_USEFILEATTRIBUTES ' Only type Name info
            SHGetFileInfo(m_sFileName, 0, tFI, Marshal.SizeOf(tFI), dwFlags)
            Return tFI.szTypeName
        End Function
        ''' <summary>
        ''' For a .lnk path, returns the shortcut's target and loads the link's settings into FII
        ''' with LinkFile True; any other path is returned unchanged with LinkFile False. Exists and
        ''' ISDirectory describe the target. With CheckBreakOnErrror, a missing target shows message
        ''' 47 and the result becomes an empty string.
        ''' </summary>
        Public Shared Function IfLink(ByRef vPathToCheck As String, Optional ByVal CheckBreakOnErrror As Boolean = False) As String
            On Error Resume Next
            Dim vExtension As String = Path.GetExtension(vPathToCheck)
            If LCase(vExtension) = ".lnk" Then
                Files.Info.FII.LinkFile = True
                Dim oShell As New WshShellClass
                Dim oLink As IWshShortcut = oShell.CreateShortcut(vPathToCheck), vChecker As FileAttributes
                ' Assigning the function name sets the result without leaving, so the fields below
                ' are still filled.
                IfLink = oLink.TargetPath

                vExtension = Path.GetExtension(oLink.TargetPath)
                Files.Info.FII.Extension = vExtension
                Files.Info.FII.Path = oLink.TargetPath
                Files.Info.FII.Description = oLink.Description
                Files.Info.FII.AttributesDesc = oLink.Arguments
                Files.Info.FII.Hotkey = oLink.Hotkey
                Files.Info.FII.IconLocation = oLink.IconLocation
                Files.Info.FII.WorkingDirectory = oLink.WorkingDirectory
                Files.Info.FII.WindowStyle = oLink.WindowStyle
                ' The target's attributes decide whether Exists is tested as a folder or as a
                ' file.
                vChecker = My.Computer.FileSystem.GetFileInfo(oLink.TargetPath).Attributes
                If (vChecker And FileAttributes.Directory) <> 0 Then
                    Files.Info.FII.Exists = My.Computer.FileSystem.DirectoryExists(oLink.TargetPath)
                    Files.Info.FII.ISDirectory = True
                Else
                    Files.Info.FII.Exists = My.Computer.FileSystem.FileExists(oLink.TargetPath)
                    Files.Info.FII.ISDirectory = False
                End If
                If CheckBreakOnErrror Then
                    If Files.Info.FII.Exists = False Then
                        SoftFunctions.Message(Messkeys.General, 47, 46, oLink.TargetPath, MsgBoxStyle.Critical, 0)
                        IfLink = ""
                    End If
                End If
            Else
                Files.Info.FII.LinkFile = False
                IfLink = vPathToCheck
            End If
        End Function

        ''' <summary>
        ''' Returns True when two different existing files have the same length and, with
        ''' DeepCompare, the same bytes; without DeepCompare equal length alone gives True. A
        ''' missing file or any error gives False, with the error text in Tempstring. Both files are
        ''' opened with ReadWrite sharing so files held open elsewhere can still be compared.
        ''' </summary>
        Public Shared Function CompareFilesContents(ByRef SourceFiles As String, ByVal TargetFile As String, ByVal DeepCompare As Boolean) As Boolean
            Dim fs1 As FileStream
            Dim fs2 As FileStream
            Try
                ' Under Option Compare Text, "C:\A.txt" and "c:\a.txt" count as the same path and
                ' give False.
                If SourceFiles = TargetFile Then Return False
                If Not File.Exists(SourceFiles) Then Return False
                If Not File.Exists(TargetFile) Then Return False
                fs1 = New FileStream(SourceFiles, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                fs2 = New FileStream(TargetFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Different lengths settle the answer without reading any content.
                If fs1.Length <> fs2.Length Then
                    fs1.Close()
                    fs1.Dispose()

                    fs2.Close()
                    fs2.Dispose()

                    Return False
                End If

                Dim vSame As Boolean = True
                If DeepCompare Then
                    Dim filebyte As Integer, filebyte2 As Integer
                    ' Reads one byte from each stream per step; the loop ends at the first
                    ' difference or when both return -1 at the end, which they reach together
                    ' because the lengths match.
                    Do
                        filebyte = fs1.ReadByte
                        filebyte2 = fs2.ReadByte
                        If filebyte <> filebyte2 Then
                            SoftFunctions.EventDo()
                            vSame = False
                            Exit Do
                        End If
                    Loop Until filebyte = -1
                End If
                fs1.Close()
                fs1.Dispose()

                fs2.Close()
                fs2.Dispose()

                Return vSame
            Catch ex As Exception
                Tempstring = ex.Message
                If fs1 IsNot Nothing Then fs1.Close()
                If fs2 IsNot Nothing Then fs2.Close()
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Returns True when the path holds none of the characters from Path.GetInvalidPathChars;
        ''' otherwise, or on any error, shows message 44 with the path and returns False.
        ''' </summary>
        Public Shared Function ValidatePath(ByVal PathToCheck As String) As Boolean
            On Error GoTo Errors
            Dim MyInvalidPathChars() As Char = Path.GetInvalidPathChars()
            Dim i As Integer
            For i = 0 To UBound(MyInvalidPathChars)
                If InStr(PathToCheck, MyInvalidPathChars(i).ToString) > 0 Then GoTo Errors
            Next i
            Return True
Errors:
            SoftFunctions.Message(Messkeys.General, PathToCheck, 44, Err.Description, MsgBoxStyle.Critical, 0) : Return False
        End Function

        ''' <summary>
        ''' Judges by extension only, case-insensitively, whether the path is treated as an archive
        ''' folder; the file is not opened.
        ''' </summary>
        Public Shared Function IfArchiveTypeFolder(ByVal ifPath As String) As Boolean
            On Error Resume Next
            Tempstring = Strings.Right(ifPath, 5)
            Select Case LCase(Path.GetExtension(ifPath))
                Case ".zip", ".cab", ".rar", ".tar", ".bz", ".tib", ".gz", ".bzip", ".bzip2", ".gzip", ".bz2", ".jar", ".war", ".epub"
                    Return True
                Case Else
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' Tests only the first five characters of the path, six for "https:". IfContainsWebPath
        ''' tests the whole string.
        ''' </summary>
        Public Shared Function IfWebPath(ByVal ifPath As String) As Boolean
            On Error Resume Next
            ' InStr follows Option Compare Text here, so "HTTP:" matches as well.
            Tempstring = Strings.Left(ifPath, 5)
            If InStr(Strings.Left(ifPath, 6), "https:") > 0 Or InStr(Tempstring, "mms:") > 0 Or InStr(Tempstring, "http:") > 0 Or InStr(Tempstring, "www.") > 0 Or InStr(Tempstring, "ftp.") > 0 Then _
            Return True Else Return False
        End Function
        ''' <summary>
        ''' Tries to open the file with exclusive read-write access and reports True on any failure,
        ''' so a missing file, a folder or a denied path also counts as open.
        ''' </summary>
        Public Shared Function IsOpen(ByVal vPath As String) As Boolean
            Try
                Dim stream As FileStream = File.Open(vPath, FileMode.Open)
                stream.Close()
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Function

        Public Shared Function IfContainsWebPath(ByVal ifPath As String) As Boolean
            On Error Resume Next
            If InStr(ifPath, "https:") > 0 Or InStr(ifPath, "mms:") > 0 Or InStr(ifPath, "http:") > 0 Or InStr(ifPath, "www.") > 0 Or InStr(ifPath, "ftp.") > 0 Then _
            Return True Else Return False
        End Function

        ''' <summary>
        ''' Finds an archive extension in a path and tells whether the path is the archive itself or
        ''' an item inside a .zip or .tar. The checks run in order and the last match wins, so
        ''' ".bzip2" overrides ".bzip", ".gzip" overrides ".gz" and "a.tar.gz" resolves to ".gz".
        ''' For "C:\x\a.zip\docs\f.txt" the split gives MainPath "C:\x\a.zip" and BasePath
        ''' "docs\f.txt", set only when that archive file exists; other types inside a path leave
        ''' every field at its default.
        ''' </summary>
        Public Shared Function IsFileFromArchive(ByVal PathToExamine As String) As ArchPathStatus
            On Error Resume Next
            Dim xarch As String = "", vStatus As ArchPathStatus
            Dim vLowerPath As String = LCase(PathToExamine)
            If InStr(vLowerPath, ".zip") > 0 Then xarch = ".zip"
            If InStr(vLowerPath, ".tar") > 0 Then xarch = ".tar"
            If InStr(vLowerPath, ".bzip") > 0 Then xarch = ".bzip"
            If InStr(vLowerPath, ".bzip2") > 0 Then xarch = ".bzip2"
            If InStr(vLowerPath, ".gz") > 0 Then xarch = ".gz"
            If InStr(vLowerPath, ".gzip") > 0 Then xarch = ".gzip"

            If xarch > "" Then
                If vLowerPath.EndsWith(xarch) Then
                    vStatus.IsMainArchiveFile = True
                    vStatus.MainPath = PathToExamine
                    vStatus.BasePath = ""
                Else
                    Select Case xarch
                        Case ".zip", ".tar"
                            Dim xa() As String = Strings.Split(PathToExamine, xarch & "\")
                            If My.Computer.FileSystem.FileExists(xa(0) & xarch) Then
                                vStatus.MainPath = xa(0) & xarch
                                vStatus.BasePath = xa(1)
                                vStatus.IsFromWithinArchive = True
                            End If
                    End Select
                End If
            End If
            Return vStatus
        End Function
        'InstanceFunctions
        Public Sub GetLinkInfo(ByVal vLinkToCheck As String)
            ' Loads a shortcut's target, description, arguments, hotkey, icon, working directory
            ' and window style into FII as IfLink does, but leaves LinkFile unchanged and returns
            ' nothing; the extension test is case-insensitive under Option Compare Text, and other
            ' paths leave FII untouched.
            On Error Resume Next
            Dim vExtension As String = Path.GetExtension(vLinkToCheck)
            If vExtension = ".lnk" Then
                Dim oShell As New WshShell
                Dim oLink As IWshShortcut = oShell.CreateShortcut(vLinkToCheck), vChecker As FileAttributes
                Files.Info.FII.Extension = Path.GetExtension(oLink.TargetPath)
                Files.Info.FII.Path = oLink.TargetPath
                Files.Info.FII.Description = oLink.Description
                Files.Info.FII.AttributesDesc = oLink.Arguments
                Files.Info.FII.Hotkey = oLink.Hotkey
                Files.Info.FII.IconLocation = oLink.IconLocation
                Files.Info.FII.WorkingDirectory = oLink.WorkingDirectory
                Files.Info.FII.WindowStyle = oLink.WindowStyle
                vChecker = My.Computer.FileSystem.GetFileInfo(oLink.TargetPath).Attributes
                If (vChecker And FileAttributes.Directory) <> 0 Then
                    Files.Info.FII.Exists = My.Computer.FileSystem.DirectoryExists(oLink.TargetPath)
                    Files.Info.FII.ISDirectory = True
                Else
                    Files.Info.FII.Exists = My.Computer.FileSystem.FileExists(oLink.TargetPath)
                    Files.Info.FII.ISDirectory = False
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns True, meaning stop, only when the path contains the Windows folder and the user
        ''' answers No; otherwise the function ends without a Return and gives False.
        ''' </summary>
        Public Shared Function NoWinFold(ByRef PathExam As String) As Boolean
            On Error Resume Next
            ' The Windows folder comes from the windir environment variable, and the substring
            ' test makes any path below it ask.
            If InStr(LCase(PathExam), LCase(Environment.GetEnvironmentVariable("windir"))) > 0 Then
                If SoftFunctions.Message(Messkeys.General, 61, 62, 63, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question _
                    Or MsgBoxStyle.DefaultButton2, 0) = MsgBoxResult.No Then _
                    Return True
            End If
        End Function
        ''' <summary>
        ''' Returns True, after a message, for a bare drive root such as "C:\" or "C:" when the
        ''' system folder lies on that drive; other paths give False. And binds tighter than Or, so
        ''' each length is paired with its own ending.
        ''' </summary>
        Public Shared Function NoEntireSystem(ByRef PathExam As String) As Boolean
            'No patchwork on entire drive, sys. etc
            On Error Resume Next
            If IsPathRooted(PathExam) Then
                If PathExam.Length = 3 And PathExam.EndsWith("\") _
                    Or PathExam.Length = 2 And PathExam.EndsWith(":") Then
                    If Environment.SystemDirectory.StartsWith(PathExam) Then _
                    SoftFunctions.Message(Messkeys.General, SoftFunctions.SI(Messkeys.Browser, 121), 61, PathExam, MsgBoxStyle.Critical, 0) : Return True
                End If
            End If
        End Function
        ''' <summary>
        ''' Asks before working on a whole drive root such as "D:\" or "D:"; only Cancel returns
        ''' True, and any other path or answer gives False.
        ''' </summary>
        Public Shared Function NoEntireDrive(ByRef PathExam As String) As Boolean
            'No patchwork on entire drive, sys. etc
            On Error Resume Next
            If IsPathRooted(PathExam) Then
                If PathExam.Length = 3 And PathExam.EndsWith("\") _
                    Or PathExam.Length = 2 And PathExam.EndsWith(":") Then
                    If SoftFunctions.Message(Messkeys.General, 203, PathExam, 101, MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton2, _
                        SoftFunctions.SI(Messkeys.Browser, 133)) = MsgBoxResult.Cancel Then _
                    Return True
                End If
            End If
        End Function
        ''' <summary>
        ''' Asks before touching an item with the System attribute; True means the user answered No,
        ''' and vAttr is not changed.
        ''' </summary>
        Public Shared Function NoSystemFile(ByRef vAttr As IO.FileAttributes) As Boolean
            On Error Resume Next
            If (vAttr And IO.FileAttributes.System) <> 0 Then
                If SoftFunctions.Message(Messkeys.General, 73, 62, 63, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question _
                    Or MsgBoxStyle.DefaultButton2, 0) = MsgBoxResult.No Then _
                        Return True
            End If
        End Function

        ''' <summary>
        ''' Reads the file's attributes, asks through the other overload and writes the same
        ''' attributes back.
        ''' </summary>
        Public Shared Function NoSystemFile(ByRef FilePath As String) As Boolean
            On Error Resume Next
            Dim xFI As FileInfo = My.Computer.FileSystem.GetFileInfo(FilePath)
            Dim vChecker As FileAttributes = xFI.Attributes
            Dim vReturn As Boolean = NoSystemFile(vChecker)
            xFI.Attributes = vChecker
            Return vReturn
        End Function
        ''' <summary>
        ''' Lists every HKEY_CLASSES_ROOT subkey whose name starts with a dot, with a description:
        ''' the extension key's default value names a class key, whose own default value is the
        ''' description.
        ''' </summary>
        Public Function GetExtensions() As Collection(Of Extension)
            Dim vColl As New Collection(Of Extension)
            For Each s As String In My.Computer.Registry.ClassesRoot.GetSubKeyNames
                If s.Substring(0, 1) = "." Then
                    Dim tExt As New Extension
                    tExt.Name = s
                    Try
                        tExt.Description = CStr(My.Computer.Registry.ClassesRoot.OpenSubKey(
                                        CStr(My.Computer.Registry.ClassesRoot.OpenSubKey(s).GetValue(""))).GetValue(""))
                    Catch
                    End Try
                    ' VB treats Nothing and "" as equal here, so an empty description and a broken
                    ' chain both become "None".
                    If tExt.Description = Nothing Then tExt.Description = "None"
                    vColl.Add(tExt)
                End If
            Next
            Return vColl
        End Function


        ''' <summary>
        ''' Adds up the lengths of the paths in cFilesCol, which must be plain strings, and stops
        ''' once the total reaches EnoughToCheck when that is above zero; zero sums everything. With
        ''' a 100 MB limit and files of 60 MB and 50 MB it stops after the second at 110 MB. Items
        ''' that raise an error are skipped.
        ''' </summary>
        Public Shared Function CollectionFileSizes(ByVal EnoughToCheck As Long) As Long
            On Error Resume Next
            Dim i As Integer, vReturn As Long
            For i = 1 To cFilesCol.Count
                vReturn += My.Computer.FileSystem.GetFileInfo(CStr(cFilesCol(i))).Length
                If vReturn >= EnoughToCheck And EnoughToCheck > 0 Then Exit For
            Next i
            Return vReturn
        End Function
        ''' <summary>
        ''' Works like CollectionFileSizes for a collection of ShellFileInfo items, using each
        ''' item's Path.
        ''' </summary>
        Public Shared Function CollectionFileSizes_Shell(ByVal EnoughToCheck As Long) As Long
            On Error Resume Next
            Dim i As Integer, vReturn As Long, vPath As String
            For i = 1 To cFilesCol.Count
                With CType(cFilesCol(i), ShellFileInfo)
                    vPath = .Path
                End With
                vReturn += My.Computer.FileSystem.GetFileInfo(vPath).Length
                If vReturn >= EnoughToCheck And EnoughToCheck > 0 Then Exit For
            Next i
            Return vReturn
        End Function
        ''' <summary>
        ''' Accepts both item kinds and compares paths case-insensitively under Option Compare Text;
        ''' without a match the function falls through and returns False.
        ''' </summary>
        Public Shared Function CollectionFilesContains(ByVal VPath As String) As Boolean
            On Error Resume Next
            Dim i As Integer
            For i = 1 To cFilesCol.Count
                If If(TypeOf cFilesCol(i) Is ShellFileInfo, CType(cFilesCol(i), ShellFileInfo).Path, CStr(cFilesCol(i))) = VPath Then Return True
            Next i
        End Function


    End Class
End Class
Partial Public Class Files
    Public Class MiscFileRoutines
        ''' <summary>
        ''' Appends one line to Log\LogName.txt under SoftPath: header, Mes1, middle and Mes2,
        ''' separated by three spaces each. The Log folder must already exist, as CreateLog makes
        ''' it, and errors are ignored.
        ''' </summary>
        Public Shared Sub Logs(ByVal LogName As String, ByVal sHeader As String, Optional ByRef Mes1 As String = "",
                               Optional sMidle As String = "", Optional Mes2 As String = "")
            On Error Resume Next
            My.Computer.FileSystem.WriteAllText(AddSlash(SoftPath) & "Log\" & LogName & ".txt", sHeader & Space(3) & Mes1 & Space(3) & sMidle _
                                                & Space(3) & Mes2 & vbNewLine, True, System.Text.Encoding.Default)
        End Sub
        ''' <summary>
        ''' Creates or empties Log\LogName.txt, then writes a line with the current time and the
        ''' upper-cased header, followed by a line of 90 dashes.
        ''' </summary>
        Public Shared Sub CreateLog(ByVal LogName As String, ByVal LogHeader As String)
            On Error Resume Next
            Dim DirSpec As String = Combine(SoftPath, "Log")
            'create dir if not exists
            Folders.IfDirDontExistCreate(DirSpec)
            Dim LogFile As String = Combine(DirSpec, LogName) & ".txt"
            ' Writing an empty string with append False empties an existing log before the header
            ' is added.
            My.Computer.FileSystem.WriteAllText(LogFile, String.Empty, False, System.Text.Encoding.Default)
            Dim sHeader As String = "Created on: " & Now.ToString & Space(4) & UCase(LogHeader)
            sHeader &= vbNewLine & StrDup(90, "-") & vbNewLine
            My.Computer.FileSystem.WriteAllText(LogFile, sHeader, True, System.Text.Encoding.Default)
        End Sub
        Public Shared Function AddSlash(ByVal PathToCheck As String) As String
            On Error Resume Next
            If PathToCheck.EndsWith("\") = False Then
                Return PathToCheck & "\"
            Else
                Return PathToCheck
            End If
        End Function
        Public Shared Function AddSlashWeb(ByVal PathToCheck As String) As String
            On Error Resume Next
            If PathToCheck.EndsWith("/") = False Then
                Return PathToCheck & "/"
            Else
                Return PathToCheck
            End If
        End Function
        ''' <summary>
        ''' Removes one trailing backslash or slash, so "C:\" becomes "C:".
        ''' </summary>
        Public Shared Function RemoveSlash(ByVal PathToCheck As String) As String
            On Error Resume Next
            If PathToCheck.EndsWith("\") Or PathToCheck.EndsWith("/") Then
                Return Strings.Left(PathToCheck, Len(PathToCheck) - 1)
            Else
                Return PathToCheck
            End If
        End Function
        ''' <summary>
        ''' Returns PathToCheck unchanged when no such file exists; otherwise tries numbers from 2
        ''' upward before the extension until a free name appears. Str puts a leading space before a
        ''' positive number, so "C:\r\report.txt" gives "C:\r\report 2.txt", then "C:\r\report
        ''' 3.txt".
        ''' </summary>
        Public Shared Function IncFileName(ByRef PathToCheck As String) As String
            On Error Resume Next
            Dim gIncNum As Single = 1, vSearching As Boolean = True
            Dim CheckPath As String, vBaseName As String
            If My.Computer.FileSystem.FileExists(PathToCheck) Then
                vBaseName = GetFileNameWithoutExtension(PathToCheck)
                Do While vSearching
                    gIncNum += 1
                    CheckPath = Combine(GetDirectoryName(PathToCheck), vBaseName) & Str(gIncNum) & GetExtension(PathToCheck)
                    If Not My.Computer.FileSystem.FileExists(CheckPath) Then Return CheckPath
                Loop
            End If
            Return PathToCheck
        End Function
        ''' <summary>
        ''' Uses the same search for folders with the number in parentheses: "C:\Data" gives
        ''' "C:\Data (2)", then "C:\Data (3)".
        ''' </summary>
        Public Shared Function IncDirName(ByRef PathToCheck As String) As String
            On Error Resume Next
            Dim gIncNum As Single = 1, vSearching As Boolean = True
            Dim CheckPath As String, vBaseName As String
            If My.Computer.FileSystem.DirectoryExists(PathToCheck) Then
                vBaseName = GetFileName(PathToCheck)
                Do While vSearching
                    gIncNum += 1
                    CheckPath = Combine(GetDirectoryName(PathToCheck), vBaseName) & " (" & gIncNum & ")"
                    If Not My.Computer.FileSystem.DirectoryExists(CheckPath) Then Return CheckPath
                Loop
            End If
            Return PathToCheck
        End Function
        ''' <summary>
        ''' Splits a path into root, folder part and file name. For "\\srv\share\dir\f.txt",
        ''' ThreeWay gives "\\srv\", "share\dir\" and "f.txt"; otherwise the folder part is split on
        ''' the separator, and because it ends with one the list is "\\srv\", "share", "dir", "" and
        ''' "f.txt". A local "C:\a\f.txt" gives "C:\", "a\" and "f.txt" three-way, and a file
        ''' directly in a root gives an empty folder entry three-way and none otherwise.
        ''' </summary>
        Public Shared Function ParsePath(ByVal vpath As String, ByVal ThreeWay As Boolean) As System.Collections.Specialized.StringCollection
            On Error Resume Next
            Dim vReturn As New System.Collections.Specialized.StringCollection, s1 As String
            Dim asString As String() = Nothing, j As Integer, vRoot As String = vpath, vSeparator As String, vPos As Integer
            s1 = ""
            vSeparator = CStr(System.IO.Path.DirectorySeparatorChar)
            If vRoot.StartsWith("\\") Then
                ' The search starts at index 3, past the leading two separators, so it finds the
                ' separator after the server name.
                vPos = vRoot.IndexOf(vSeparator, 3)
                vRoot = vRoot.Substring(0, vPos)
                If Not vRoot.EndsWith(vSeparator) Then vRoot = vRoot & vSeparator
            Else
                vRoot = GetPathRoot(vRoot)
            End If

            vReturn.Add(vRoot)
            ' Only the first occurrence of the root is removed, leaving the rest of the path.
            s1 = Replace(vpath, vRoot, "", 1, 1)
            s1 = GetDirectoryName(s1)
            If s1 > "" Then
                If s1.StartsWith(vSeparator) Then s1 = s1.Remove(0, 1)
                If Not s1.EndsWith(vSeparator) Then s1 = s1 & vSeparator
            End If
            If ThreeWay Then
                vReturn.Add(s1)
            Else
                If s1 > "" Then
                    asString = Split(s1, vSeparator)
                    For j = 0 To asString.Length - 1 Step 1
                        vReturn.Add(asString(j))
                    Next j
                End If
            End If
            ' The last entry is always the file name part, which is empty when the path ends with
            ' a separator.
            vReturn.Add(GetFileName(vpath))
            Return vReturn
        End Function
    End Class
End Class
