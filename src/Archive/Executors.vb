' Creates, extracts, tests and edits ZIP, TAR, BZip2 and GZip archives through SharpZipLib,
' reporting progress, questions and results through RaiseMyEvent message keys. The methods take
' their input from cFilesCol: ShellFileInfo items from disk when a whole archive is built, and
' entry-name or disk-path strings when single items are extracted, added, copied or deleted. Long
' copies run in chunks of ArchHelper.OPT.BufferSize and check the shared ScanResponse flag for an
' abort. Archives.CurrentPassword, ArchHelper.OPT.OverwiteDE and MyMessSetup.Response are shared,
' so the user's answer to one question can carry over to later files. Option Compare Text makes
' string =, <> and > comparisons in this file ignore case.
Option Compare Text
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper
Imports PRIBENIXCommon.SoftFunctions
Imports GaltaRel.Archive.Helper
Imports GaltaRel.Enums
Imports GaltaRel.Files
Imports GaltaRel.Folders
Imports System.IO
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.GZip
Namespace Archive
''' <summary>
''' Most public methods report their outcome through RaiseMyEvent. They use status key 92 after
''' building an archive and 84 after extracting, adding or deleting. On failure they raise the
''' Message_error connection type with the exception text.
''' </summary>
Public Class Executors
	Inherits ArchHelper
    ''' <summary>
    ''' Writes each item of cFilesCol into a new ZIP at TargetDestArchive and names each entry by
    ''' its path relative to BaseFolder. Folders become empty directory entries. Files first pass
    ''' Archives.FilterFilesForCompression and are then copied in buffer-sized chunks. Past the
    ''' password check, ReturnString holds the archive path, and Succes tells whether the run ended
    ''' without cancel or exception.
    ''' </summary>
    Public Function CreateZipArchive(ByVal BaseFolder As String, ByVal TargetDestArchive As String) As Helper.ActionResults
        ' The target file is created before the password check. When the user cancels, the Finally
        ' still finishes and closes the stream, which leaves an archive with no entries at
        ' TargetDestArchive.
        Dim F1 As New ZipOutputStream(File.Create(TargetDestArchive))
        Dim Result As New Helper.ActionResults
        Result.Succes = True
        Try
            Dim SourcePath As String
            Dim FInfo As Helper.ShellFileInfo
            Dim TF As ZipEntryFactory
            Dim Pass As String = ""
            ' ScanResponse is reset to Accepted so that an abort left over from an earlier
            ' operation does not stop this one at its first chunk.
            ScanResponse = ScanFilesResponse.Accepted
            ' AllSize is the total byte size of the collection. It decides whether progress is
            ' shown, and it is the denominator of every percentage raised below.
            Dim AllSize As Long = Files.Info.CollectionFileSizes_Shell(0)
            Dim SizeAcc As Long = 0
            ' When the ZIPUsePass registry value is set, the password comes from
            ' Archives.CurrentPassword. An empty value or the literal "cancel" counts as the user
            ' backing out: message 121 is shown and Exit Try leaves with Succes False.
            If Reg.GetValue(True, "Archiver\ZIP\ZIPPassword", "ZIPUsePass", False) Then
                Pass = Archives.CurrentPassword
                If Pass = "" Or Pass = "cancel" Then
                    Message(PRIBENIXCommon.Helper.Messkeys.Message_error, 121, 120, 0, MsgBoxStyle.Exclamation, SoftName)
                    Result.Succes = False
                    Exit Try
                End If
            End If
            ' 1048576 bytes is 1 MiB. Smaller jobs skip both the progress display and the
            ' per-chunk progress events, because SizeAcc is only advanced inside the same test in
            ' the copy loop.
            If AllSize > 1048576 Then
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If
            Dim Entry As String = ""
            Dim CRC As New Crc32
            Result.ReturnString = TargetDestArchive
            ' An empty Pass leaves the entries unencrypted. The compression level comes from the
            ' loaded archive options.
            F1.Password = Pass
            F1.SetLevel(ArchHelper.OPT.ZIPLevel)
            TF = New ZipEntryFactory
            ' cFilesCol is read from index 1 to Count, so it is treated as a 1-based collection
            ' here.
            For i = 1 To cFilesCol.Count
                FInfo = cFilesCol.Item(i)
                SourcePath = FInfo.Path
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 79, 82, 0, TargetDestArchive, Path.GetFileName(SourcePath), "", "", "", 0)
                If FInfo.IsFolder Then
                    ' Example: with BaseFolder "C:\Data" and folder "C:\Data\Docs", Replace gives
                    ' "\Docs\", the leading backslash is dropped, and TransformDirectory turns
                    ' "Docs\" into the entry name "Docs/".
                    Entry = SourcePath
                    Entry = Entry.Replace(BaseFolder, "") & "\"
                    If Entry.StartsWith("\") Then Entry = Entry.Remove(0, 1)
                    Entry = TF.NameTransform.TransformDirectory(Entry)
                    Dim F2 As New ZipEntry(Entry)
                    F2.Size = 0
                    Dim B(0) As Byte
                    CRC.Reset()
                    CRC.Update(0)
                    F2.Crc = CRC.Value
                    ' Data2 is cast to DirectoryInfo for folders and to FileInfo for files. If an
                    ' item's Data2 holds the other type, InvalidCastException is thrown, and the
                    ' general Catch reports it with key 172.
                    F2.DateTime = CType(FInfo.Data2, IO.DirectoryInfo).LastWriteTime
                    F1.PutNextEntry(F2)
                ElseIf Archives.FilterFilesForCompression(SourcePath, FInfo) Then
                    Entry = SourcePath
                    ' Example: "C:\Data\Docs\a.txt" under BaseFolder "C:\Data" becomes
                    ' "Docs\a.txt", and TransformFile turns that into "Docs/a.txt".
                    Entry = Entry.Replace(BaseFolder, "")
                    If Entry.StartsWith("\") Then Entry = Entry.Remove(0, 1)
                    Entry = TF.NameTransform.TransformFile(Entry)
                    Dim F2 As New ZipEntry(Entry)
                    Dim F33 As FileStream = File.OpenRead(SourcePath)
                    Dim SegCnt As Long = F33.Length - 1
                    F2.DateTime = CType(FInfo.Data2, IO.FileInfo).LastWriteTime
                    ' The size is declared before PutNextEntry so that the local header carries
                    ' it. The copy loop must then deliver exactly F33.Length bytes, and the abort
                    ' branch below adjusts for that.
                    F2.Size = F33.Length
                    F1.PutNextEntry(F2)
                    Dim copylen As Integer = ArchHelper.OPT.BufferSize
                    ' copylen is capped by the file length. A 300-byte file with a 4096-byte
                    ' buffer is read 300 bytes at a time. An empty file gives copylen 0, a
                    ' zero-length Chunk and a first Read of 0, so the loop exits at once and
                    ' leaves an empty entry.
                    If copylen > F33.Length Then copylen = F33.Length
                    Dim isover As Boolean = False

                    While (True)
                        ' The abort flag is checked before each read and again after each write,
                        ' so an abort stops the copy within one chunk.
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                        Dim Chunk(copylen - 1) As Byte
                        Dim BytesRead As Integer = F33.Read(Chunk, 0, copylen)
                        If BytesRead > 0 Then
                            F1.Write(Chunk, 0, BytesRead)

                            If AllSize > 1048576 Then
                                ' SizeAcc runs across all files, so the percentage rises over the
                                ' whole job rather than per file. Example: with AllSize 4194304
                                ' and 1048576 bytes written, PercentOf(1048576, 4194304) is what
                                ' is passed as the progress value.
                                SizeAcc += BytesRead
                                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                            End If

                            If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                        Else
                            Exit While
                        End If
                        EventDo()
                    End While
                    ' An abort in the middle of the file leaves fewer bytes than declared, which
                    ' Finish refuses; the entry is cut to the bytes written.
                    If ScanResponse = ScanFilesResponse.Aborted Then F2.Size = F33.Position
                    ' The source file is closed before the next item is handled. After an abort
                    ' the For loop is left, and the Finally still finishes the archive with the
                    ' entries written so far.
                    F1.Flush()
                    F33.Close()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                End If
                EventDo()
                FInfo = Nothing
            Next
        Catch ex As ZipException
            Result.Succes = False
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            Result.Succes = False
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            ' Finish writes the central directory. It runs after success, cancel and error alike,
            ' before the result is returned.
            F1.Finish()
            F1.Close()
            F1.Dispose()
            If Result.Succes Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 92, 0, 0, TargetDestArchive, "", "", "", "", 0)
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Extracts a whole ZIP into DestinationFolder in two passes. The first pass reads only entry
    ''' headers, to total AllSize and to ask for a password for encrypted entries. The second pass
    ''' writes the entries. The function returns False after a cancel or an exception, and True
    ''' otherwise.
    ''' </summary>
    Public Function Unzip(ByVal ZipFilePath As String,
                                 ByVal DestinationFolder As String) As Boolean

        Dim MErrors As Boolean
        Dim AllSize As Long = 0
        ' The password is cleared on entry, so each call asks again instead of reusing the
        ' previous archive's password.
        Archives.CurrentPassword = ""
        Try
            ' With CreateArchiveDir on, files go into a subfolder named after the archive:
            ' extracting "C:\a\photos.zip" into "D:\out" uses "D:\out\photos". If that folder
            ' exists, the user is asked. No reports message 37 and returns False before any entry
            ' is read.
            If ArchHelper.OPT.CreateArchiveDir Then
                Dim ff As String = System.IO.Path.GetFileNameWithoutExtension(ZipFilePath)
                DestinationFolder = System.IO.Path.Combine(DestinationFolder, System.IO.Path.GetFileNameWithoutExtension(ZipFilePath))
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) Then
                    If Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 98, DestinationFolder, 158, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, 0) = MsgBoxResult.No Then
                        RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                        MErrors = True
                        Exit Try
                    End If
                End If
            End If
            ' First pass. Exceptions here fall into the empty Catch below, so only MErrors decides
            ' whether the second pass runs.
            Using F1 As New ZipInputStream(File.OpenRead(ZipFilePath))
                Do
                    Dim ENT3 As ZipEntry = F1.GetNextEntry
                    If ENT3.IsCrypted Then
                        ' The "passarch" event asks for a password. The code then reads
                        ' Archives.CurrentPassword and treats "cancel" as a stop. In this method
                        ' the event is raised for each encrypted entry met in this pass.
                        RaiseMyEvent(Messkeys.Message_question, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "passarch", ZipFilePath, 0)
                        If Archives.CurrentPassword = "cancel" Then
                            MErrors = True
                            Exit Do
                        End If
                    End If
                    If IsNothing(ENT3) = True Then
                        Exit Do
                    Else
                        ' AllSize is the sum of the declared entry sizes. It becomes the progress
                        ' denominator and the progress threshold test in the second pass.
                        AllSize += ENT3.Size
                    End If
                Loop
                F1.Close()
            End Using
        Catch ex As Exception
        End Try
        If MErrors Then
            Return False
        End If
        ' IfDirDontExistCreate creates the destination when it is missing. Its return value
        ' replaces DestinationFolder, which the IsInsideFolder checks below compare against.
        DestinationFolder = IfDirDontExistCreate(DestinationFolder)
        Dim FilesNeedToBeDeCompressed As Integer = 0
        Dim ExtractedCount As Integer = 0
        Dim SizeAcc As Long = 0
        Try
            Using F1 As New ZipInputStream(File.OpenRead(ZipFilePath))

                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 83, 0, 0, ZipFilePath, "", "", "", 0, 0)
                ' The password gathered in the first pass is applied once, for the whole second
                ' stream.
                F1.Password = Archives.CurrentPassword
                Dim ToExtract As Boolean = False
                Dim BufferLen As Integer = ArchHelper.OPT.BufferSize
                ' Here the progress display opens when the entries total more than one buffer
                ' (ArchHelper.OPT.BufferSize), not at the 1 MiB mark used when creating. The same
                ' test gates each progress event in the copy loop.
                If AllSize > BufferLen Then
                    RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)
                End If
                Do
                    Dim Ent As ZipEntry = F1.GetNextEntry
                    If IsNothing(Ent) = True Then Exit Do
                    Dim pth, fnm, flp As String
                    ' Entry names use "/", which GetDirectoryName and GetFileName accept.
                    ' "docs/a.txt" gives pth "docs", fnm "a.txt" and flp
                    ' DestinationFolder\docs\a.txt. A directory entry "docs/" gives an empty fnm,
                    ' and flp becomes DestinationFolder\docs.
                    pth = System.IO.Path.GetDirectoryName(Ent.Name)
                    fnm = System.IO.Path.GetFileName(Ent.Name)
                    flp = ""
                    If pth.Length > 0 Then
                        Dim addp As String = System.IO.Path.Combine(DestinationFolder, pth)
                        flp = System.IO.Path.Combine(addp, fnm)
                    Else
                        flp = System.IO.Path.Combine(DestinationFolder, fnm)
                    End If
                    ' An entry whose full path falls outside DestinationFolder, such as
                    ' "../x.txt", is skipped with no message and is not counted.
                    If Not IsInsideFolder(DestinationFolder, flp) Then Continue Do
                    If Ent.IsFile Then
                        ' Only file entries go through FilterFilesForDeCompression.
                        ' FilesNeedToBeDeCompressed counts every file entry inside the
                        ' destination, whether or not the filter accepts it. Directory entries
                        ' skip the filter and are extracted.
                        ToExtract = Archives.FilterFilesForDeCompression(Ent.Name, flp, Ent.DateTime, Ent.ExternalFileAttributes, Ent.Size, True)
                        FilesNeedToBeDeCompressed += 1
                    Else
                        ToExtract = True
                    End If

                    If ToExtract Then
                        ' The entry's folder is created on demand. The folder time is set only for
                        ' a directory entry whose folder did not exist yet; for such an entry flp
                        ' is that folder's path.
                        If pth.Length > 0 Then
                            Dim EntryFolder As String = System.IO.Path.Combine(DestinationFolder, pth)
                            If Not Directory.Exists(EntryFolder) Then
                                System.IO.Directory.CreateDirectory(EntryFolder)
                                If Ent.IsDirectory Then System.IO.Directory.SetLastWriteTime(flp, Ent.DateTime)
                            End If
                        End If
                        If Ent.IsDirectory = False Then
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, fnm, 0, "", "", "", "", "", 0)

                            EventDo()

                            ' ExtractedCount counts each accepted non-directory entry, and it is
                            ' incremented before the empty-name test and the overwrite question.
                            ExtractedCount += 1
                            If fnm <> String.Empty Then

                                If ArchHelper.OPT.OverwiteDE = False Then
                                    If My.Computer.FileSystem.FileExists(flp) Then
                                        ' MsgBoxStyle.OkCancel (1) Or AbortRetryIgnore (2) gives
                                        ' 3, the YesNoCancel style. Yes sets OverwiteDE for this
                                        ' file and all later ones, and the setting stays on
                                        ' ArchHelper.OPT after the call. No extracts under a new
                                        ' name from IncFileName. Cancel reports message 37 and
                                        ' ends the run with False.
                                        Dim RV As MsgBoxResult = Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 157, fnm, 99, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, SoftName)
                                        If RV = MsgBoxResult.Yes Then ArchHelper.OPT.OverwiteDE = True
                                        If RV = MsgBoxResult.No Then flp = Files.MiscFileRoutines.IncFileName(flp)
                                        If RV = MsgBoxResult.Cancel Then
                                            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                                            MErrors = True
                                            Exit Try
                                        End If
                                    End If
                                End If
                                ' Any file still at flp is sent to the recycle bin before
                                ' File.Create, so an overwritten file can be restored from there.
                                If My.Computer.FileSystem.FileExists(flp) Then FileIO.FileSystem.DeleteFile(flp, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                                Using sw As FileStream = File.Create(flp)
                                    ' For small entries the buffer shrinks to the entry size: a
                                    ' 120-byte entry with a 4096-byte buffer is read 120 bytes at
                                    ' a time. Size is -1 when the header does not declare it, and
                                    ' the >= 0 test keeps the full buffer in that case. BufferLen
                                    ' is restored after each file.
                                    If Ent.Size >= 0 And BufferLen > Ent.Size Then BufferLen = CType(Ent.Size, Integer)
                                    Dim isover As Boolean = False
                                    While (True)
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                                        Dim Chunk(BufferLen - 1) As Byte
                                        ' Read returns 0 at the end of the current entry, which
                                        ' ends the loop and leaves the stream ready for
                                        ' GetNextEntry.
                                        Dim BytesRead As Integer = F1.Read(Chunk, 0, BufferLen)
                                        If BytesRead > 0 Then
                                            sw.Write(Chunk, 0, BytesRead)
                                            If AllSize > BufferLen Then
                                                SizeAcc += BytesRead
                                                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                                            End If
                                        Else
                                            Exit While
                                        End If
                                        EventDo()
                                    End While

                                End Using
                                ' The time stamp is set after the Using block has closed the file,
                                ' so the close cannot overwrite it with the current time.
                                System.IO.File.SetLastWriteTime(flp, Ent.DateTime)
                                BufferLen = ArchHelper.OPT.BufferSize
                                ' An abort ends the entry loop after the partial file has been
                                ' closed and stamped. Entries not yet reached are not extracted.
                                If ScanResponse = ScanFilesResponse.Aborted Then
                                    Exit Do
                                End If

                            End If
                        End If
                    End If
                Loop
            End Using
        Catch ex As ZipException When ex.Message = "Invalid password"
            ' A wrong password surfaces as a ZipException with the message "Invalid password" and
            ' is reported with key 121. Every other exception is reported with key 172.
            MErrors = True
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            ' The summary reads, for example, " - Extracted 5 of 7" when seven file entries lay
            ' inside the destination and the filter accepted five.
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, ZipFilePath, 0, " - Extracted " & CStr(ExtractedCount) & " of " & CStr(FilesNeedToBeDeCompressed), "", "", "", 0, 0)
        End Try
        Return MErrors = False
    End Function

    ''' <summary>
    ''' Extracts only the entries whose names appear in cFilesCol, which here holds entry-name
    ''' strings. Without ForceOverwriteForViewer, the entry's folder path, less BasePath, is kept
    ''' below DestinationFolder, and the filter and overwrite checks apply. With it, each match goes
    ''' straight into DestinationFolder and skips both checks. NewName replaces the file name of
    ''' each matched file entry.
    ''' </summary>
    Public Function UnzipSingleFiles(ByVal ZipFilePath As String,
                                     ByVal DestinationFolder As String, BasePath As String, ForceOverwriteForViewer As Boolean, Optional ByVal NewName As String = "") As Boolean

        ArchHelper.LoadArchOpt()

        Dim MErrors As Boolean
        Dim FilesNeedToBeDeCompressed As Integer = 0
        Dim ExtractedCount As Integer = 0
        Dim AllSize As Long = 0
        Archives.CurrentPassword = ""
        Try
            Using F1 As New ZipInputStream(File.OpenRead(ZipFilePath))
                Do
                    Dim ENT3 As ZipEntry = F1.GetNextEntry
                    If IsNothing(ENT3) = True Then
                        Exit Do
                    Else
                        ' The password event is raised only while Archives.CurrentPassword is
                        ' still empty, so one answer covers all encrypted entries. "cancel" ends
                        ' the method with False.
                        If ENT3.IsCrypted And Archives.CurrentPassword = "" Then RaiseMyEvent(Messkeys.Message_question, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "passarch", ZipFilePath, 0)
                        If Archives.CurrentPassword = "cancel" Then MErrors = True : Exit Do
                        F1.Password = Archives.CurrentPassword
                        ' AllSize totals only the file entries whose name contains some selected
                        ' string, compared by InStr without regard to case. Selecting "a.txt"
                        ' therefore also counts "data.txt". The total only sizes the progress
                        ' display; the second pass matches names exactly.
                        If ENT3.IsFile Then
                            For i = 1 To cFilesCol.Count
                                If InStr(ENT3.Name, cFilesCol(i), CompareMethod.Text) > 0 Then
                                    AllSize += ENT3.Size : Exit For
                                End If
                            Next
                        End If
                    End If


                    EventDo()
                    ' An abort during this scan counts as an error and returns False before
                    ' anything is written.
                    If ScanResponse = ScanFilesResponse.Aborted Then MErrors = True : Exit Do

                Loop
                F1.Close()
            End Using
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        End Try
        If MErrors Then
            Return False
        End If
        Dim SizeAcc As Long

        ' MyMessSetup.Response is reset so that a remembered answer from an earlier operation does
        ' not decide overwrites in this one.
        MyMessSetup.Response = MessageResponsesEnum.NULL
        Try
            Using F1 As New ZipInputStream(File.OpenRead(ZipFilePath))
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, 0, 0, ZipFilePath, "", "", "", "", 0)
                F1.Password = Archives.CurrentPassword

                Dim ENT As ZipEntry = F1.GetNextEntry
                ' The outer loop walks the entries in archive order. The inner loop looks for a
                ' selection equal to the entry name. Under Option Compare Text "Docs/A.TXT" equals
                ' "docs/a.txt". Directory entries never match here.
                While Not IsNothing(ENT)
                    For i = 1 To cFilesCol.Count
                        EventDo()
                        Dim FilesTODeCompress As Boolean = False
                        Dim SourceFilePath As String = cFilesCol.Item(i)
                        Dim Target As String = ""
                        Dim pth As String = System.IO.Path.GetDirectoryName(ENT.Name)
                        Dim fnm As String = System.IO.Path.GetFileName(ENT.Name)
                        If SourceFilePath = ENT.Name And ENT.IsFile Then
                            FilesTODeCompress = True
                            FilesNeedToBeDeCompressed += 1
                        End If

                        If FilesTODeCompress Then

                            If NewName > "" And ENT.IsFile Then fnm = NewName
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, fnm, 0, "", "", "", "", "", 0)

                            EventDo()
                            ' Example without ForceOverwriteForViewer: entry "docs/sub/a.txt" with
                            ' BasePath "docs" gives pth "docs\sub", then "\sub", then "sub", so
                            ' Target is DestinationFolder\sub\a.txt. GetDirectoryName returns
                            ' backslashes, so BasePath only matches when it is written with them.
                            If Not ForceOverwriteForViewer Then
                                If pth.Length > 0 Then
                                    If pth.StartsWith(BasePath) Then pth = pth.Remove(0, BasePath.Length)
                                    If pth.StartsWith(Path.DirectorySeparatorChar) Then pth = pth.Remove(0, 1)
                                    Target = System.IO.Path.Combine(System.IO.Path.Combine(DestinationFolder, pth), fnm)
                                Else
                                    Target = System.IO.Path.Combine(DestinationFolder, fnm)
                                End If
                            Else
                                Target = System.IO.Path.Combine(DestinationFolder, fnm)
                            End If
                            ' A Target outside DestinationFolder drops this entry, and Exit For
                            ' moves on to the next entry.
                            If Not IsInsideFolder(DestinationFolder, Target) Then Exit For
                            If fnm <> String.Empty Then

                                If FilesTODeCompress Then
                                    If Not ForceOverwriteForViewer Then
                                        ' The filter receives the entry name, target, time,
                                        ' attributes and size. Only files it accepts reach the
                                        ' overwrite check, which can rename Target or cancel the
                                        ' run.
                                        FilesTODeCompress = Archives.FilterFilesForDeCompression(ENT.Name, Target, ENT.DateTime, ENT.ExternalFileAttributes, ENT.Size, True)
                                        If FilesTODeCompress Then
                                            ' Target may come back renamed. TargetCheck.Proceed
                                            ' False means Cancel and ends the whole extraction.
                                            Dim TargetCheck As ActionResults = SeeIfTargetCanBeOverwritten(Target, False)
                                            If TargetCheck.Proceed = False Then MErrors = True : Exit While
                                            FilesTODeCompress = TargetCheck.Succes
                                        End If
                                    End If

                                    If FilesTODeCompress Then
                                        Dim pthneed As String = System.IO.Path.GetDirectoryName(Target)
                                        ' The length test above 3 characters leaves out a drive
                                        ' root such as "C:\", which already exists.
                                        If pthneed > "" And pthneed.Length > 3 Then
                                            If Not Directory.Exists(pthneed) Then System.IO.Directory.CreateDirectory(pthneed)
                                        End If
                                        Dim BufferLen As Integer = ArchHelper.OPT.BufferSize
                                        ' Progress opens only when the selected data exceeds 1
                                        ' MiB, and the openprogress event is raised again for each
                                        ' file extracted.
                                        If AllSize > 1048576 Then
                                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)

                                        End If

                                        Dim sw As FileStream = File.Create(Target)
                                        ' The buffer is sized as in Unzip: capped by a known entry
                                        ' size, and kept whole when the size is -1.
                                        If ENT.Size >= 0 And BufferLen > ENT.Size Then BufferLen = CType(ENT.Size, Integer)
                                        ExtractedCount += 1
                                        While (True)
                                            If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                                            Dim Chunk(BufferLen - 1) As Byte
                                            Dim BytesRead As Integer = F1.Read(Chunk, 0, BufferLen)
                                            If BytesRead > 0 Then
                                                sw.Write(Chunk, 0, BytesRead)
                                                If AllSize > 1048576 Then
                                                    SizeAcc += BytesRead
                                                    RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                                                End If
                                            Else
                                                Exit While
                                            End If
                                            EventDo()
                                        End While
                                        sw.Flush()
                                        sw.Close()
                                        sw.Dispose()
                                        System.IO.File.SetLastWriteTime(Target, ENT.DateTime)
                                        BufferLen = ArchHelper.OPT.BufferSize
                                        ' After the file is closed, its length is compared with
                                        ' the declared entry size. A mismatch, as after an abort
                                        ' mid-file or when the header declared -1, adds a row to
                                        ' the action log through FeedLogActionMessage.
                                        If My.Computer.FileSystem.GetFileInfo(Target).Length <> ENT.Size Then
                                            FeedLogActionMessage(ENT.Name, Target)
                                        End If
                                    End If
                                    ' With NewName set or after an abort, the selection loop ends
                                    ' here; otherwise the Exit For below ends it after the first
                                    ' match.
                                    If ScanResponse = ScanFilesResponse.Aborted Or NewName > "" Then
                                        Exit For
                                    End If
                                End If

                            End If
                            Exit For
                        End If
                    Next
                    ' The abort is checked again after the selection loop, so no further entry
                    ' header is read.
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                    ENT = F1.GetNextEntry
                End While
            End Using
        Catch ex As ZipException When ex.Message = "Invalid password"
            MErrors = True
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            ' closeprogress is raised on every exit from this Try, even when the progress display
            ' was never opened.
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, ZipFilePath, 0, " - Extracted " & CStr(ExtractedCount) & " of " & CStr(FilesNeedToBeDeCompressed), "", "", "", 0, 0)
        End Try
        Return MErrors = False
    End Function
    ''' <summary>
    ''' Adds a row to Files.Action.ActionLogTable for an extracted file whose size differs from its
    ''' entry. The row holds the file's icon as bytes, both paths, the file name and the status text
    ''' for key 204. On Error Resume Next skips any failing step, so a row may be added with some
    ''' fields unset.
    ''' </summary>
    Private Sub FeedLogActionMessage(ByVal FileToExtract As String, ByVal FileExtracted As String)
        On Error Resume Next
        Dim NI As HelperTables.ActionStatusRow
        NI = Files.Action.ActionLogTable.NewActionStatusRow
        Dim FI As System.Drawing.Bitmap = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(FileExtracted, True)
        NI.Icon = Picture.ImageConvert.BmpToBytes(FI)
        ' The bitmap is disposed once its bytes have been stored in the row.
        FI.Dispose()
        NI.TargetFile = FileExtracted
        NI.SourceFile = FileToExtract
        NI.FileName = System.IO.Path.GetFileName(FileExtracted)
        NI.Status = SoftFunctions.SI(PRIBENIXCommon.Helper.Messkeys.errorstatus, 204)
        Files.Action.ActionLogTable.Rows.Add(NI)

    End Sub
	''' <summary>
	''' Adds disk files and folders listed in cFilesCol to the existing ZIP at OutputZipFilePath.
	''' Entry names are each path less BasePath, prefixed with DestBasepath. Each item is committed
	''' in its own BeginUpdate/CommitUpdate, so items added before an error, cancel or abort stay in
	''' the archive. Returns False after Cancel or an exception.
	''' </summary>
	Public Function AddSingleFilesToZipArchive(ByVal OutputZipFilePath As String, ByVal HasloDest As String, BasePath As String, DestBasepath As String, Optional ByVal NewName As String = "") As Boolean
        ArchHelper.LoadArchOpt()

        Dim FilesComressed As Integer = 0
        Dim CompressedAll As Integer = 0
        ' The ZipFile constructor opens the archive here, outside the Try, so a failure to open it
        ' is not handled by the Catch below.
        Dim ZipFileObj As New ZipFile(OutputZipFilePath)
        Dim MErrors As Boolean
        ' The remembered duplicate answer is cleared so that each call starts by asking.
        MyMessSetup.Response = MessageResponsesEnum.NULL
        Try
            ZipFileObj.BufferSize = ArchHelper.OPT.BufferSize
            ZipFileObj.IsStreamOwner = True
            For i = 1 To cFilesCol.Count
                Dim FileName As String = CStr(cFilesCol.Item(i))
                ' OneFileInfo fills Files.Info.FII for the path, and the ISDirectory tests below
                ' read it. Items for which OneFileInfo returns False are skipped.
                If Files.Info.OneFileInfo(FileName, -1) Then
                    Dim Target As String = FileName
                    Dim pth As String = Path.GetFileName(FileName)
                    ' Example: "C:\src\a.txt" with NewName "b.txt" becomes "C:\src\b.txt" before
                    ' the base paths are applied.
                    If NewName > "" Then Target = Target.Replace(pth, NewName)

                    RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 82, pth, 0, "", "", "", "", "", 0)
                    RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                    ' Example: "C:\src\docs\a.txt" with BasePath "C:\src" becomes "docs\a.txt".
                    ' With DestBasepath "\in" it becomes "in\docs\a.txt", which TransformFile
                    ' turns into "in/docs/a.txt".
                    If Target.StartsWith(BasePath) Then Target = Target.Remove(0, BasePath.Length)
                    If Target.StartsWith("\") Then Target = Target.Remove(0, 1)
                    If DestBasepath > "" Then
                        If DestBasepath.StartsWith("\") Then DestBasepath = DestBasepath.Remove(0, 1)
                        Target = DestBasepath & "\" & Target
                    End If

                    ' HasloDest applies to entries added from here on; an empty value adds them
                    ' unencrypted.
                    ZipFileObj.Password = HasloDest
                    CompressedAll += 1
                    Dim AddFile As Boolean = True
                    If Not Files.Info.FII.ISDirectory Then
                        Target = ZipFileObj.NameTransform.TransformFile(Target)
                        ' FindEntry ignores case here, so "IN/A.TXT" counts as already present.
                        If ZipFileObj.FindEntry(Target, True) > -1 Then
                            ' A remembered answer in MyMessSetup.Response is reused without
                            ' asking. After the question, IncrementNameR and NoR stay remembered
                            ' for later duplicates. AsForPreviousR and NoForPreviousR are cleared,
                            ' so only this file follows them. IncrementNameR and AsForPreviousR
                            ' add the file anyway. Cancel ends with False, and items committed
                            ' earlier stay in place.
                            Select Case MyMessSetup.Response
                                Case MessageResponsesEnum.NULL
                                    MyMes(Messkeys.Message_error, 55, Target, 54, 3, MyMsgIcons.None, MyMessageButtonsType.Standard, 0, False)
                                    Select Case MyMessSetup.Response
                                        Case MessageResponsesEnum.IncrementNameR
                                            AddFile = True
                                        Case MessageResponsesEnum.AsForPreviousR
                                            MyMessSetup.Response = MessageResponsesEnum.NULL
                                            AddFile = True
                                        Case MessageResponsesEnum.NoForPreviousR
                                            MyMessSetup.Response = MessageResponsesEnum.NULL
                                            AddFile = False
                                        Case MessageResponsesEnum.NoR
                                            AddFile = False
                                        Case MessageResponsesEnum.Cancel
                                            MErrors = True
                                            Exit Try
                                    End Select
                                Case MessageResponsesEnum.AsForPreviousR, MessageResponsesEnum.IncrementNameR
                                    AddFile = True
                                Case MessageResponsesEnum.NoForPreviousR, MessageResponsesEnum.NoR
                                    AddFile = False
                            End Select
                        End If
                        If AddFile Then
                            If pth <> String.Empty Then
                                ' The whole file is read into memory and wrapped in a
                                ' MemoryDataSource, because ZipFile.Add takes an
                                ' IStaticDataSource. FileShare.ReadWrite allows reading a file
                                ' that another program holds open for writing. An empty file gives
                                ' a zero-length buffer and an empty entry.
                                ZipFileObj.BeginUpdate()
                                Dim SourceStructure As New System.IO.FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Dim Buff(SourceStructure.Length - 1) As Byte
                                Dim ReadCount As Integer = SourceStructure.Read(Buff, 0, Buff.Length)
                                SourceStructure.Close()
                                SourceStructure.Dispose()
                                Dim DataSource As New MemoryDataSource(Buff)
                                DataSource.GetSource()
                                ZipFileObj.Add(DataSource, Target)
                                FilesComressed += 1
                                DataSource = Nothing
                                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 7, Path.GetFileName(FileName), 0, "", "", "", "", "", 0)
                                RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                                ' CommitUpdate writes the archive for this single file before the
                                ' next item is considered.
                                ZipFileObj.CommitUpdate()
                            End If
                        End If
                    End If

                    ' A folder item becomes a directory entry only when no entry of that exact
                    ' name exists. This FindEntry is case-sensitive, unlike the check for files.
                    If Files.Info.FII.ISDirectory Then
                        Target = ZipFileObj.NameTransform.TransformDirectory(Target)
                        If ZipFileObj.FindEntry(Target, False) = -1 Then
                            ZipFileObj.BeginUpdate()
                            ZipFileObj.AddDirectory(Target)
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 7, pth, 0, "", "", "", "", "", 0)
                            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                            FilesComressed += 1
                            ZipFileObj.CommitUpdate()
                        End If
                    End If
                    ' An abort stops after the current item, and items committed earlier remain in
                    ' the archive.
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        ZipFileObj.AbortUpdate()
                        Exit Try
                    End If
                End If
            Next
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 171, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, OutputZipFilePath, 0, " - Added " & CStr(FilesComressed) & " of " & CStr(CompressedAll), "", "", "", 0, 0)
            ' Because IsStreamOwner is True, Close also releases the archive file.
            ZipFileObj.Close()
        End Try

        Return (MErrors = False)

    End Function
    ''' <summary>
    ''' Copies selected entries from the ZIP at SourceZipFilePath into the existing ZIP at
    ''' OutputZipFilePath, through memory rather than disk. A selection ending in "/" picks each
    ''' entry whose name contains it; any other selection must equal the entry name. New names come
    ''' from the source name, less BasePath and prefixed with DestBasePath. Each copied entry is
    ''' committed on its own.
    ''' </summary>
    Public Function UnzipSingleFilesToArchive(ByVal SourceZipFilePath As String, ByVal OutputZipFilePath As String, ByVal HasloSrc As String, ByVal HasloDest As String, BasePath As String, DestBasePath As String, Optional ByVal NewName As String = "") As Boolean
        ArchHelper.LoadArchOpt()
        Dim FilesComressed As Integer = 0
        Dim CompressedAll As Integer = 0
        Dim MErrors As Boolean
        Dim ZipFileObj As New ZipFile(OutputZipFilePath)
        MyMessSetup.Response = MessageResponsesEnum.NULL
        Try
            ZipFileObj.IsStreamOwner = False
            Using ZipFi As New ZipInputStream(File.OpenRead(SourceZipFilePath))
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, 0, 0, SourceZipFilePath, "", "", "", "", 0)

                Dim ENT As ZipEntry = ZipFi.GetNextEntry
                While Not IsNothing(ENT)
                    ' Passing an encrypted entry written with a data descriptor needs the
                    ' password too, so every encrypted entry gets it, selected or not.
                    If ENT.IsCrypted Then
                        ZipFi.Password = HasloSrc
                    End If
                    For i = 1 To cFilesCol.Count
                        EventDo()
                        Dim CopyEntry As Boolean = False
                        Dim SourceFilePath As String = cFilesCol.Item(i)
                        ' Slashes are turned into backslashes on both sides, and InStr finds the
                        ' selection anywhere in the name. "docs/" matches "docs/a.txt" and also
                        ' "old/docs/b.txt".
                        If SourceFilePath.EndsWith("/") Then
                            Dim EntryPath As String = Replace(ENT.Name, "/", "\", , , CompareMethod.Text)
                            Dim SelectedPath As String = Replace(SourceFilePath, "/", "\", , , CompareMethod.Text)
                            If InStr(EntryPath, SelectedPath, CompareMethod.Text) > 0 Then
                                CopyEntry = True
                            End If
                        ElseIf SourceFilePath = ENT.Name Then
                            CopyEntry = True
                        End If
                        If CopyEntry Then
                            Dim pth As String = ""
                            Dim pth1 As String = Path.GetDirectoryName(ENT.Name)
                            Dim fnm As String = Path.GetFileName(ENT.Name)
                            If NewName > "" And ENT.IsFile Then fnm = NewName
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, fnm, 0, "", "", "", "", "", 0)

                            EventDo()
                            ' Example: entry "docs/sub/a.txt" with BasePath "docs" and
                            ' DestBasePath "\in". Path.Combine gives "docs\sub\a.txt". Removing
                            ' BasePath and then the backslash gives "sub\a.txt". The prefix gives
                            ' "in\sub\a.txt", which TransformFile turns into "in/sub/a.txt".
                            If pth1.Length > 0 Then
                                pth = Path.Combine(pth1, fnm)
                            Else
                                pth = fnm
                            End If
                            If pth.StartsWith("\") Then pth = pth.Remove(0, 1)
                            If pth.StartsWith(BasePath) Then pth = pth.Remove(0, BasePath.Length)
                            If pth.StartsWith("\") Then pth = pth.Remove(0, 1)
                            If DestBasePath > "" Then
                                If DestBasePath.StartsWith("\") Then DestBasePath = DestBasePath.Remove(0, 1)
                                pth = DestBasePath & "\" & pth
                            End If

                            ' An empty HasloDest leaves the output ZipFile's password as it is.
                            If HasloDest > "" Then
                                ZipFileObj.Password = HasloDest
                            End If
                            If ENT.IsFile Then
                                pth = ZipFileObj.NameTransform.TransformFile(pth)
                                ' CompressedAll counts matched file entries before the duplicate
                                ' check, so the summary reads as copied out of matched.
                                CompressedAll += 1
                                If ZipFileObj.FindEntry(pth, True) > -1 Then
                                    ' Duplicate answers follow the same MyMessSetup.Response rules
                                    ' as in AddSingleFilesToZipArchive. Cancel here leaves the
                                    ' entry loop and returns False.
                                    Select Case MyMessSetup.Response
                                        Case MessageResponsesEnum.NULL
                                            MyMes(Messkeys.Message_error, 55, pth, 54, 2, MyMsgIcons.None, MyMessageButtonsType.Standard, 0, False)
                                            Select Case MyMessSetup.Response
                                                Case MessageResponsesEnum.IncrementNameR
                                                    CopyEntry = True
                                                Case MessageResponsesEnum.AsForPreviousR
                                                    MyMessSetup.Response = MessageResponsesEnum.NULL
                                                    CopyEntry = True
                                                Case MessageResponsesEnum.NoForPreviousR
                                                    MyMessSetup.Response = MessageResponsesEnum.NULL
                                                    CopyEntry = False
                                                Case MessageResponsesEnum.NoR
                                                    CopyEntry = False
                                                Case MessageResponsesEnum.Cancel
                                                    MErrors = True
                                                    Exit While
                                            End Select
                                        Case MessageResponsesEnum.AsForPreviousR, MessageResponsesEnum.IncrementNameR
                                            CopyEntry = True
                                        Case MessageResponsesEnum.NoForPreviousR, MessageResponsesEnum.NoR
                                            CopyEntry = False
                                    End Select

                                End If
                                If CopyEntry Then
                                    If fnm <> String.Empty Then
                                        ZipFileObj.BeginUpdate()
                                        ' The entry is read whole, since a data descriptor leaves
                                        ' its declared size -1.
                                        Dim MS As New MemoryStream : ZipFi.CopyTo(MS) : Dim Buff() As Byte = MS.ToArray
                                        Dim ReadCount As Integer = ZipFi.Read(Buff, 0, Buff.Length)
                                        Dim DataSource As New MemoryDataSource(Buff)
                                        DataSource.GetSource()
                                        ZipFileObj.Add(DataSource, pth)
                                        FilesComressed += 1
                                        DataSource = Nothing
                                        RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 7, ENT.Name, 0, "", "", "", "", "", 0)
                                        ZipFileObj.CommitUpdate()
                                    End If
                                End If
                            End If
                            ' Directory entries are added only when absent, matched without regard
                            ' to case, and they do not count toward the summary numbers.
                            If ENT.IsDirectory Then
                                pth = ZipFileObj.NameTransform.TransformDirectory(pth)
                                If ZipFileObj.FindEntry(pth, True) = -1 Then
                                    ZipFileObj.BeginUpdate()
                                    ZipFileObj.AddDirectory(pth)
                                    ZipFileObj.CommitUpdate()
                                End If
                            End If
                            ' Once an entry has matched a selection, no further selections are
                            ' tried for it.
                            Exit For
                        End If
                    Next
                    EventDo()
                    ' The abort is checked after each entry, so an entry that was already
                    ' committed stays in the output archive.
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                    ENT = ZipFi.GetNextEntry
                End While
            End Using
        Catch ex As ZipException When ex.Message = "Invalid password"
            MErrors = True
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, SourceZipFilePath, 0, " - Extracted " & CStr(FilesComressed) & " of " & CStr(CompressedAll), "", "", "", 0, 0)
            ZipFileObj.Close()
        End Try
        Return (MErrors = False)
    End Function
    ''' <summary>
    ''' Removes the entries named in cFilesCol from the ZIP at ZipFilePath, with one
    ''' BeginUpdate/CommitUpdate per entry. Selections ending in "/" are passed over, so folders are
    ''' not deleted here. InitCount and OutCount hold the entry count before and after: 10 entries
    ''' with 3 deleted give 10 and 7.
    ''' </summary>
    Public Function DeleteSingleFilesFromZipArchive(ByVal ZipFilePath As String, BasePath As String) As Helper.ActionResults

        Dim FilesComressed As Integer = 0
        Dim CompressedAll As Integer = 0
        Dim Results As New ActionResults
        ' The archive is opened here, outside the Try, so a failure to open it is not handled by
        ' the Catch below.
        Dim ZipFile As New ZipFile(ZipFilePath)
        Dim MErrors As Boolean
        Results.InitCount = ZipFile.Count
        BasePath = BasePath.Replace("\", "/")
        Try
            ZipFile.IsStreamOwner = True
            Dim Ent As ZipEntry
            Dim Target As String
            Dim pth As String
            For i = 1 To cFilesCol.Count
                Target = cFilesCol.Item(i)
                If Target.EndsWith("/") Then
                Else
                    pth = Path.GetFileName(Target)

                    RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.bottomlabel, 25, pth, 0, "", "", "", "", "", 0)
                    RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                    ' GetEntry looks up the exact entry name. A name not in the archive is skipped
                    ' with no message and is not counted.
                    Ent = ZipFile.GetEntry(Target)
                    If Ent IsNot Nothing Then
                        ZipFile.BeginUpdate()

                        ZipFile.Delete(Ent)
                        CompressedAll += 1
                        FilesComressed += 1
                        RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 7, pth, 0, "", "", "", "", "", 0)
                        RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                        ZipFile.CommitUpdate()
                    End If
                End If
                ' An abort ends the loop after the current selection, and the deletes committed
                ' earlier remain.
                If ScanResponse = ScanFilesResponse.Aborted Then
                    ZipFile.AbortUpdate()
                    Exit Try
                End If
            Next
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 26, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, ZipFilePath, 0, " - Deleted " & CStr(FilesComressed) & " of " & CStr(CompressedAll), "", "", "", 0, 0)
            ' OutCount is read in the Finally before Close. It reflects the archive after the last
            ' committed delete, even when an error stopped the loop.
            Results.OutCount = ZipFile.Count
            ZipFile.Close()
        End Try
        Results.Succes = (MErrors = False)
        Return Results
    End Function
    ''' <summary>
    ''' Adds one empty directory entry, BasePath/NewName, to the existing ZIP. Example: BasePath
    ''' "docs" and NewName "new" give "docs/new/". If that entry already exists (compared without
    ''' regard to case), message 98 is shown and nothing is added. The method then still returns
    ''' True and raises status 71.
    ''' </summary>
    Public Function CreateFolderZipArchive(ByVal OutputZipFilePath As String, ByVal HasloDest As String, BasePath As String, NewName As String) As Boolean
        ArchHelper.LoadArchOpt()
        Dim FilesComressed As Integer = 0
        Dim CompressedAll As Integer = 0
        Dim ZipFileObj As New ZipFile(OutputZipFilePath)
        Dim MErrors As Boolean
        Try
            ZipFileObj.BufferSize = ArchHelper.OPT.BufferSize
            ZipFileObj.IsStreamOwner = True
            Dim Target As String = BasePath
            If Not Target.EndsWith("/") Then Target &= "/"
            Target = ZipFileObj.NameTransform.TransformDirectory(Target & NewName)
            If ZipFileObj.FindEntry(Target, True) > -1 Then
                Message(Messkeys.errorstatus, 98, 0, 0, MsgBoxStyle.Exclamation, 0)
            Else
                ZipFileObj.BeginUpdate()
                ZipFileObj.AddDirectory(Target)
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 7, NewName, 0, "", "", "", "", "", 0)
                RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.labelstat, 0, 0, 0, "", "", "", "", 0, 0)
                FilesComressed += 1
                ZipFileObj.CommitUpdate()
            End If
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 171, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 71, NewName, 0, "", "", "", "", 0, 0)
            ZipFileObj.Close()
        End Try
        Return (MErrors = False)
    End Function

    ''' <summary>
    ''' Progress callback for ZipFile.TestArchive. Initialising and any other operation show the
    ''' message text under key 191. Complete reports the archive's file name and error count as
    ''' Message_info. On Error Resume Next keeps a failing report from interrupting the test.
    ''' </summary>
    Private Sub ZipTestResults(ByVal status As TestStatus, ByVal message As String)
        On Error Resume Next
        Select Case status.Operation
            Case TestOperation.Initialising
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 191, message, 0, "", "", "", "", "", 0)

            Case TestOperation.Complete
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_info, status.File.Name, "Errors: " & CStr(status.ErrorCount), 0, "", "", "", "", "", 0)
            Case Else
                ' Calls that carry no message text show nothing.
                If message IsNot Nothing Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 191, message, 0, "", "", "", "", "", 0)

        End Select
    End Sub
    ''' <summary>
    ''' Runs ZipFile.TestArchive with data testing on, stopping at the first error. Problems it
    ''' finds are reported through ZipTestResults. The return value is False when it finds one or
    ''' when an exception is thrown.
    ''' </summary>
    Public Function TestZipArchive(ByVal ZipFilePath As String) As Boolean
        ArchHelper.LoadArchOpt()
        Dim FilesComressed As Integer = 0
        Dim CompressedAll As Integer = 0
        ' ZipFileObj starts as Nothing so the Finally can tell whether the constructor succeeded
        ' and the archive needs closing, as when the path is not a readable ZIP.
        Dim ZipFileObj As ZipFile = Nothing
        Dim MErrors As Boolean

        Try
            ZipFileObj = New ZipFile(ZipFilePath)
            MErrors = Not ZipFileObj.TestArchive(True, TestStrategy.FindFirstError, AddressOf ZipTestResults)
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If ZipFileObj IsNot Nothing Then ZipFileObj.Close()
        End Try

        Return (MErrors = False)

    End Function

    ''' <summary>
    ''' Decompresses a single .bz2 file into DestinationFolder. The output is named after the
    ''' archive with its last extension removed: "C:\a\data.tar.bz2" gives "data.tar". On Error
    ''' Resume Next means failures never reach the caller, which gets no result.
    ''' </summary>
    Public Sub Unbzip(ByVal BZipFilePath As String,
                                 ByVal DestinationFolder As String)
        On Error Resume Next
        ArchHelper.LoadArchOpt()
        Dim MErrors As Boolean = False
        Dim FName As String = System.IO.Path.Combine(DestinationFolder, Path.GetFileNameWithoutExtension(BZipFilePath))
        ' The existing-file question and its answers work as in Unzip. Yes sets OverwiteDE for the
        ' rest of the session, No picks a name from IncFileName, and Cancel reports message 37 and
        ' returns.
        If ArchHelper.OPT.OverwiteDE = False Then
            If My.Computer.FileSystem.FileExists(FName) Then
                Dim RV As MsgBoxResult = Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 157, FName, 99, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, SoftName)
                If RV = MsgBoxResult.Yes Then ArchHelper.OPT.OverwiteDE = True
                If RV = MsgBoxResult.No Then FName = Files.MiscFileRoutines.IncFileName(FName)
                If RV = MsgBoxResult.Cancel Then
                    RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                    MErrors = True : Exit Sub
                End If
            End If
        End If
        ' A file still at the output name is sent to the recycle bin before the new one is
        ' created.
        If My.Computer.FileSystem.FileExists(FName) Then FileIO.FileSystem.DeleteFile(FName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
        If Not Directory.Exists(DestinationFolder) Then System.IO.Directory.CreateDirectory(DestinationFolder)
        RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 83, 0, 0, BZipFilePath, "", "", "", "", 0)
        Dim inStream As FileStream = File.OpenRead(BZipFilePath)
        Dim outStream As FileStream = File.Create(FName)
        ' The True argument lets BZip2.Decompress close both streams when it finishes.
        BZip2.Decompress(inStream, outStream, True)
        inStream.Close()
        inStream.Dispose()
        outStream.Flush()
        outStream.Close()
        outStream.Dispose()
        RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, 0, 0, FName, "", "", "", "", 0)
    End Sub

    ''' <summary>
    ''' Compresses only the first item of cFilesCol into TargetDestPath, since a BZip2 stream holds
    ''' a single file. Further items are not read.
    ''' </summary>
    Public Function CreateBZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String) As Helper.ActionResults
        Dim Result As New Helper.ActionResults
        Result.Succes = True
        Try
            Dim FInfo As Helper.ShellFileInfo
            FInfo = cFilesCol.Item(1)
            Dim n As String = FInfo.Path
            ' The level comes from the BZIP2Level registry value, with 5 as the default. BZip2
            ' block-size levels run from 1 to 9.
            Dim BZippLevel As Integer = Reg.GetValue(True, "Archiver\BZIP2", "BZIP2Level", 5)

            Dim inStream As FileStream = File.OpenRead(n)
            Dim outStream As FileStream = File.Create(TargetDestPath)
            ' The True argument lets BZip2.Compress close both streams when it finishes.
            BZip2.Compress(inStream, outStream, True, BZippLevel)
            inStream.Close()
            inStream.Dispose()
            outStream.Close()
            outStream.Dispose()
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 92, 0, 0, TargetDestPath, "", "", "", "", 0)
        Catch ex As Exception
            Result.Succes = False
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If Result.Succes Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 92, 0, 0, TargetDestPath, "", "", "", "", 0)
        End Try
        Result.ReturnString = TargetDestPath
        Return Result
    End Function
    ''' <summary>
    ''' Decompresses a single .gz file into DestinationFolder under the archive name less its last
    ''' extension. It uses the same overwrite question as Unbzip. The copy runs through a 4096-byte
    ''' buffer, and the Using blocks close both files. On Error Resume Next keeps errors from
    ''' reaching the caller.
    ''' </summary>
    Public Sub UnGzip(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next
        ArchHelper.LoadArchOpt()

        Dim MErrors As Boolean = False
        Dim FName As String = System.IO.Path.Combine(DestinationFolder, Path.GetFileNameWithoutExtension(ZipFilePath))
        If ArchHelper.OPT.OverwiteDE = False Then
            If My.Computer.FileSystem.FileExists(FName) Then
                Dim RV As MsgBoxResult = Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 157, FName, 99, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, SoftName)
                If RV = MsgBoxResult.Yes Then ArchHelper.OPT.OverwiteDE = True
                If RV = MsgBoxResult.No Then FName = Files.MiscFileRoutines.IncFileName(FName)
                If RV = MsgBoxResult.Cancel Then
                    RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                    MErrors = True : Exit Sub
                End If
            End If
        End If
        If My.Computer.FileSystem.FileExists(FName) Then FileIO.FileSystem.DeleteFile(FName, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
        If Not Directory.Exists(DestinationFolder) Then System.IO.Directory.CreateDirectory(DestinationFolder)
        Dim Buffer(4095) As Byte
        Using inStream As System.IO.Stream = New GZipInputStream(File.OpenRead(ZipFilePath))
            Using sw As FileStream = File.Create(FName)
                StreamUtils.Copy(inStream, sw, Buffer)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Compresses only the first item of cFilesCol into a GZip file at TargetDestPath. Disposing
    ''' the GZipOutputStream at the end of its Using block writes the GZip trailer and closes the
    ''' target file.
    ''' </summary>
    Public Function CreateGZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String) As Helper.ActionResults
        Dim Result As New Helper.ActionResults
        Result.Succes = True
        Try
            Dim Buffer(4095) As Byte

            Dim FInfo As Helper.ShellFileInfo
            FInfo = cFilesCol.Item(1)
            Dim n As String = FInfo.Path
            Using inStream As System.IO.Stream = New GZipOutputStream(File.Create(TargetDestPath))
                Using sw As FileStream = File.OpenRead(n)
                    StreamUtils.Copy(sw, inStream, Buffer)
                End Using
            End Using

        Catch ex As Exception
            Result.Succes = False
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)

        Finally
            If Result.Succes Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 92, 0, 0, TargetDestPath, "", "", "", "", 0)
        End Try
        Result.ReturnString = TargetDestPath
        Return Result
    End Function

    ''' <summary>
    ''' Extracts a whole TAR archive in the same two passes as Unzip, but without passwords. Entry
    ''' times come from ModTime, and the filter receives -1 in place of file attributes.
    ''' </summary>
    Public Function UnTar(ByVal TarFilePath As String,
                                 ByVal DestinationFolder As String) As Boolean

        Dim MErrors As Boolean
        Dim AllSize As Long = 0
        Archives.CurrentPassword = ""
        Try
            If ArchHelper.OPT.CreateArchiveDir Then
                Dim ff As String = System.IO.Path.GetFileNameWithoutExtension(TarFilePath)
                DestinationFolder = System.IO.Path.Combine(DestinationFolder, System.IO.Path.GetFileNameWithoutExtension(TarFilePath))
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) Then
                    If Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 98, DestinationFolder, 158, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, 0) = MsgBoxResult.No Then
                        RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                        MErrors = True
                        Exit Try
                    End If
                End If
            End If
            ' First pass: only headers are read, to total AllSize. Exceptions here fall into the
            ' empty Catch below.
            Using F1 As New TarInputStream(File.OpenRead(TarFilePath))
                Do
                    Dim ENT3 As TarEntry = F1.GetNextEntry
                    If IsNothing(ENT3) = True Then Exit Do
                    AllSize += ENT3.Size
                Loop
                F1.Close()
            End Using
        Catch ex As Exception
        End Try
        If MErrors Then Return False
        DestinationFolder = IfDirDontExistCreate(DestinationFolder)
        Dim FilesNeedToBeDeCompressed As Integer = 0
        Dim ExtractedCount As Integer = 0
        Dim SizeAcc As Long = 0
        Try
            Using F1 As New TarInputStream(File.OpenRead(TarFilePath))
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 83, 0, 0, TarFilePath, "", "", "", 0, 0)
                Dim BufferLen As Integer = ArchHelper.OPT.BufferSize
                Dim ToExtract As Boolean = False
                ' As in Unzip, progress opens when the entries total more than one buffer, and the
                ' same test gates each progress event.
                If AllSize > BufferLen Then
                    RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)
                End If
                Do
                    Dim Ent As TarEntry = F1.GetNextEntry
                    If IsNothing(Ent) = True Then Exit Do
                    Dim pth, fnm, flp As String
                    pth = System.IO.Path.GetDirectoryName(Ent.Name)
                    fnm = System.IO.Path.GetFileName(Ent.Name)
                    flp = ""
                    If pth.Length > 0 Then
                        Dim addp As String = System.IO.Path.Combine(DestinationFolder, pth)
                        flp = System.IO.Path.Combine(addp, fnm)
                    Else
                        flp = System.IO.Path.Combine(DestinationFolder, fnm)
                    End If
                    If Not IsInsideFolder(DestinationFolder, flp) Then Continue Do
                    If Not Ent.IsDirectory Then
                        ToExtract = Archives.FilterFilesForDeCompression(Ent.Name, flp, Ent.ModTime, -1, Ent.Size, True)
                        FilesNeedToBeDeCompressed += 1
                    Else
                        ToExtract = True
                    End If

                    If ToExtract Then
                        If pth.Length > 0 Then
                            Dim EntryFolder As String = System.IO.Path.Combine(DestinationFolder, pth)
                            If Not Directory.Exists(EntryFolder) Then
                                System.IO.Directory.CreateDirectory(EntryFolder)
                                If Ent.IsDirectory Then System.IO.Directory.SetLastWriteTime(flp, Ent.ModTime)
                            End If
                        End If
                        If Not Ent.IsDirectory Then
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, fnm, 0, "", "", "", "", "", 0)

                            EventDo()
                            ExtractedCount += 1
                            If fnm <> String.Empty Then

                                If ArchHelper.OPT.OverwiteDE = False Then
                                    If My.Computer.FileSystem.FileExists(flp) Then
                                        Dim RV As MsgBoxResult = Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 157, fnm, 99, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, SoftName)
                                        If RV = MsgBoxResult.Yes Then ArchHelper.OPT.OverwiteDE = True
                                        If RV = MsgBoxResult.No Then flp = Files.MiscFileRoutines.IncFileName(flp)
                                        If RV = MsgBoxResult.Cancel Then
                                            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                                            MErrors = True
                                            Exit Try
                                        End If
                                    End If
                                End If
                                If My.Computer.FileSystem.FileExists(flp) Then FileIO.FileSystem.DeleteFile(flp, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                                Using sw As FileStream = File.Create(flp)
                                    ' The buffer is capped by the entry size: a 0-byte entry gives
                                    ' a zero-length Chunk, a first Read of 0 and an empty file.
                                    If BufferLen > Ent.Size Then BufferLen = CType(Ent.Size, Integer)
                                    Dim isover As Boolean = False
                                    While (True)
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                                        Dim Chunk(BufferLen - 1) As Byte
                                        Dim BytesRead As Integer = F1.Read(Chunk, 0, BufferLen)
                                        If BytesRead > 0 Then
                                            sw.Write(Chunk, 0, BytesRead)
                                            If AllSize > BufferLen Then
                                                SizeAcc += BytesRead
                                                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                                            End If
                                        Else
                                            Exit While
                                        End If
                                        EventDo()
                                    End While

                                End Using
                                System.IO.File.SetLastWriteTime(flp, Ent.ModTime)
                                BufferLen = ArchHelper.OPT.BufferSize
                                ' An abort ends the entry loop after the partial file has been
                                ' closed and stamped.
                                If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                            End If
                        End If
                    End If
                Loop
            End Using

        Catch ex As TarException When ex.Message = "Invalid password"
            MErrors = True
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, TarFilePath, 0, " - Extracted " & CStr(ExtractedCount) & " of " & CStr(FilesNeedToBeDeCompressed), "", "", "", 0, 0)
        End Try
        Return MErrors = False
    End Function

    ''' <summary>
    ''' Writes cFilesCol into a new uncompressed TAR at TargetDestArchive, with entry names relative
    ''' to BaseFolder as in CreateZipArchive. ZipNameTransform turns each relative path into a
    ''' forward-slash name and adds a trailing "/" for folders. Each entry starts from
    ''' TarEntry.CreateEntryFromFile, and its name and size are then overridden.
    ''' </summary>
    Public Function CreateTarArchive(ByVal BaseFolder As String, ByVal TargetDestArchive As String) As Helper.ActionResults
        Dim F1 As New TarOutputStream(File.Create(TargetDestArchive))
        Dim Result As New Helper.ActionResults
        Result.Succes = True
        Try
            Dim SourcePath As String
            Dim FInfo As Helper.ShellFileInfo
            Dim TF As ZipNameTransform

            ScanResponse = Helper.ScanFilesResponse.Accepted
            Dim AllSize As Long = Files.Info.CollectionFileSizes_Shell(0)
            Dim SizeAcc As Long = 0
            If AllSize > 1048576 Then
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            End If
            Dim Entry As String = ""
            TF = New ZipNameTransform
            ' With IsStreamOwner True, the Close in the Finally also closes the target file.
            F1.IsStreamOwner = True
            For i = 1 To cFilesCol.Count
                FInfo = cFilesCol.Item(i)
                SourcePath = FInfo.Path
                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 79, 82, 0, TargetDestArchive, Path.GetFileName(SourcePath), "", "", "", 0)
                If FInfo.IsFolder Then
                    Entry = SourcePath
                    Entry = Entry.Replace(BaseFolder, "") & "\"
                    If Entry.StartsWith("\") Then Entry = Entry.Remove(0, 1)
                    Entry = TF.TransformDirectory(Entry)
                    Dim F2 As TarEntry = TarEntry.CreateEntryFromFile(SourcePath)
                    F2.Name = Entry
                    F2.Size = 0
                    F2.ModTime = CType(FInfo.Data2, System.IO.DirectoryInfo).LastWriteTime
                    F1.PutNextEntry(F2)
                ElseIf Archives.FilterFilesForCompression(SourcePath, FInfo) Then
                    Entry = SourcePath
                    Entry = Entry.Replace(BaseFolder, "")
                    If Entry.StartsWith("\") Then Entry = Entry.Remove(0, 1)
                    Entry = TF.TransformFile(Entry)
                    Dim F2 As TarEntry = TarEntry.CreateEntryFromFile(SourcePath)
                    Dim F33 As FileStream = File.OpenRead(SourcePath)
                    F2.Name = Entry
                    ' The header is written with the full file length at PutNextEntry, so the
                    ' abort branch below still has to copy the remainder.
                    F2.Size = F33.Length
                    F1.PutNextEntry(F2)

                    Dim copylen As Integer = ArchHelper.OPT.BufferSize
                    If copylen > F33.Length Then copylen = F33.Length

                    While (True)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                        Dim Chunk(copylen - 1) As Byte
                        Dim BytesRead As Integer = F33.Read(Chunk, 0, copylen)
                        If BytesRead > 0 Then
                            F1.Write(Chunk, 0, BytesRead)
                            If AllSize > 1048576 Then
                                SizeAcc += BytesRead
                                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                            End If
                        Else
                            Exit While
                        End If
                        EventDo()
                    End While
                    ' The header already holds the whole size, which Finish insists on, so an
                    ' abort in the middle of the file still copies the rest of it.
                    If ScanResponse = ScanFilesResponse.Aborted Then F33.CopyTo(F1)

                    F1.Flush()
                    F33.Close()
                    F33.Dispose()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                End If
                ' CloseEntry pads the entry's data out to the tar block size before the next
                ' header is written.
                F1.CloseEntry()
                EventDo()
            Next
        Catch ex As TarException
            Result.Succes = False
            RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_error, 121, ex.Message, 0, "", "", "", "", "", 0)
        Catch ex As Exception
            Result.Succes = False
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            F1.Finish()
            F1.Close()
            F1.Dispose()
            If Result.Succes Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 92, 0, 0, TargetDestArchive, "", "", "", "", 0)
        End Try
        Result.ReturnString = TargetDestArchive
        Return Result
    End Function
    ''' <summary>
    ''' Extracts the selected entries of a TAR, matching names exactly and handling BasePath,
    ''' ForceOverwriteForViewer and NewName as UnzipSingleFiles does. Here CreateArchiveDir also
    ''' applies, putting files in a subfolder named after the archive. The existing-folder question
    ''' is asked only while OverwiteDE is off.
    ''' </summary>
    Public Function UnTarSingleFiles(ByVal TarFilePath As String, ByVal DestinationFolder As String, BasePath As String, ForceOverwriteForViewer As Boolean, Optional ByVal NewName As String = "") As Boolean
        ArchHelper.LoadArchOpt()
        Dim MErrors As Boolean
        Dim FilesNeedToBeDeCompressed As Integer = 0
        Dim ExtractedCount As Integer = 0
        Dim AllSize As Long = 0
        Archives.CurrentPassword = ""
        Try
            If ArchHelper.OPT.CreateArchiveDir Then
                DestinationFolder = System.IO.Path.Combine(DestinationFolder, System.IO.Path.GetFileNameWithoutExtension(TarFilePath))
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) And ArchHelper.OPT.OverwiteDE = False Then
                    If Message(PRIBENIXCommon.Helper.Messkeys.errorstatus, 98, DestinationFolder, 158, MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, 0) = MsgBoxResult.No Then
                        RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                        MErrors = True
                        Exit Try
                    End If
                End If
            End If
            Using F1 As New TarInputStream(File.OpenRead(TarFilePath))
                Do
                    Dim ENT3 As TarEntry = F1.GetNextEntry
                    If IsNothing(ENT3) = True Then
                        Exit Do
                    Else
                        If Not ENT3.IsDirectory Then
                            For i = 1 To cFilesCol.Count
                                ' AllSize counts file entries whose name contains any selection,
                                ' ignoring case, so it can exceed the size actually extracted.
                                If InStr(ENT3.Name, cFilesCol(i), CompareMethod.Text) > 0 Then
                                    AllSize += ENT3.Size
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    EventDo()
                    ' An abort during this scan returns False before anything is written.
                    If ScanResponse = ScanFilesResponse.Aborted Then MErrors = True : Exit Do

                Loop
                F1.Close()
            End Using
        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        End Try
        If MErrors Then Return False
        Dim SizeAcc As Long
        Dim FilesTODeCompress As Boolean
        MyMessSetup.Response = MessageResponsesEnum.NULL
        Try
            Using F1 As New TarInputStream(File.OpenRead(TarFilePath))

                RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, 0, 0, TarFilePath, "", "", "", "", 0)
                Dim ENT As TarEntry = F1.GetNextEntry
                While Not IsNothing(ENT)
                    For i = 1 To cFilesCol.Count
                        EventDo()
                        FilesTODeCompress = False
                        Dim SourceFilePath As String = cFilesCol.Item(i)
                        Dim Target As String = ""
                        Dim pth As String = Path.GetDirectoryName(ENT.Name)
                        Dim fnm As String = Path.GetFileName(ENT.Name)
                        If SourceFilePath = ENT.Name And Not ENT.IsDirectory Then
                            FilesTODeCompress = True
                            FilesNeedToBeDeCompressed += 1

                        End If
                        If FilesTODeCompress Then
                            If NewName > "" And Not ENT.IsDirectory Then fnm = NewName
                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.bottomlabel, 93, fnm, 0, "", "", "", "", "", 0)

                            EventDo()
                            If pth.Length > 0 Then
                                If pth.StartsWith(BasePath) Then pth = pth.Remove(0, BasePath.Length)
                                If pth.StartsWith(Path.DirectorySeparatorChar) Then pth = pth.Remove(0, 1)
                                Target = System.IO.Path.Combine(System.IO.Path.Combine(DestinationFolder, pth), fnm)
                            Else
                                Target = System.IO.Path.Combine(DestinationFolder, fnm)
                            End If
                            If Not IsInsideFolder(DestinationFolder, Target) Then Exit For
                            If fnm <> String.Empty Then
                                If FilesTODeCompress Then
                                    If Not ForceOverwriteForViewer Then
                                        FilesTODeCompress = Archives.FilterFilesForDeCompression(ENT.Name, Target, ENT.ModTime, -1, ENT.Size, True)
                                        If FilesTODeCompress Then
                                            ' Target may come back renamed. TargetCheck.Proceed
                                            ' False means Cancel and ends the whole extraction.
                                            Dim TargetCheck As ActionResults = SeeIfTargetCanBeOverwritten(Target, False)
                                            ' Cancel on the overwrite question ends the whole
                                            ' extraction with False; Succes False skips only this
                                            ' file.
                                            If TargetCheck.Proceed = False Then MErrors = True : Exit While
                                            FilesTODeCompress = TargetCheck.Succes
                                        End If
                                    End If
                                    If FilesTODeCompress Then
                                        Dim pthneed As String = System.IO.Path.GetDirectoryName(Target)
                                        ' The length test above 3 characters leaves out a drive
                                        ' root such as "C:\".
                                        If pthneed > "" And pthneed.Length > 3 Then
                                            If Not Directory.Exists(pthneed) Then System.IO.Directory.CreateDirectory(pthneed)
                                        End If
                                        Dim BufferLen As Integer = ArchHelper.OPT.BufferSize
                                        If AllSize > 1048576 Then
                                            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "openprogress", 0, 0)

                                        End If

                                        Dim sw As FileStream = File.Create(Target)
                                        If BufferLen > ENT.Size Then BufferLen = CType(ENT.Size, Integer)
                                        ExtractedCount += 1
                                        While (True)
                                            If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                                            Dim Chunk(BufferLen - 1) As Byte
                                            Dim BytesRead As Integer = F1.Read(Chunk, 0, BufferLen)
                                            If BytesRead > 0 Then
                                                sw.Write(Chunk, 0, BytesRead)
                                                If AllSize > 1048576 Then
                                                    SizeAcc += BytesRead
                                                    RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.progress, PercentOf(SizeAcc, AllSize), 0, 0, "", "", "", "", 0, 0)
                                                End If
                                            Else
                                                Exit While
                                            End If
                                            EventDo()
                                        End While
                                        sw.Flush()
                                        sw.Close()
                                        sw.Dispose()
                                        System.IO.File.SetLastWriteTime(Target, ENT.ModTime)
                                        BufferLen = ArchHelper.OPT.BufferSize
                                    End If
                                    If ScanResponse = ScanFilesResponse.Aborted Or NewName > "" Then
                                        Exit For
                                    End If
                                End If

                            End If
                            Exit For
                        End If
                    Next
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                    ENT = F1.GetNextEntry
                End While
            End Using

        Catch ex As Exception
            MErrors = True
            RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.Message_error, 172, ex.Message, 0, "", "", "", "", "", 0)
        Finally
            ' closeprogress is raised only above 1 MiB, the same test that opened the display for
            ' each file.
            If AllSize > 1048576 Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.toplabel, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
            If MErrors = False Then RaiseMyEvent(Messkeys.errorstatus, ConnectionTypes.statuslabel, 84, TarFilePath, 0, " - Extracted " & CStr(ExtractedCount) & " of " & CStr(FilesNeedToBeDeCompressed), "", "", "", 0, 0)
        End Try
        Return MErrors = False
    End Function
    ''' <summary>
    ''' Tells whether TargetPath resolves to BaseFolder itself or to something below it, ignoring
    ''' case. An empty BaseFolder means the current directory. Example: with base "D:\out",
    ''' "D:\out\..\x.txt" resolves to "D:\x.txt" and fails. "D:\output\a" also fails, because the
    ''' test requires "D:\out\" as a prefix and not just "D:\out".
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal BaseFolder As String, ByVal TargetPath As String) As Boolean
        Dim Root As String = Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim Full As String = Path.GetFullPath(TargetPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return Full.Equals(Root, StringComparison.OrdinalIgnoreCase) OrElse Full.StartsWith(Root & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Decides what happens to an existing file at destpath before extraction, and can change
    ''' destpath through ByRef. A missing file gives Succes True at once. An existing file needs an
    ''' answer when OverwiteDE is off, and also when it is hidden, system or read-only, which uses
    ''' question 17 instead of 86. Proceed becomes False only after Cancel.
    ''' </summary>
    Private Function SeeIfTargetCanBeOverwritten(ByRef destpath As String, ByVal FileSInfoSupplied As Boolean) As Helper.ActionResults
        ' On Error Resume Next lets a failed lookup or delete pass, and the result is returned
        ' with the flags set so far.
        On Error Resume Next
        SeeIfTargetCanBeOverwritten = New Helper.ActionResults
        SeeIfTargetCanBeOverwritten.Proceed = True
        If My.Computer.FileSystem.FileExists(destpath) Then
            Dim AskUser As Boolean
            Dim QuestionKey As Short
            Files.Info.OneFileInfo(destpath, -1)
            AskUser = Not ArchHelper.OPT.OverwiteDE
            QuestionKey = 86
            If (Files.Info.FII.Attributes And FileAttributes.Hidden) <> 0 Or (Files.Info.FII.Attributes And FileAttributes.System) <> 0 Or (Files.Info.FII.Attributes And FileAttributes.ReadOnly) <> 0 Then
                AskUser = True
                QuestionKey = 17
            End If
            If AskUser Then
                ' A remembered answer is reused without asking. IncrementNameR and AsForPreviousR
                ' send the existing file to the recycle bin so it can be overwritten. NoR and
                ' NoForPreviousR switch destpath to a name from IncFileName. IncrementNameR and
                ' NoR stay remembered for later files, while the two ForPrevious answers are
                ' cleared after this file.
                Select Case MyMessSetup.Response
                    Case MessageResponsesEnum.NULL
                        MyMes(Messkeys.Message_question, QuestionKey, destpath, 87, 3, MyMsgIcons.None, MyMessageButtonsType.Standard, 0, False)
                        Select Case MyMessSetup.Response
                            Case MessageResponsesEnum.IncrementNameR
                                FileIO.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                                SeeIfTargetCanBeOverwritten.Succes = True
                            Case MessageResponsesEnum.AsForPreviousR
                                FileIO.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                                MyMessSetup.Response = MessageResponsesEnum.NULL
                                SeeIfTargetCanBeOverwritten.Succes = True
                            Case MessageResponsesEnum.NoForPreviousR
                                destpath = Files.MiscFileRoutines.IncFileName(destpath)
                                MyMessSetup.Response = MessageResponsesEnum.NULL
                                SeeIfTargetCanBeOverwritten.Succes = True
                            Case MessageResponsesEnum.NoR
                                destpath = Files.MiscFileRoutines.IncFileName(destpath)
                                SeeIfTargetCanBeOverwritten.Succes = True
                            Case MessageResponsesEnum.Cancel
                                RaiseMyEvent(Messkeys.Message_error, ConnectionTypes.Message_info, 37, 0, 0, "", "", "", "", 0, 0)
                                SeeIfTargetCanBeOverwritten.Proceed = False
                        End Select
                    Case MessageResponsesEnum.AsForPreviousR, MessageResponsesEnum.IncrementNameR
                        FileIO.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                        SeeIfTargetCanBeOverwritten.Succes = True
                    Case MessageResponsesEnum.NoForPreviousR, MessageResponsesEnum.NoR
                        destpath = Files.MiscFileRoutines.IncFileName(destpath)
                        SeeIfTargetCanBeOverwritten.Succes = True
                End Select
            End If
        Else
            SeeIfTargetCanBeOverwritten.Succes = True
        End If
    End Function

    ''' <summary>
    ''' Holds the bytes of one file or entry for ZipFile.Add, which reads its data through
    ''' IStaticDataSource.GetSource. Each call returns a new MemoryStream over the same array,
    ''' positioned at its start.
    ''' </summary>
    Friend Class MemoryDataSource
        Implements IStaticDataSource

        Public StreamData As Byte()

        Public Function GetSource() As Stream Implements IStaticDataSource.GetSource
            Dim DataStream As New MemoryStream(StreamData)
            DataStream.Position = 0
            Return DataStream
        End Function

        Public Sub New(ByVal Strdata As Byte())
            StreamData = Strdata
        End Sub
    End Class
End Class
End Namespace
