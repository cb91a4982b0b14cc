' Reads a ZIP or TAR archive in order with SharpZipLib and turns its entries into ListViewItems.
' Non-folder entries go into FilesList, and folder items are built from the directory parts of
' entry paths into FoldersList. Folder paths are normalised to the form "a/b/" by
' MakeMyFolderPath, and during one listing cFoldersCol ensures each folder path is emitted once.
' After a listing, ListZipPathsTree and ListZipPathsNodesTree select the direct children of one
' path, and TraverseArchiveFolder gathers every path below a prefix into cFilesCol; all three read
' the listers' arrays, so a listing call must come first. Progress, prompts and errors leave the
' class only through RaiseMyEvent calls.
Option Compare Text

Imports PRIBENIXCommon

Imports ICSharpCode.SharpZipLib
Imports System.Drawing
Imports System.Windows.Forms

Namespace Archive
''' <summary>
''' Keeps the result arrays of the last listing between calls; each new listing overwrites
''' FilesList, FoldersList and CurrentArchive.
''' </summary>
Public Class ArchiveLister
    ''' <summary>
    ''' Set to the file name by either lister before the archive is read, so it names the archive
    ''' even when the listing then fails.
    ''' </summary>
    Public CurrentArchive As String
    ''' <summary>
    ''' Filled from Archives.CurrentPassword when the ZIP lister prompts; when
    ''' ListZipArchiveToLister is called with HasloReady True this value goes to the stream instead,
    ''' so it has to be set beforehand.
    ''' </summary>
    Public CurrentPassword As String

    ''' <summary>
    ''' Holds only synthesised folder items, each with a ShellFileInfo in Tag whose Path ends with
    ''' "/"; trimmed to its exact count when a listing succeeds.
    ''' </summary>
    Dim FoldersList() As ListViewItem = Nothing
    ''' <summary>
    ''' Holds only non-folder entries, Tag holding a ShellFileInfo with the raw entry name as Path;
    ''' an empty listing leaves a zero-length array here, not Nothing.
    ''' </summary>
    Dim FilesList() As ListViewItem = Nothing
    ''' <summary>
    ''' Result of ListZipPathsTree: the direct children of the requested path, folders before files,
    ''' or Nothing when none match.
    ''' </summary>
    Public FilesListCombined() As ListViewItem = Nothing
    ''' <summary>
    ''' Tree-node form of the same selection, built by ListZipPathsNodesTree.
    ''' </summary>
    Public FilesListNodesCombined() As TreeNode

    ''' <summary>
    ''' Drops every listing result so a failed listing leaves no items from the previous archive;
    ''' both listers call it from their Finally blocks when the listing failed.
    ''' </summary>
    Sub CleanUp()
        On Error Resume Next

        FilesListCombined = Nothing

        FilesList = Nothing
        FoldersList = Nothing

        FilesListNodesCombined = Nothing
    End Sub

    ''' <summary>
    ''' Adds to cFilesCol the Path of every folder and file whose slash-normalised path starts with
    ''' the prefix, so the whole subtree is collected, not only direct children; folders go in
    ''' before files. With ClearFiles False the results append to what cFilesCol already holds. On
    ''' Error Resume Next keeps errors from reaching the caller.
    ''' </summary>
    Public Sub TraverseArchiveFolder(ByVal InWithinArchivePath As String, ByVal ClearFiles As Boolean)
        On Error Resume Next

        If ClearFiles = True Then cFilesCol.Clear()
        ' "" becomes "/" here, loses that slash below and gets it back at the end, so the root is
        ' tested as "/"; "\a" ends as "a/".
        If InWithinArchivePath = "" Then InWithinArchivePath = "/"

        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")

        If InWithinArchivePath.StartsWith("/") Then
            InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        End If

        If Not InWithinArchivePath.EndsWith("/") Then InWithinArchivePath = InWithinArchivePath & "/"

        For MyIndex As Integer = 0 To FoldersList.Length - 1
            Dim sFolder As ShellFileInfo = FoldersList(MyIndex).Tag
            ' Every FoldersList item is built with IsFolder True, and every FilesList item with
            ' IsFolder False, so this test and the one in the file loop pass for everything the
            ' listers create.
            If sFolder.IsFolder Then
                ' At the root every folder is taken, whatever its depth.
                If InWithinArchivePath = "/" Then
                    cFilesCol.Add(sFolder.Path)
                Else
                    Dim tPath As String = Replace(sFolder.Path, "\", "/")
                    ' A plain prefix test: with "a/" it takes "a/" itself, "a/b/" and "a/b/c.txt",
                    ' but not "ab/".
                    If tPath.StartsWith(InWithinArchivePath) Then
                        cFilesCol.Add(sFolder.Path)
                    End If
                End If
            End If
        Next

        For MyIndex As Integer = 0 To FilesList.Length - 1
            Dim sFolder As ShellFileInfo = FilesList(MyIndex).Tag
            If Not sFolder.IsFolder Then
                If InWithinArchivePath = "/" Then
                    cFilesCol.Add(sFolder.Path)
                Else
                    Dim tPath As String = Replace(sFolder.Path, "\", "/")
                    If tPath.StartsWith(InWithinArchivePath) Then
                        cFilesCol.Add(sFolder.Path)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects into FilesListCombined the items directly under the given path by stripping the
    ''' prefix and counting the parts left after splitting on "/". Returns True when something
    ''' matched or when a non-root path had no children. With the path normalised, False comes only
    ''' from an empty root, since the result is not set in that case. Works on ZIP and TAR listings
    ''' alike, as both fill the same arrays.
    ''' </summary>
    Public Function ListZipPathsTree(ByVal InWithinArchivePath As String) As Boolean
        On Error Resume Next

        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")
        If InWithinArchivePath.StartsWith("/") Then InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        ' After these steps "" and "/" both end as "/", and "a\b" as "a/b/", the same form
        ' MakeMyFolderPath gives folder paths.
        If Not InWithinArchivePath.EndsWith("/") Then InWithinArchivePath = InWithinArchivePath & "/"

        Dim listed As Boolean
        Dim j As Integer

        ' The array starts with six slots (0 to 5) and grows by five whenever j passes the upper
        ' bound, so slot j always exists before the next write.
        Dim myBuffer As Integer = 5

        ReDim FilesListCombined(myBuffer)

        For MyIndex As Integer = 0 To FoldersList.Length - 1
            Dim sFolder As ShellFileInfo = FoldersList(MyIndex).Tag
            listed = False
            ' Folder paths end with "/", so a top-level "a/" splits into "a" and "" (two parts,
            ' taken), while "a/b/" gives three parts and is skipped.
            If InWithinArchivePath = "/" Then
                Dim tS() As String = Split(sFolder.Path, "/")
                If tS.Length = 2 Then listed = True
            Else
                ' For "a/": "a/b/" leaves "b/" (two parts, taken), and "a/" itself leaves "",
                ' which Split returns as one part, so a folder never lists itself.
                If sFolder.Path.StartsWith(InWithinArchivePath) Then
                    Dim tPath As String = sFolder.Path.Remove(0, InWithinArchivePath.Length)
                    Dim tS() As String = Split(tPath, "/")
                    If tS.Length = 2 Then listed = True

                End If
            End If
            If listed = True Then
                FilesListCombined(j) = FoldersList(MyIndex) : j += 1
                ' Each growth also raises a LoadingItems status event.
                If j > myBuffer Then myBuffer += 5 : ReDim Preserve FilesListCombined(myBuffer) : RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
            End If
        Next

        For MyIndex As Integer = 0 To FilesList.Length - 1
            Dim sFile As ShellFileInfo = FilesList(MyIndex).Tag
            listed = False
            If InWithinArchivePath = "/" Then
                ' File paths have no trailing slash, so one is appended: "c.txt" becomes "c.txt/"
                ' (two parts, taken), while "a/c.txt/" gives three.
                Dim k$ = sFile.Path & "/"
                Dim tS() As String = Split(k$, "/")
                If tS.Length = 2 Then listed = True
            Else
                If sFile.Path.StartsWith(InWithinArchivePath) Then
                    ' With "a/", "a/c.txt" becomes "c.txt/" and is taken, while "a/b/c.txt"
                    ' becomes "b/c.txt/", three parts, and is skipped.
                    Dim k1$ = sFile.Path.Remove(0, InWithinArchivePath.Length) & "/"
                    Dim tS() As String = Split(k1$, "/")
                    If tS.Length = 2 Then listed = True

                End If
            End If
            If listed = True Then
                FilesListCombined(j) = FilesList(MyIndex) : j += 1
                If j > myBuffer Then myBuffer += 5 : ReDim Preserve FilesListCombined(myBuffer) : RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
            End If
        Next

        ' With no match the array is dropped; a non-root path still reports True, so an empty
        ' subfolder does not count as a failure.
        If j = 0 Then
            FilesListCombined = Nothing
            If InWithinArchivePath > "" And InWithinArchivePath <> "/" Then
                ListZipPathsTree = True
                Exit Function
            End If
        Else
            ' Trims the spare slots left by growth, e.g. 7 items in an 11-slot array leave an
            ' array of 7.
            ReDim Preserve FilesListCombined(j - 1)
            ListZipPathsTree = True
        End If

    End Function

    ''' <summary>
    ''' Same selection, growth and return rules as ListZipPathsTree, but builds TreeNodes that copy
    ''' each item's text and image index and carry its ShellFileInfo in Tag.
    ''' </summary>
    Public Function ListZipPathsNodesTree(ByVal InWithinArchivePath As String) As Boolean
        On Error Resume Next

        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")
        If InWithinArchivePath.StartsWith("/") Then InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        If Not InWithinArchivePath.EndsWith("/") Then InWithinArchivePath = InWithinArchivePath & "/"

        Dim listed As Boolean
        Dim j As Integer

        Dim myBuffer As Integer = 5

        ReDim FilesListNodesCombined(myBuffer)

        For MyIndex As Integer = 0 To FoldersList.Length - 1
            Dim sFolder As ShellFileInfo = FoldersList(MyIndex).Tag
            listed = False
            If InWithinArchivePath = "/" Then
                Dim tS() As String = Split(sFolder.Path, "/")
                If tS.Length = 2 Then listed = True
            Else
                If sFolder.Path.StartsWith(InWithinArchivePath) Then
                    Dim tPath As String = sFolder.Path.Remove(0, InWithinArchivePath.Length)
                    Dim tS() As String = Split(tPath, "/")
                    If tS.Length = 2 Then listed = True

                End If
            End If
            If listed = True Then
                ' The selected image equals the normal image, so the icon does not change on
                ' selection.
                Dim nodesx As TreeNode = New TreeNode(FoldersList(MyIndex).Text, FoldersList(MyIndex).ImageIndex, FoldersList(MyIndex).ImageIndex)
                nodesx.Tag = sFolder
                nodesx.Name = nodesx.Text

                ' The A/B prefix matches the one the listers put in the last sub-item of folder
                ' and file items.
                If sFolder.IsFolder = True Then nodesx.ToolTipText = "A" & nodesx.Text Else nodesx.ToolTipText = "B" & nodesx.Text
                ' The colour rules apply in order, so a Compressed attribute overrides red;
                ' synthesised folders carry only Directory, while files from the listers carry
                ' Compressed and so show blue.
                If sFolder.IsHidden = True Then nodesx.ForeColor = Color.Red
                If sFolder.SystemFile = True And sFolder.IsHidden = True Then nodesx.ForeColor = Color.Red
                If (sFolder.Attribute And IO.FileAttributes.Compressed) Then nodesx.ForeColor = Color.Blue

                FilesListNodesCombined(j) = nodesx : j += 1

                ' Each folder node gets one "[:]" child, so a TreeView draws it as expandable
                ' while its real children are not yet present.
                Dim nodex As TreeNode = New TreeNode("[:]", 0, 0)
                ' j has already been advanced, so j - 1 is the node just stored.
                FilesListNodesCombined(j - 1).Nodes.Add(nodex)

                If j > myBuffer Then myBuffer += 5 : ReDim Preserve FilesListNodesCombined(myBuffer) : RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
            End If
        Next

        For MyIndex As Integer = 0 To FilesList.Length - 1
            Dim sFile As ShellFileInfo = FilesList(MyIndex).Tag
            listed = False
            If InWithinArchivePath = "/" Then
                Dim k$ = sFile.Path & "/"
                Dim tS() As String = Split(k$, "/")
                If tS.Length = 2 Then listed = True
            Else
                If sFile.Path.StartsWith(InWithinArchivePath) Then
                    Dim k1$ = sFile.Path.Remove(0, InWithinArchivePath.Length) & "/"
                    Dim tS() As String = Split(k1$, "/")
                    If tS.Length = 2 Then listed = True

                End If
            End If

            If listed = True Then

                Dim Nodex As TreeNode = New TreeNode(FilesList(MyIndex).Text, FilesList(MyIndex).ImageIndex, FilesList(MyIndex).ImageIndex)
                Nodex.Tag = sFile
                Nodex.Name = Nodex.Text

                If sFile.IsFolder = True Then Nodex.ToolTipText = "A" & Nodex.Text Else Nodex.ToolTipText = "B" & Nodex.Text
                If sFile.IsHidden = True Then Nodex.ForeColor = Color.Red
                If sFile.SystemFile = True And sFile.IsHidden = True Then Nodex.ForeColor = Color.Red
                If (sFile.Attribute And IO.FileAttributes.Compressed) Then Nodex.ForeColor = Color.Blue

                ' File nodes get no placeholder child, so they show no expand glyph.
                FilesListNodesCombined(j) = Nodex : j += 1

                If j > myBuffer Then myBuffer += 5 : ReDim Preserve FilesListNodesCombined(myBuffer) : RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
            End If
        Next

        If j = 0 Then
            FilesListNodesCombined = Nothing
            If InWithinArchivePath > "" And InWithinArchivePath <> "/" Then
                ListZipPathsNodesTree = True
                Exit Function
            End If
        Else
            ReDim Preserve FilesListNodesCombined(j - 1)
            ListZipPathsNodesTree = True
        End If

    End Function
    Public Function ListZipArchiveToLister(ByVal FileName As String, ByVal HasloReady As Boolean, ByVal GetThumbs As Boolean) As Boolean
        Dim i_file As Integer
        Dim i_folder As Integer

        Dim bombs As Boolean

        Dim PasswordAsked As Boolean
        Try
            ' Any exception from the header check is swallowed and listing goes on; only a header
            ' that reads as existing stops it, with a FileIsNotArchive prompt and False before the
            ' archive is opened and without calling CleanUp.
            Dim rd As Cryptography.CryptographyHelper.HeaderInfo = Cryptography.CryptographyHelper.ReadHeader(FileName, Security.Cryptography.CryptoStreamMode.Read, False, False)
            If rd.Existing = True Then RaiseMyEvent(Messkeys.Prompt, ConnectionTypes.FileIsNotArchive, 94, FileName, 95, "", "", "", "", "", 0) : bombs = True
        Catch ex As Exception

        End Try
        If bombs = True Then Return False

        ' Reset so that a stop left from an earlier scan does not end this one; it is tested after
        ' every entry.
        ScanResponse = ScanFilesResponse.Accepted

        Dim zis As ICSharpCode.SharpZipLib.Zip.ZipInputStream
        Dim sInfo As SystemCommons.SHFILEINFO
        Dim FolderInfo As Integer
        Dim dwFolderInfo As Integer
        Dim wFolderInfo As Integer

        Dim NFileType As String

        ' Opened outside any Try, so a failure to open the file is thrown to the caller instead of
        ' being reported through bombs.
        zis = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(FileName))

        sInfo = New SystemCommons.SHFILEINFO
        cFoldersCol.Clear()

        CurrentArchive = FileName

        ' The type name and small system icon index fetched here are reused for every synthesised
        ' folder item.
        wFolderInfo = SHGFI.SHGFI_SYSICONINDEX Or SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_SMALLICON
        SystemCommons.SHGetFileInfo(IO.Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, sInfo, SystemCommons.cbFileInfo, wFolderInfo)
        NFileType = sInfo.szTypeName
        FolderInfo = sInfo.iIcon

        sInfo = New SystemCommons.SHFILEINFO

        ' SHGFI_USEFILEATTRIBUTES makes the shell answer from the extension alone, without a file
        ' on disk; these flags serve the per-entry lookups.
        dwFolderInfo = SHGFI.SHGFI_SYSICONINDEX Or SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_USEFILEATTRIBUTES Or SHGFI.SHGFI_SMALLICON

        Try
            RaiseMyEvent(Messkeys.Log, ConnectionTypes.ShowingContents, 93, FileName, 0, "", "", "", "", "", 0)

            ' Same growth scheme as the selection methods: six slots to start, five more whenever
            ' the count passes the bound.
            Dim FilesBound As Integer = 5
            ReDim FilesList(FilesBound)
            Dim FoldersBound As Integer = 5

            ReDim FoldersList(FoldersBound)

            Do
                Dim FItem As Zip.ZipEntry = zis.GetNextEntry()
                If IsNothing(FItem) = True Then Exit Do
                ' A password is asked at most once per listing, on the first encrypted entry;
                ' later encrypted entries rely on the password already set on the stream.
                If FItem.IsCrypted = True Then
                    If HasloReady = False Then
                        If PasswordAsked = False Then
                            RaiseMyEvent(Messkeys.Prompt, ConnectionTypes.PasswordRequest, 0, 0, 0, "", "", "", "passarch", CObj(FileName), 0)
                            ' Reading back "cancel" ends the listing: the stream is closed,
                            ' OperationAborted is raised and Exit Try runs the Finally block with
                            ' bombs set, so the result is False.
                            If Archives.CurrentPassword = "cancel" Then
                                zis.Close()
                                RaiseMyEvent(Messkeys.Status, ConnectionTypes.OperationAborted, 37, FileName, 0, "", "", "", "", 0, 0)
                                bombs = True
                                Exit Try
                            Else
                                zis.Password = Archives.CurrentPassword
                                CurrentPassword = Archives.CurrentPassword
                            End If

                            PasswordAsked = True
                        End If
                    Else
                        ' With HasloReady True the field is used as it stands and no prompt is
                        ' raised.
                        zis.Password = CurrentPassword
                    End If
                End If

                Dim LoopSIcon As New SystemCommons.SHFILEINFO

                Dim nsFile As New ShellFileInfo
                nsFile.Pidl = Nothing
                nsFile.Path = FItem.Name

                ' Entries named like nested ZIP files are always listed as files, even when
                ' flagged as directories.
                If LCase(nsFile.Path).EndsWith(".zip") Then
                    nsFile.IsFolder = False
                Else
                    nsFile.IsFolder = FItem.IsDirectory
                End If

                nsFile.IsArchiveFile = True

                If nsFile.IsFolder = True Then
                    nsFile.DisplayName = Files.MiscFileRoutines.RemoveSlash(nsFile.Path)
                Else
                    nsFile.DisplayName = IO.Path.GetFileName(nsFile.Path)
                End If

                Dim sLVI As New ListViewItem(nsFile.DisplayName)
                sLVI.Name = sLVI.Text

                ' Data1 gets the uncompressed size and Data2 the compressed size.
                nsFile.Data2 = FItem.CompressedSize
                nsFile.Data1 = FItem.Size

                ' Data3 packs nine "^"-separated fields: the ZIP tag, date, encryption flag, AES
                ' key size, decompressibility, comment (empty when Nothing), entry index, method
                ' and CRC.
                nsFile.Data3 = "ZIP^" & FItem.DateTime.ToString & "^" & FItem.IsCrypted.ToString & "^" & FItem.AESKeySize.ToString & "^" & FItem.CanDecompress.ToString & "^"
                nsFile.Data3 = nsFile.Data3 & IIf(IsNothing(FItem.Comment) = False, FItem.Comment, "") & "^" & FItem.ZipFileIndex.ToString & "^" & FItem.CompressionMethod.ToString & "^" & FItem.Crc.ToString

                ' Directory entries skip this block: they never enter FilesList, and their folder
                ' items come only from the path walk below.
                If nsFile.IsFolder = False Then
                    nsFile.Attribute = IO.FileAttributes.Compressed

                    If FItem.IsCrypted = True Then
                        nsFile.Attribute = nsFile.Attribute Or IO.FileAttributes.Encrypted
                        sLVI.ForeColor = Color.Red
                    End If

                    ' Names without an extension are looked up as "*.*" so they still get an icon
                    ' and type name.
                    If IO.Path.HasExtension(nsFile.Path) Then
                        SystemCommons.SHGetFileInfo(IO.Path.GetExtension(nsFile.Path), 0, LoopSIcon, SystemCommons.cbFileInfo, dwFolderInfo)
                        sLVI.ImageIndex = LoopSIcon.iIcon
                        sLVI.SubItems.Add(LoopSIcon.szTypeName)
                    Else
                        SystemCommons.SHGetFileInfo("*.*", 0, LoopSIcon, SystemCommons.cbFileInfo, dwFolderInfo)
                        sLVI.ImageIndex = LoopSIcon.iIcon
                        sLVI.SubItems.Add(LoopSIcon.szTypeName)
                    End If

                    ' File sub-items run type, size, compressed size, date, encryption flag, then
                    ' the name prefixed with "B"; folder items keep the same column count.
                    sLVI.SubItems.Add(Helper.CurrencyToString(False, FItem.Size, Helper.CurrencyMethoda.Auto, True))
                    sLVI.SubItems.Add(Helper.CurrencyToString(False, FItem.CompressedSize, Helper.CurrencyMethoda.Auto, True))

                    sLVI.SubItems.Add(FItem.DateTime.ToString)
                    sLVI.SubItems.Add(FItem.IsCrypted)

                    sLVI.SubItems.Add("B" & nsFile.DisplayName)

                    If GetThumbs = True Then nsFile.Thumb = SystemProcs.SystemImageListManager.GetThumbnail(nsFile, 0)

                    sLVI.Tag = nsFile
                    FilesList(i_file) = sLVI
                    i_file += 1
                    If i_file > FilesBound Then
                        FilesBound = FilesBound + 5 : ReDim Preserve FilesList(FilesBound)
                        RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
                    End If
                End If

                ' Each level of the entry's directory becomes a folder item: for "a/b/c.txt"
                ' GetDirectoryName gives "a\b", which is turned back to slashes and walked as "a/"
                ' then "a/b/".
                If InStr(nsFile.Path, "/") > 0 Then
                    Dim SiF As String = IO.Path.GetDirectoryName(nsFile.Path)
                    SiF = Replace(SiF, "\", "/")
                    Dim FileAnalyze() As String = Split(SiF, "/")
                    SiF = ""

                    For ix As Integer = 0 To UBound(FileAnalyze)
                        SiF = SiF & FileAnalyze(ix) & "/"

                        Dim nsPath As String = MakeMyFolderPath(SiF)

                        ' Contains and Add are given the folder path as key, so a folder shared by
                        ' many entries is created once; the stored item is the entry path that
                        ' first needed it.
                        If cFoldersCol.Contains(nsPath) = False Then
                            cFoldersCol.Add(nsFile.Path, nsPath)

                            Dim zFile As New ShellFileInfo
                            zFile.Pidl = Nothing
                            zFile.Path = nsPath
                            zFile.IsFolder = True

                            zFile.IsArchiveFile = True
                            zFile.Attribute = IO.FileAttributes.Directory

                            ' The item shows only the last path segment, while Path keeps the full
                            ' "a/b/" form the selection methods compare against.
                            zFile.DisplayName = FileAnalyze(ix)

                            Dim zLVI As New ListViewItem(zFile.DisplayName)
                            zLVI.Name = zLVI.Text

                            ' The four empty sub-items below put the "A" name in the same column
                            ' as the "B" name of file items.
                            zLVI.ImageIndex = FolderInfo
                            zLVI.SubItems.Add(NFileType)
                            zLVI.SubItems.Add("")
                            zLVI.SubItems.Add("")
                            zLVI.SubItems.Add("")

                            zLVI.SubItems.Add("")

                            zLVI.SubItems.Add("A" & zFile.DisplayName)

                            If GetThumbs = True Then zFile.Thumb = SystemProcs.SystemImageListManager.GetThumbnail(zFile, 0)

                            zLVI.Tag = zFile

                            FoldersList(i_folder) = zLVI
                            i_folder += 1
                            If i_folder > FoldersBound Then FoldersBound = FoldersBound + 5 : ReDim Preserve FoldersList(FoldersBound)
                        End If
                    Next
                End If
                '################
                LoopSIcon = New SystemCommons.SHFILEINFO

                ' After this event, a ScanResponse of Aborted ends the loop with bombs still
                ' False, so the entries read so far are kept and True is returned.
                RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
                If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
            Loop
        Catch zex As Zip.ZipException When zex.Message = "Invalid password"
            ' Option Compare Text makes the filter's message test case-insensitive; this case goes
            ' to the status channel with message 121, any other exception to the log with 75.
            bombs = True
            RaiseMyEvent(Messkeys.Status, ConnectionTypes.ErrorMessage, 121, zex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            bombs = True
            RaiseMyEvent(Messkeys.Log, ConnectionTypes.ErrorMessage, 75, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            ' Runs on success, failure and cancel alike, and empties cFoldersCol so the next
            ' listing starts with no known folders.
            zis.Close()

            zis.Dispose()
            cFoldersCol.Clear()

            If bombs = False Then
                ' Trims to exact counts; with no files i_file - 1 is -1 and ReDim Preserve leaves
                ' a zero-length array, so later loops over Length run zero times.
                If i_file = 0 Then FilesList = Nothing
                ReDim Preserve FilesList(i_file - 1)
                ReDim Preserve FoldersList(i_folder - 1)
                RaiseMyEvent(Messkeys.Log, ConnectionTypes.LoadingFinished, 0, 0, 0, "", "", "", "", "", 0)
            Else
                ' On failure every result array is set to Nothing, including the ones from an
                ' earlier listing.
                CleanUp()
            End If
        End Try
        Return Not bombs
    End Function

    ''' <summary>
    ''' Fills the same arrays the same way as the ZIP lister, but has no password handling, no
    ''' ScanResponse check and no per-entry status event; array growth still raises status events.
    ''' </summary>
    Public Function ListTarArchiveToLister(ByVal FileName As String, ByVal GetThumbs As Boolean) As Boolean
        Dim i_file As Integer
        Dim i_folder As Integer

        Dim bombs As Boolean

        Try
            Dim rd As Cryptography.CryptographyHelper.HeaderInfo = Cryptography.CryptographyHelper.ReadHeader(FileName, Security.Cryptography.CryptoStreamMode.Read, False, False)
            If rd.Existing = True Then RaiseMyEvent(Messkeys.Prompt, ConnectionTypes.FileIsNotArchive, 94, FileName, 95, "", "", "", "", "", 0) : bombs = True
        Catch ex As Exception

        End Try
        If bombs = True Then Return False

        ' Created outside any Try, so a failure to open the file is thrown to the caller.
        Dim zis As New ICSharpCode.SharpZipLib.Tar.TarInputStream(System.IO.File.OpenRead(FileName))
        Dim sInfo As SystemCommons.SHFILEINFO
        Dim FolderInfo As Integer
        Dim dwFolderInfo As Integer

        Dim NFileType As String

        sInfo = New SystemCommons.SHFILEINFO
        cFoldersCol.Clear()

        CurrentArchive = FileName

        ' These flags lack SHGFI_USEFILEATTRIBUTES; the loop sets dwFolderInfo again, with it,
        ' before each file lookup.
        dwFolderInfo = SHGFI.SHGFI_SYSICONINDEX Or SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_SMALLICON
        SystemCommons.SHGetFileInfo(IO.Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, sInfo, SystemCommons.cbFileInfo, dwFolderInfo)
        NFileType = sInfo.szTypeName
        FolderInfo = sInfo.iIcon

        sInfo = New SystemCommons.SHFILEINFO

        Try
            RaiseMyEvent(Messkeys.Log, ConnectionTypes.ShowingContents, 93, 0, 0, FileName, "", "", "", "", 0)

            Dim FilesBound As Integer = 5
            ReDim FilesList(FilesBound)
            Dim FoldersBound As Integer = 5

            ReDim FoldersList(FoldersBound)

            Do
                Dim FItem As ICSharpCode.SharpZipLib.Tar.TarEntry = zis.GetNextEntry()
                If IsNothing(FItem) = True Then Exit Do
                Dim LoopSIcon As New SystemCommons.SHFILEINFO

                Dim nsFile As New ShellFileInfo
                nsFile.Pidl = Nothing
                nsFile.Path = FItem.Name

                ' Entries named like nested TAR files are always listed as files.
                If LCase(nsFile.Path).EndsWith(".tar") Then
                    nsFile.IsFolder = False
                Else
                    nsFile.IsFolder = FItem.IsDirectory
                End If

                nsFile.IsArchiveFile = True

                If nsFile.IsFolder = True Then
                    nsFile.DisplayName = Files.MiscFileRoutines.RemoveSlash(nsFile.Path)
                Else
                    nsFile.DisplayName = IO.Path.GetFileName(nsFile.Path)
                End If

                Dim sLVI As New ListViewItem(nsFile.DisplayName)
                sLVI.Name = sLVI.Text

                ' Data2 gets the entry size and Data1 the size from the TAR header.
                nsFile.Data2 = FItem.Size
                nsFile.Data1 = FItem.TarHeader.Size

                ' Data3 packs eight "^"-separated fields: the TAR tag, modification time, group,
                ' user, header checksum, version, and device major and minor numbers; missing
                ' strings become empty.
                nsFile.Data3 = "TAR^" & FItem.ModTime.ToString & "^" & IIf(IsNothing(FItem.GroupName) = False, FItem.GroupName, "") & "^" & IIf(IsNothing(FItem.UserName) = False, FItem.UserName, "") & "^"
                nsFile.Data3 = nsFile.Data3 & FItem.TarHeader.Checksum.ToString & "^" & IIf(IsNothing(FItem.TarHeader.Version) = False, FItem.TarHeader.Version, "") & "^" & FItem.TarHeader.DevMajor.ToString & "^" & FItem.TarHeader.DevMinor.ToString

                If nsFile.IsFolder = False Then
                    nsFile.Attribute = IO.FileAttributes.Compressed

                    dwFolderInfo = SHGFI.SHGFI_SYSICONINDEX Or SHGFI.SHGFI_TYPENAME Or SHGFI.SHGFI_USEFILEATTRIBUTES Or SHGFI.SHGFI_SMALLICON

                    ' A name without an extension is passed on as an empty extension here; there
                    ' is no "*.*" fallback as in the ZIP lister.
                    SystemCommons.SHGetFileInfo(IO.Path.GetExtension(nsFile.Path), 0, LoopSIcon, SystemCommons.cbFileInfo, dwFolderInfo)
                    sLVI.ImageIndex = LoopSIcon.iIcon
                    sLVI.SubItems.Add(LoopSIcon.szTypeName)

                    sLVI.SubItems.Add(Helper.CurrencyToString(False, FItem.TarHeader.Size, Helper.CurrencyMethoda.Auto, True))
                    sLVI.SubItems.Add(Helper.CurrencyToString(False, FItem.Size, Helper.CurrencyMethoda.Auto, True))

                    sLVI.SubItems.Add(FItem.ModTime.ToString)
                    ' The encryption column is filled with False for every TAR entry.
                    sLVI.SubItems.Add(False)

                    sLVI.SubItems.Add("B" & nsFile.DisplayName)

                    If GetThumbs = True Then nsFile.Thumb = SystemProcs.SystemImageListManager.GetThumbnail(nsFile, 0)

                    sLVI.Tag = nsFile
                    FilesList(i_file) = sLVI
                    i_file += 1
                    If i_file > FilesBound Then
                        FilesBound = FilesBound + 5 : ReDim Preserve FilesList(FilesBound)
                        RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
                    End If
                End If

                ' Same folder walk as the ZIP lister, giving one folder item per directory level.
                If InStr(nsFile.Path, "/") > 0 Then
                    Dim SiF As String = IO.Path.GetDirectoryName(nsFile.Path)
                    SiF = Replace(SiF, "\", "/")
                    Dim FileAnalyze() As String = Split(SiF, "/")
                    SiF = ""

                    For ix As Integer = 0 To UBound(FileAnalyze)
                        SiF = SiF & FileAnalyze(ix) & "/"

                        Dim nsPath As String = MakeMyFolderPath(SiF)

                        If cFoldersCol.Contains(nsPath) = False Then
                            cFoldersCol.Add(nsFile.Path, nsPath)

                            Dim zFile As New ShellFileInfo
                            zFile.Pidl = Nothing
                            zFile.Path = nsPath
                            zFile.IsFolder = True

                            zFile.IsArchiveFile = True
                            zFile.Attribute = IO.FileAttributes.Directory

                            zFile.DisplayName = FileAnalyze(ix)

                            Dim zLVI As New ListViewItem(zFile.DisplayName)
                            zLVI.Name = zLVI.Text

                            zLVI.ImageIndex = FolderInfo
                            zLVI.SubItems.Add(NFileType)
                            zLVI.SubItems.Add("")
                            zLVI.SubItems.Add("")
                            zLVI.SubItems.Add("")

                            zLVI.SubItems.Add("")

                            zLVI.SubItems.Add("A" & zFile.DisplayName)

                            If GetThumbs = True Then zFile.Thumb = SystemProcs.SystemImageListManager.GetThumbnail(zFile, 0)

                            zLVI.Tag = zFile

                            FoldersList(i_folder) = zLVI
                            i_folder += 1
                            If i_folder > FoldersBound Then FoldersBound = FoldersBound + 5 : ReDim Preserve FoldersList(FoldersBound) : RaiseMyEvent(Messkeys.Status, ConnectionTypes.LoadingItems, 0, 0, 0, "", "", "", "", 0, 0)
                        End If
                    Next
                End If
                '################
                LoopSIcon = New SystemCommons.SHFILEINFO
            Loop
        Catch tex As ICSharpCode.SharpZipLib.Tar.TarException When tex.Message = "Invalid password"
            ' Matched case-insensitively under Option Compare Text; reported like the ZIP case,
            ' with 121 on the status channel and 75 on the log for anything else.
            bombs = True
            RaiseMyEvent(Messkeys.Status, ConnectionTypes.ErrorMessage, 121, tex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            bombs = True
            RaiseMyEvent(Messkeys.Log, ConnectionTypes.ErrorMessage, 75, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            zis.Close()

            zis.Dispose()
            cFoldersCol.Clear()

            If bombs = False Then
                ' Same trimming as the ZIP lister; empty lists end as zero-length arrays.
                If i_file = 0 Then FilesList = Nothing
                ReDim Preserve FilesList(i_file - 1)
                ReDim Preserve FoldersList(i_folder - 1)
                RaiseMyEvent(Messkeys.Log, ConnectionTypes.LoadingFinished, 0, 0, 0, "", "", "", "", "", 0)
            Else
                CleanUp()
            End If
        End Try
        Return Not bombs
    End Function

    ''' <summary>
    ''' Normalises a folder path to the stored form: backslashes become slashes, one leading slash
    ''' is removed and a trailing slash is ensured, so "\a\b" becomes "a/b/" and "a/" stays
    ''' unchanged.
    ''' </summary>
    Private Function MakeMyFolderPath(ByVal vPath As String) As String
        On Error Resume Next

        vPath = Replace(vPath, "\", "/")
        If vPath.StartsWith("/") Then vPath = vPath.Remove(0, 1)
        If Not vPath.EndsWith("/") Then vPath += "/"
        Return vPath
    End Function


End Class
End Namespace
