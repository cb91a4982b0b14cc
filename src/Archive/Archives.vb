Option Compare Text

Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports PRIBENIXCommon
Imports GaltaRel.Picture

Namespace Archive

    ''' <summary>
    ''' Static entry points that pick an archive handler from the file's detected type and hand the
    ''' work to an Executors instance, plus the two filters that decide which files go into a new
    ''' archive and which entries come out of one. The file uses Option Compare Text, so every
    ''' string comparison here ignores letter case, including the Select Case on option words and
    ''' each InStr. Most methods reset the shared ScanResponse to Accepted before work starts and
    ''' run under On Error Resume Next, so a failing statement is skipped rather than raised to the
    ''' caller.
    ''' </summary>
    Public Class Archives


        Inherits ArchHelper


        Public Shared CurrentPassword As String
        Public Shared Hasla As SortedList
        Private ZipTestHandler As ZipTestResultHandler()

        Private Shared Sub ProgressSub(ByVal sender As Object, ByVal e As ProgressEventArgs)
            Dim pp As Single
            pp = e.PercentComplete
        End Sub

        ''' <summary>
        ''' Extracts chosen entries from a ZIP-family or TAR archive; JAR, DAISY, WAR and EPUB share
        ''' the ZIP branch. Any other type raises warning 17, and since no Return is reached the
        ''' function yields False. ActionLogTable, the table FilterFilesForDeCompression writes
        ''' skipped entries into, is emptied first so it starts clear for this operation.
        ''' </summary>
        Public Shared Function DecompressSingleFiles(ByVal ArchiveFilePath As String, ByVal DestinationFolder As String, ByVal BasePath As String, ByVal ForceOverwrteForViewer As Boolean, Optional ByVal NewFileName As String = "") As Boolean
            On Error Resume Next
            ScanResponse = ScanFilesResponse.Accepted
            Files.Action.ActionLogTable.Rows.Clear()
            Dim Exc As New Executors
            Select Case GetArchType(ArchiveFilePath)
                Case ArchType.ZIP, ArchType.JAR, ArchType.DAISY, ArchType.WAR, ArchType.EPUB
                    Return Exc.UnzipSingleFiles(ArchiveFilePath, DestinationFolder, BasePath, ForceOverwrteForViewer, NewFileName)
                Case ArchType.TAR
                    Return Exc.UnTarSingleFiles(ArchiveFilePath, DestinationFolder, BasePath, ForceOverwrteForViewer, NewFileName)
                Case Else
                    RaiseMyEvent(Messkeys.Warning, ConnectionTypes.OnlyOk, 17, 0, 0, , , , , 0, 0)
            End Select
            ' Reached only on the unsupported-type path, since both handled branches return
            ' directly.
            Exc = Nothing
        End Function


        ''' <summary>
        ''' Adds files into an existing archive. Only ZIP destinations are handled; anything else
        ''' raises warning 17 and returns False. Unlike the extract methods, this leaves the action
        ''' log as it is.
        ''' </summary>
        Public Shared Function AddSingleFilesToArchive(ByVal DestinationArchivePath As String, ByVal HasloDest As String, ByVal BasePath As String, ByVal DestBasePath As String, Optional ByVal NewFileName As String = "") As Boolean
            On Error Resume Next
            ScanResponse = ScanFilesResponse.Accepted
            Dim Exc As New Executors
            Select Case GetArchType(DestinationArchivePath)
                Case ArchType.ZIP
                    Return Exc.AddSingleFilesToZipArchive(DestinationArchivePath, HasloDest, BasePath, DestBasePath, NewFileName)
                Case Else
                    RaiseMyEvent(Messkeys.Warning, ConnectionTypes.OnlyOk, 17, 0, 0, , , , , 0, 0)
            End Select
            Exc = Nothing
        End Function

        ''' <summary>
        ''' Only ZIP destinations are handled; any other type raises warning 17 and returns False.
        ''' </summary>
        Public Shared Function CreateFolderArchive(ByVal DestinationArchivePath As String, ByVal HasloDest As String, ByVal BasePath As String, ByVal FolderName As String) As Boolean
            On Error Resume Next
            ScanResponse = ScanFilesResponse.Accepted
            Dim Exc As New Executors
            Select Case GetArchType(DestinationArchivePath)
                Case ArchType.ZIP
                    Return Exc.CreateFolderZipArchive(DestinationArchivePath, HasloDest, BasePath, FolderName)
                Case Else
                    RaiseMyEvent(Messkeys.Warning, ConnectionTypes.OnlyOk, 17, 0, 0, , , , , 0, 0)
            End Select
            Exc = Nothing
        End Function

        ''' <summary>
        ''' Returns the executor's ActionResults for ZIP archives. For any other type warning 17 is
        ''' raised and the result is Nothing, so callers must handle a null result.
        ''' </summary>
        Public Shared Function DeleteSingleFilesFromArchive(ByVal ArchivePath As String, ByVal BasePath As String) As ActionResults
            On Error Resume Next
            ScanResponse = ScanFilesResponse.Accepted
            Dim Exc As New Executors
            Select Case GetArchType(ArchivePath)
                Case ArchType.ZIP
                    Return Exc.DeleteSingleFilesFromZipArchive(ArchivePath, BasePath)
                Case Else
                    RaiseMyEvent(Messkeys.Warning, ConnectionTypes.OnlyOk, 17, 0, 0, , , , , 0, 0)
            End Select
            Exc = Nothing
        End Function
        ''' <summary>
        ''' Dispatches to UnzipSingleFilesToArchive only when the source archive is ZIP; the
        ''' destination's type is not checked here. HasloSrc and HasloDest pass through unchanged,
        ''' and the action log is cleared first as in DecompressSingleFiles.
        ''' </summary>
        Public Shared Function DecompressSingleFilesToArchive(ByVal ArchiveFilePath As String, ByVal DestinationArchivePath As String, ByVal HasloSrc As String, ByVal HasloDest As String, ByVal BasePath As String, ByVal DestBasePath As String, Optional ByVal NewFileName As String = "") As Boolean
            On Error Resume Next
            ScanResponse = ScanFilesResponse.Accepted
            Files.Action.ActionLogTable.Rows.Clear()
            Dim Exc As New Executors
            Select Case GetArchType(ArchiveFilePath)
                Case ArchType.ZIP
                    Return Exc.UnzipSingleFilesToArchive(ArchiveFilePath, DestinationArchivePath, HasloSrc, HasloDest, BasePath, DestBasePath, NewFileName)
                Case Else
                    RaiseMyEvent(Messkeys.Warning, ConnectionTypes.OnlyOk, 17, 0, 0, , , , , 0, 0)
            End Select

            Exc = Nothing
        End Function

        ''' <summary>
        ''' Extracts every entry and, unlike the single-file path, also handles BZIP2 and GZIP. The
        ''' executor's own result is not read: once the folder check passes, the function returns
        ''' True, even when the type is unsupported and info 91 is raised.
        ''' </summary>
        Public Shared Function DecompressEntireArchive(ByVal ArchiveFilePath As String, ByVal DestinationFolder As String) As Boolean
            On Error Resume Next
            Files.Action.ActionLogTable.Rows.Clear()
            ' A path rejected by IfArchiveTypeFolder raises info 91 with the path, and Return
            ' Nothing in a Boolean function yields False.
            If Not Files.Info.IfArchiveTypeFolder(ArchiveFilePath) Then
                RaiseMyEvent(Messkeys.Info, ConnectionTypes.OnlyOk, 91, 0, 0, ArchiveFilePath)
                Return Nothing
            End If
            LoadArchOpt()
            ScanResponse = ScanFilesResponse.Accepted

            Dim Exc As New Executors
            Select Case GetArchType(ArchiveFilePath)
                Case ArchType.ZIP, ArchType.JAR, ArchType.DAISY, ArchType.WAR, ArchType.EPUB
                    Exc.Unzip(ArchiveFilePath, DestinationFolder)
                Case ArchType.BZIP2
                    Exc.Unbzip(ArchiveFilePath, DestinationFolder)
                Case ArchType.GZIP
                    Exc.UnGzip(ArchiveFilePath, DestinationFolder)
                Case ArchType.TAR
                    Exc.UnTar(ArchiveFilePath, DestinationFolder)
                Case Else
                    ' Unsupported type raises info 91 with a YesNo connection type; the answer is
                    ' not read here and True is still returned.
                    RaiseMyEvent(Messkeys.Info, ConnectionTypes.YesNo, 91, 0, 0, ArchiveFilePath)
            End Select
            Exc = Nothing
            Return True
        End Function


        ''' <summary>
        ''' Builds a new archive in DestinationFolder from the shared cFilesCol selection. It
        ''' returns the executor's ActionResults, or Nothing when nothing is selected, when the
        ''' target is one of the source files, or when the user declines to replace an existing
        ''' file.
        ''' </summary>
        Public Shared Function CompressToArchive(ByVal BaseFolder As String, ByVal DestinationFolder As String, Optional ByVal ArchivType As ArchType = ArchType.DefaultArch, Optional ByVal ArchiveFileName As String = "") As ActionResults
            On Error Resume Next
            Dim ArchivePath As String
            Dim bsc As ShellFileInfo
            ' An empty selection shows message 78 and stops before LoadArchOpt runs.
            If cFilesCol.Count = 0 Then
                SoftFunctions.Message(Messkeys.Info, 2, 78)
                Return Nothing
            End If
            LoadArchOpt()
            ScanResponse = ScanFilesResponse.Accepted

            ' cFilesCol is read at index 1, its first item; that entry's file name becomes the
            ' default archive name.
            bsc = CType(cFilesCol.Item(1), ShellFileInfo)
            If ArchiveFileName = "" Then
                ArchiveFileName = System.IO.Path.GetFileName(bsc.Path)
            End If
            ' DefaultArch defers to the configured OPT.ArchiveType.
            If ArchivType = ArchType.DefaultArch Then
                ArchivType = OPT.ArchiveType
            End If
            ' ZIP and TAR replace the extension, so report.docx becomes report.zip or report.tar.
            ' BZIP2 and GZIP append one, so report.docx becomes report.docx.bzip2 or
            ' report.docx.gzip, the suffix being the lower-cased enum member name. Any other type
            ' keeps the name unchanged.
            Select Case ArchivType
                Case ArchType.ZIP, ArchType.TAR
                    ArchiveFileName = System.IO.Path.GetFileNameWithoutExtension(ArchiveFileName) & "." & LCase(ArchivType.ToString)
                Case ArchType.BZIP2, ArchType.GZIP
                    ArchiveFileName = System.IO.Path.GetFileName(ArchiveFileName) & "." & LCase(ArchivType.ToString)
            End Select


            ArchivePath = IO.Path.Combine(DestinationFolder, ArchiveFileName)
            ' An existing file at the target path that is also in the selection aborts with
            ' messages 199, 200 and 201, since deleting it would remove one of the inputs.
            ' Otherwise the user is asked, with No as the default button. A Yes sends the old file
            ' to the Recycle Bin before the new archive is written.
            If My.Computer.FileSystem.FileExists(ArchivePath) Then
                If Files.Info.CollectionFilesContains(ArchivePath) Then
                    RaiseMyEvent(Messkeys.Info, ConnectionTypes.Abort, 199, 200, 201, , IO.Path.GetFileName(ArchivePath), , , 0, 0)
                    Return Nothing
                Else
                    If SoftFunctions.Message(Messkeys.Question, 55, ArchivePath, 54, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                        RaiseMyEvent(Messkeys.Info, ConnectionTypes.Cancel, , , , , , , , 0, 0)
                        Return Nothing
                    End If
                    FileIO.FileSystem.DeleteFile(ArchivePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                End If
            End If
            Dim Exc As New Executors
            Dim Result As New ActionResults
            ' cFoldersCol is emptied and left holding only the new archive path, so anything
            ' reading this shared collection after the call sees that single path.
            cFoldersCol.Clear()
            cFoldersCol.Add(ArchivePath)
            ' A type outside these four, such as JAR passed explicitly, matches no branch, and the
            ' empty ActionResults created above is returned.
            Select Case ArchivType
                Case ArchType.ZIP
                    Result = Exc.CreateZipArchive(BaseFolder, ArchivePath)
                Case ArchType.BZIP2
                    Result = Exc.CreateBZipArchive(BaseFolder, ArchivePath)
                Case ArchType.GZIP
                    Result = Exc.CreateGZipArchive(BaseFolder, ArchivePath)
                Case ArchType.TAR
                    Result = Exc.CreateTarArchive(BaseFolder, ArchivePath)
            End Select
            Exc = Nothing
            Return Result
        End Function

        ''' <summary>
        ''' Returns False to leave vFile out of a new archive and True to include it. The first
        ''' matching rule wins, and the remaining checks are skipped. bsc.Data2 must hold the file's
        ''' System.IO.FileInfo, since every check after the extension test reads it.
        ''' </summary>
        Public Shared Function FilterFilesForCompression(ByVal vFile As String, ByVal bsc As ShellFileInfo) As Boolean
            On Error Resume Next
            If OPT.ExcludeFilesUseCM Then
                Dim ss As String()
                ' ExcludeFilesDataCM is a space-separated list of extensions written with the
                ' leading dot, as GetExtension returns it. With ".tmp .log", a file named a.LOG
                ' gives ".log" and is excluded. Runs of spaces produce empty items, which the
                ' check below skips.
                ss = Split(OPT.ExcludeFilesDataCM, " ")
                Dim i As Integer
                Dim item As String
                For i = 0 To ss.Length - 1
                    item = Trim(ss(i))
                    If item > "" Then
                        If item = LCase(IO.Path.GetExtension(vFile)) Then
                            Return False
                        End If
                    End If
                Next
            End If
            Dim finfo As System.IO.FileInfo
            finfo = bsc.Data2
            ' Each attribute word is found by substring search in ExcludeAttrDataCM, so the words
            ' may appear in any order and with any separator. With "hidden system", a file
            ' carrying either attribute is excluded, while one with only ReadOnly passes.
            If OPT.ExcludeAttrUseCM Then
                If InStr(OPT.ExcludeAttrDataCM, "readonly") > 0 And (finfo.Attributes And System.IO.FileAttributes.ReadOnly) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "hidden") > 0 And (finfo.Attributes And System.IO.FileAttributes.Hidden) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "system") > 0 And (finfo.Attributes And System.IO.FileAttributes.System) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "compressed") > 0 And (finfo.Attributes And System.IO.FileAttributes.Compressed) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "encrypted") > 0 And (finfo.Attributes And System.IO.FileAttributes.Encrypted) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "reparsepoint") > 0 And (finfo.Attributes And System.IO.FileAttributes.ReparsePoint) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "sparsefile") > 0 And (finfo.Attributes And System.IO.FileAttributes.SparseFile) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "offline") > 0 And (finfo.Attributes And System.IO.FileAttributes.Offline) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "archive") > 0 And (finfo.Attributes And System.IO.FileAttributes.Archive) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "notindexed") > 0 And (finfo.Attributes And System.IO.FileAttributes.NotContentIndexed) <> 0 Then
                    Return False
                End If
                If InStr(OPT.ExcludeAttrDataCM, "temporary") > 0 And (finfo.Attributes And System.IO.FileAttributes.Temporary) <> 0 Then
                    Return False
                End If
            End If

            ' When IncludeHiddenCM is set, any file with the Hidden or System attribute is
            ' excluded, regardless of the attribute list above.
            If OPT.IncludeHiddenCM Then
                If (finfo.Attributes And System.IO.FileAttributes.Hidden) <> 0 Or (finfo.Attributes And System.IO.FileAttributes.System) <> 0 Then
                    Return False
                End If
            End If

            ' DateDiff in days counts calendar-day boundaries from the option date to the file
            ' date and ignores the time of day. A negative count means the chosen timestamp falls
            ' on an earlier day, so the file is excluded; a file from the same day gives 0 and
            ' stays. An unrecognised type word skips the date test.
            If OPT.BeforeDateUseCM Then
                Select Case OPT.BeforeDateTypeCM
                    Case "created"
                        If DateDiff(DateInterval.Day, OPT.BeforeDateDataCM, finfo.CreationTime) < 0 Then
                            Return False
                        End If
                    Case "modified"
                        If DateDiff(DateInterval.Day, OPT.BeforeDateDataCM, finfo.LastWriteTime) < 0 Then
                            Return False
                        End If
                    Case "accessed"
                        If DateDiff(DateInterval.Day, OPT.BeforeDateDataCM, finfo.LastAccessTime) < 0 Then
                            Return False
                        End If
                End Select
            End If


            ' Mirror of the test above: a positive day count means the file's timestamp falls on a
            ' later day than AfterDateDataCM, so it is excluded. The same day gives 0, and the
            ' file is kept.
            If OPT.AfterDateUseCM Then
                Select Case OPT.AfterDateTypeCM
                    Case "created"
                        If DateDiff(DateInterval.Day, OPT.AfterDateDataCM, finfo.CreationTime) > 0 Then
                            Return False
                        End If
                    Case "modified"
                        If DateDiff(DateInterval.Day, OPT.AfterDateDataCM, finfo.LastWriteTime) > 0 Then
                            Return False
                        End If
                    Case "accessed"
                        If DateDiff(DateInterval.Day, OPT.AfterDateDataCM, finfo.LastAccessTime) > 0 Then
                            Return False
                        End If
                End Select
            End If

            ' Files above the limit are excluded. Bytes compares the raw length; the other units
            ' go through ConvertBytes first; an unrecognised unit word applies no size test. The
            ' larger-size block below does the reverse and excludes files under its limit, so both
            ' together keep a size range.
            If OPT.SizeSmallerUseCM Then

                Select Case OPT.SizeSmallerTypeCM
                    Case "Bytes"
                        If finfo.Length > OPT.SizeSmallerDataCM Then
                            Return False
                        End If
                    Case "KB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.KB) > OPT.SizeSmallerDataCM Then
                            Return False
                        End If
                    Case "MB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.MB) > OPT.SizeSmallerDataCM Then
                            Return False
                        End If
                    Case "GB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.GB) > OPT.SizeSmallerDataCM Then
                            Return False
                        End If
                End Select
            End If
            If OPT.SizeLargerUseCM Then
                Select Case OPT.SizeLargerTypeCM
                    Case "Bytes"
                        If finfo.Length < OPT.SizeLargerDataCM Then
                            Return False
                        End If
                    Case "KB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.KB) < OPT.SizeLargerDataCM Then
                            Return False
                        End If
                    Case "MB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.MB) < OPT.SizeLargerDataCM Then
                            Return False
                        End If
                    Case "GB"
                        If PRIBENIXCommon.Mathematic.ConvertBytes(finfo.Length, , CurrencyMethoda.GB) < OPT.SizeLargerDataCM Then
                            Return False
                        End If
                End Select
            End If
            Return True
        End Function


        ''' <summary>
        ''' Decides whether an archive entry is extracted to FileDestPath: True extracts, False
        ''' skips. With FeedToActionTable set, a skipped entry also gets a row in the shared
        ''' ActionLogTable saying why. That path leaves through the BB block with no Return, so the
        ''' function still yields False. An Atrr of -1 turns off the attribute checks.
        ''' </summary>
        Public Shared Function FilterFilesForDeCompression(ByVal FileExtracted As String, ByVal FileDestPath As String, ByVal vDateModified As Date, ByVal Atrr As Integer, ByVal vSize As Long, ByVal FeedToActionTable As Boolean) As Boolean
            On Error Resume Next
            Dim mResults As Short
            ' With overwrite on, every entry is accepted; none of the other checks run and no log
            ' rows are added.
            If OPT.OverwiteDE Then Return True
            Dim FileIcon As Bitmap

            Dim Raw As HelperTables.ActionStatusRow
            If OPT.SkipIfOlderDE Then
                If My.Computer.FileSystem.FileExists(FileDestPath) Then
                    Dim TargetModified As Date
                    TargetModified = My.Computer.FileSystem.GetFileInfo(FileDestPath).LastWriteTime
                    ' The entry is skipped when the existing target was written later, counted in
                    ' minute boundaries. An entry time of 10:00 and a target time of 10:05 give 5,
                    ' so the entry is skipped; the same minute gives 0, and it is extracted.
                    If DateDiff(DateInterval.Minute, vDateModified, TargetModified) > 0 Then
                        ' In a single-line If, both statements after Then run when
                        ' FeedToActionTable is True: the message key goes into mResults and
                        ' control jumps to BB. Each later rule uses the same pattern with its own
                        ' key.
                        If FeedToActionTable Then mResults = 173 : GoTo BB Else Return False
                    End If
                End If
            End If

            If OPT.ExcludeFilesUseDE Then
                ' Both the list and the extension are padded with spaces so only whole items
                ' match: " .tmp .log " contains " .log " but not " .lo ". An entry with no
                ' extension skips this test.
                If IO.Path.GetExtension(FileExtracted) > "" And InStr(" " & OPT.ExcludeFilesDataDE & " ", " " & LCase(IO.Path.GetExtension(FileExtracted)) & " ") > 0 Then
                    If FeedToActionTable Then mResults = 185 : GoTo BB Else Return False
                End If
            End If

            ' Keys 174 to 184 name the matching attribute in the log. As in the compression
            ' filter, the option words are found by substring search.
            If OPT.ExcludeAttrUseDE And Atrr > -1 Then
                If InStr(OPT.ExcludeAttrDataDE, "readonly") > 0 And (Atrr And System.IO.FileAttributes.ReadOnly) <> 0 Then
                    If FeedToActionTable Then mResults = 174 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "hidden") > 0 And (Atrr And System.IO.FileAttributes.Hidden) <> 0 Then
                    If FeedToActionTable Then mResults = 175 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "system") > 0 And (Atrr And System.IO.FileAttributes.System) <> 0 Then
                    If FeedToActionTable Then mResults = 176 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "compressed") > 0 And (Atrr And System.IO.FileAttributes.Compressed) <> 0 Then
                    If FeedToActionTable Then mResults = 177 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "encrypted") > 0 And (Atrr And System.IO.FileAttributes.Encrypted) <> 0 Then
                    If FeedToActionTable Then mResults = 178 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "reparsepoint") > 0 And (Atrr And System.IO.FileAttributes.ReparsePoint) <> 0 Then
                    If FeedToActionTable Then mResults = 179 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "sparsefile") > 0 And (Atrr And System.IO.FileAttributes.SparseFile) <> 0 Then
                    If FeedToActionTable Then mResults = 180 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "offline") > 0 And (Atrr And System.IO.FileAttributes.Offline) <> 0 Then
                    If FeedToActionTable Then mResults = 181 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "archive") > 0 And (Atrr And System.IO.FileAttributes.Archive) <> 0 Then
                    If FeedToActionTable Then mResults = 182 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "notindexed") > 0 And (Atrr And System.IO.FileAttributes.NotContentIndexed) <> 0 Then
                    If FeedToActionTable Then mResults = 183 : GoTo BB Else Return False
                End If
                If InStr(OPT.ExcludeAttrDataDE, "temporary") > 0 And (Atrr And System.IO.FileAttributes.Temporary) <> 0 Then
                    If FeedToActionTable Then mResults = 184 : GoTo BB Else Return False
                End If
            End If

            ' Only the entry's modification date is checked, with the same calendar-day rule as
            ' the compression filter. A day earlier than BeforeDateDataDE is skipped with key 186,
            ' and a day later than AfterDateDataDE with key 187.
            If OPT.BeforeDateUseDE Then
                If DateDiff(DateInterval.Day, OPT.BeforeDateDataDE, vDateModified) < 0 Then
                    If FeedToActionTable Then mResults = 186 : GoTo BB Else Return False
                End If
            End If

            If OPT.AfterDateUseDE Then
                If DateDiff(DateInterval.Day, OPT.AfterDateDataDE, vDateModified) > 0 Then
                    If FeedToActionTable Then mResults = 187 : GoTo BB Else Return False
                End If
            End If

            ' Sizes are scaled with floating division rather than ConvertBytes, so 1536 bytes is
            ' 1.5 KB. With a KB limit of 1, that entry exceeds it and is skipped with key 188. The
            ' larger-size block uses key 189 for entries under its limit.
            If OPT.SizeSmallerUseDE Then
                Select Case OPT.SizeSmallerTypeDE
                    Case "Bytes"
                        If vSize > OPT.SizeSmallerDataDE Then
                            If FeedToActionTable Then mResults = 188 : GoTo BB Else Return False
                        End If
                    Case "KB"
                        If vSize / 1024 > OPT.SizeSmallerDataDE Then
                            If FeedToActionTable Then mResults = 188 : GoTo BB Else Return False
                        End If
                    Case "MB"
                        If vSize / 1024 / 1024 > OPT.SizeSmallerDataDE Then
                            If FeedToActionTable Then mResults = 188 : GoTo BB Else Return False
                        End If
                    Case "GB"
                        If vSize / 1024 / 1024 / 1024 > OPT.SizeSmallerDataDE Then
                            If FeedToActionTable Then mResults = 188 : GoTo BB Else Return False
                        End If

                End Select
            End If

            If OPT.SizeLargerUseDE Then
                Select Case OPT.SizeLargerTypeDE
                    Case "Bytes"
                        If vSize < OPT.SizeLargerDataDE Then
                            If FeedToActionTable Then mResults = 189 : GoTo BB Else Return False
                        End If
                    Case "KB"
                        If vSize / 1024 < OPT.SizeLargerDataDE Then
                            If FeedToActionTable Then mResults = 189 : GoTo BB Else Return False
                        End If
                    Case "MB"
                        If vSize / 1024 / 1024 < OPT.SizeLargerDataDE Then
                            If FeedToActionTable Then mResults = 189 : GoTo BB Else Return False
                        End If
                    Case "GB"
                        If vSize / 1024 / 1024 / 1024 < OPT.SizeLargerDataDE Then
                            If FeedToActionTable Then mResults = 189 : GoTo BB Else Return False
                        End If

                End Select
            End If
            ' Accepted entries must leave here, or they would fall through into the logging block.
            Return True
' Reached only by GoTo with mResults set. It builds one log row for the skipped entry and then
' ends without a Return, so False is returned.
BB:


            'file match to criterias for exclusion
            'add entry to table

            Raw = Files.Action.ActionLogTable.NewActionStatusRow


            FileIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(FileExtracted, True)
            ' The icon is stored in the row as the bytes BmpToBytes returns, and the bitmap is
            ' disposed once converted.
            Raw.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(FileIcon)
            FileIcon.Dispose()
            Raw.TargetFile = FileDestPath
            Raw.SourceFile = FileExtracted
            Raw.FileName = IO.Path.GetFileName(FileDestPath)
            With Raw
                ' Status joins the SI results for the rule's key and for key 190, with " - "
                ' between them.
                .Status = PRIBENIXCommon.SoftFunctions.SI(Messkeys.Info, mResults) & " - " & PRIBENIXCommon.SoftFunctions.SI(Messkeys.Info, 190)
            End With
            Files.Action.ActionLogTable.Rows.Add(Raw)
        End Function
    End Class


End Namespace
