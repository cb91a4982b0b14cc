Imports System.Windows.Forms
Imports GaltaRel.Helper

Public Class FileTests
    ''' <summary>
    ''' Seen holds "ID:SIData1" for every Connection message. AbortOn, when set, is the message that
    ''' makes the handler abort the job.
    ''' </summary>
    Private Seen As New List(Of String), AbortOn As String

    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Seen.Add(ID.ToString & ":" & CStr(SIData1))
        ' The user aborts when the job reports AbortOn.
        If Seen.Last = AbortOn Then Helper.ScanResponse = ScanFilesResponse.Aborted
    End Sub

    ''' <summary>Runs Job as a host would, listening to Helper.Connection; a modal window it opens gets Text typed in and Button pressed. Returns the windows answered.</summary>
    Private Function Run(ByVal Job As Action, Optional ByVal Button As String = "OK", Optional ByVal Text As String = Nothing) As Integer
        ' A host clears an abort left by an earlier job before it starts the next.
        Helper.ScanResponse = ScanFilesResponse.Accepted
        ' Helper.Connection is reached through the type, so the handler is attached only while Job
        ' runs, and the Finally block removes it even if Job throws.
        AddHandler Helper.Connection, AddressOf OnConnection
        ' A answers every modal window opened while Job runs, and A.Count is read after Job
        ' finishes.
        Using A As New Answering(Button, Text)
            Try
                Job()
            Finally
                RemoveHandler Helper.Connection, AddressOf OnConnection
            End Try
            Return A.Count
        End Using
    End Function

    Private Shared Function Bytes(ByVal N As Integer) As Byte()
        Dim B(N - 1) As Byte
        ' Seeding Random with N makes equal lengths give equal contents, so every run of a test
        ' writes the same bytes.
        Call New Random(N).NextBytes(B)
        Return B
    End Function

    ' ---- The routines at work ----

    <Fact>
    Public Sub SplitThenJoinGivesTheFileBack()
        Using T As New TempFolder
            Dim Src As String = T.File("data.bin"), A As New Files.Action
            IO.File.WriteAllBytes(Src, Bytes(5000))
            ' 5000 bytes split at 2048 give parts of 2048, 2048 and 904 bytes, named data.bin.001
            ' to .003.
            Run(Sub() A.SplitFile(Src, 2048, T.Path))
            ' JoinFiles takes its parts, in order, from the rows of JustFilesTable. The table is
            ' shared, so it is cleared before it is filled and again afterwards.
            JustFilesTable.Clear()
            For Each P As String In {"data.bin.001", "data.bin.002", "data.bin.003"}
                Dim R As HelperTables.JustFilesRow = CType(JustFilesTable.NewRow, HelperTables.JustFilesRow)
                R.Location = P : JustFilesTable.Rows.Add(R)
            Next
            Run(Sub() A.JoinFiles("joined.bin", T.Path))
            JustFilesTable.Clear()
            Assert.Equal(IO.File.ReadAllBytes(Src), IO.File.ReadAllBytes(T.File("joined.bin")))
            Assert.Contains("Completed:133", Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ShredOverwritesAndRemovesTheFile()
        Using T As New TempFolder
            Dim F As String = T.File("secret.txt", New String("s"c, 3000)), Twin As String = T.File("twin")
            ' The hard link shares the file's data, so it can show what Shred wrote over the
            ' content before removing the name.
            Process.Start("ln", """" & F & """ """ & Twin & """").WaitForExit()
            Dim Ok As Boolean
            Run(Sub() Ok = New Files.Action().Shred(F, False, False))
            Assert.True(Ok)
            Assert.False(IO.File.Exists(F))
            ' Length 3000 and changed text mean the data was overwritten in place, not just
            ' unlinked.
            Assert.Equal(3000, New IO.FileInfo(Twin).Length)
            Assert.NotEqual(New String("s"c, 3000), IO.File.ReadAllText(Twin))
        End Using
    End Sub

    <Fact>
    Public Sub BinaryReadWriteCopiesTheFile()
        Using T As New TempFolder
            Dim Src As String = T.File("a.bin"), Dst As String = T.File("sub/b.bin")
            ' The length is one byte past 1048576 plus ten, so it is not a multiple of 1048576.
            IO.File.WriteAllBytes(Src, Bytes(1048577 + 10))
            ' BinaryReadWrite is called outside Run here, so an abort left by an earlier test is
            ' cleared by hand.
            Helper.ScanResponse = ScanFilesResponse.Accepted
            Assert.True(Files.Action.BinaryReadWrite(Src, Dst, False, False, False))
            Assert.Equal(IO.File.ReadAllBytes(Src), IO.File.ReadAllBytes(Dst))
        End Using
    End Sub

    <Theory>
    <InlineData("new.txt", 0)>
    <InlineData("new.zip", 22)>
    Public Sub CreateNewFileTakesTheNameFromTheDialog(ByVal Name As String, ByVal Length As Integer)
        Using T As New TempFolder
            ' The dialog's text box supplies the file name. Exactly one window is expected.
            Assert.Equal(1, Run(Sub() Files.Action.CreateNewFile(T.Path), "OK", Name))
            Assert.Equal(Length, New IO.FileInfo(T.File(Name)).Length)
            Assert.Contains("Completed:152", Seen)
            ' A .txt is created empty, while a .zip is created with 22 bytes that start with these
            ' four.
            If Length > 0 Then Assert.Equal({80, 75, 5, 6}, IO.File.ReadAllBytes(T.File(Name)).Take(4).Select(Function(B) CInt(B)))
        End Using
    End Sub

    <Fact>
    Public Sub SearchTextInFileFindsAWordInAnyCase()
        Using T As New TempFolder
            Dim F As String = T.File("t.txt", "first line" & vbLf & "Second WORD here")
            ' "word" matches "WORD" on the second line, so the search ignores case and looks past
            ' the first line.
            Assert.True(Files.Action.SearchTextInFile(F, "word"))
            Assert.False(Files.Action.SearchTextInFile(F, "absent"))
        End Using
    End Sub

    <Fact>
    Public Sub KillFilesDeletesAReadOnlyFile()
        Using T As New TempFolder
            Dim F As String = T.File("ro.txt", "x")
            IO.File.SetAttributes(F, IO.FileAttributes.ReadOnly)
            ' With True, the read-only attribute does not stop the deletion.
            Files.Action.KillFiles(F, True)
            Assert.False(IO.File.Exists(F))
        End Using
    End Sub

    <Fact>
    Public Sub ShortcutIsCreatedEditedAndRead()
        Using T As New TempFolder
            Dim Target As String = T.File("t.txt", "x"), Lnk As String = T.File("links/t.lnk"), A As New Files.Action
            ' The arguments are description, target, link path, icon file, arguments, hotkey and
            ' icon index. The "links" folder is part of the link path.
            Assert.True(A.CreateShortCut("Mine", Target, Lnk, "ico.dll", "-a", "Ctrl+K", 3))
            ' IfLink also fills Files.Info.FII, whose IconLocation joins the icon file and index
            ' as "ico.dll, 3".
            Assert.Equal(Target, Files.Info.IfLink(Lnk))
            Assert.Equal("ico.dll, 3", Files.Info.FII.IconLocation)
            Assert.True(Files.Info.FII.Exists)
            ' Empty description and arguments keep the old values, as the check below shows with
            ' "Mine" and "-a".
            Assert.True(A.EditShortCut(Lnk, "", Target, "new.dll", "", 5))
            ' FII is cleared so the values below can only come from a fresh GetLinkInfo.
            Files.Info.FII = Nothing
            Call New Files.Info().GetLinkInfo(Lnk)
            ' AttributesDesc carries the shortcut's arguments.
            Assert.Equal({"new.dll, 5", "Mine", Target, "-a", "Ctrl+K"}, {Files.Info.FII.IconLocation, Files.Info.FII.Description, Files.Info.FII.Path, Files.Info.FII.AttributesDesc, Files.Info.FII.Hotkey})
            Assert.True(A.EditShortCut(Lnk))
        End Using
    End Sub

    <Fact>
    Public Sub CompareFilesContentsTellsEqualFromDifferent()
        Using T As New TempFolder
            Dim A As String = T.File("a", "abcd"), B As String = T.File("b", "abcd"), C As String = T.File("c", "abce")
            Assert.True(Files.Info.CompareFilesContents(A, B, True))
            Assert.False(Files.Info.CompareFilesContents(A, C, True))
            ' a and c both hold 4 bytes and differ only in the last one, yet they count as equal
            ' when the flag is False.
            Assert.True(Files.Info.CompareFilesContents(A, C, False))
            ' Another program reading B does not stop the comparison.
            Using IO.File.Open(B, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Assert.True(Files.Info.CompareFilesContents(A, B, True))
            End Using
            ' C was never opened, so IsOpen reports False for it.
            Assert.False(Files.Info.IsOpen(C))
        End Using
    End Sub

    <Fact>
    Public Sub PathTestsJudgePaths()
        Using T As New TempFolder
            Dim Zip As String = T.File("a.zip", "PK")
            Assert.True(Files.Info.IfArchiveTypeFolder("x\Y.GZIP"))
            Assert.True(Files.Info.IfWebPath("http://host/a"))
            Assert.True(Files.Info.IfWebPath("https://host/a"))
            Assert.True(Files.Info.IfContainsWebPath("see www.host.org"))
            ' Only the lock with FileShare.None below makes IsOpen report True.
            Assert.False(Files.Info.IsOpen(Zip))
            Using IO.File.Open(Zip, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                Assert.True(Files.Info.IsOpen(Zip))
            End Using
            Dim S As Files.Info.ArchPathStatus = Files.Info.IsFileFromArchive(Zip & "\dir\f.txt")
            ' The path is split at the archive file: MainPath is the zip itself and BasePath is
            ' the part inside it.
            Assert.Equal({Zip, "dir\f.txt"}, {S.MainPath, S.BasePath})
            Assert.True(S.IsFromWithinArchive)
            Assert.True(Files.Info.ValidatePath(T.Path))
            Dim Valid As Boolean = True
            ' A null character makes the path invalid. The routine opens one window and returns
            ' False.
            Assert.Equal(1, Run(Sub() Valid = Files.Info.ValidatePath(T.Path & vbNullChar)))
            Assert.False(Valid)
        End Using
    End Sub

    <Fact>
    Public Sub SizesAndLookupsOverTheSelection()
        Using T As New TempFolder
            Dim A As String = T.File("a", "12345"), B As String = T.File("b", "123")
            Files.Search.FeedFilesToCollectionFromArray({A, B})
            ' The sizes are 5 and 3. With 0 as the limit, nothing stops the sum early, so it gives
            ' 8.
            Assert.Equal(8L, Files.Info.CollectionFileSizes(0))
            ' The upper-cased path still matches, so the lookup ignores case.
            Assert.True(Files.Info.CollectionFilesContains(B.ToUpper))
            cFilesCol.Clear()
            cFilesCol.Add(New ShellFileInfo With {.Path = A})
            cFilesCol.Add(New ShellFileInfo With {.Path = B})
            Assert.Equal(8L, Files.Info.CollectionFileSizes_Shell(0))
            ' cFilesCol is shared, so it is cleared before the temporary files go away.
            cFilesCol.Clear()
        End Using
    End Sub

    <Fact>
    Public Sub LogIsCreatedAndWritten()
        Using T As New TempFolder
            Dim Was As String = SoftPath
            ' The log goes under SoftPath/Log. SoftPath is shared, so the Finally block restores
            ' it for later tests.
            SoftPath = T.Path
            Try
                Files.MiscFileRoutines.CreateLog("job", "Header")
                Files.MiscFileRoutines.Logs("job", "h", "one", "two", "three")
                Dim L As String() = IO.File.ReadAllLines(T.File("Log/job.txt"))
                Assert.EndsWith("HEADER", L(0))
                ' The header line ends in capitals and is followed by 90 dashes. Each field is
                ' joined to the next by three spaces.
                Assert.Equal({StrDup(90, "-"), "h   one   two   three"}, L.Skip(1))
            Finally
                SoftPath = Was
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SortAryOrdersTheSharedCollections()
        cFilesCol.Clear()
        For Each P As String In {"c.txt", "A.txt", "b.txt"}
            cFilesCol.Add(P)
        Next
        Call New FileSearchers().SortAry(0)
        ' The sort ignores case: "A.txt" comes before "b.txt" although its capital would sort
        ' first by code.
        Assert.Equal({"A.txt", "b.txt", "c.txt"}, cFilesCol.Cast(Of String))
        cFilesCol.Clear()
    End Sub

    <Fact>
    Public Sub SearchNextPrevWalksAFolder()
        Using T As New TempFolder
            Dim A As String = T.File("a.txt", ""), B As String = T.File("b.txt", ""), C As String = T.File("c.txt", ""), Fs As New FileSearchers
            ' Neighbours are taken in name order, so b.txt comes after a.txt and before c.txt.
            Assert.Equal(B, Fs.SearchNextPrev(A, FileSearchers.Directions.p_next, SortOrder.Ascending, True, False))
            Assert.Equal(B, Fs.SearchNextPrev(C, FileSearchers.Directions.p_previous, SortOrder.Ascending, True, False))
            ' With descending order, the first file is c.txt.
            Assert.Equal(C, Fs.SearchNextPrev(A, FileSearchers.Directions.p_first, SortOrder.Descending, True, False))
            Assert.Contains(Fs.SearchNextPrev(A, FileSearchers.Directions.p_shuffle, SortOrder.Ascending, True, False), {A, B, C})
        End Using
    End Sub

    <Fact>
    Public Sub GetExtensionsReadsTheRegistry()
        ' A random extension cannot clash with one already in the registry.
        Dim Ext As String = ".gt" & Guid.NewGuid.ToString("N").Substring(0, 8), Cls As String = "GaltaRel.Test" & Ext
        Dim Root As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
        Try
            Root.CreateSubKey(Ext).SetValue("", Cls)
            Root.CreateSubKey(Cls).SetValue("", "Test file")
            ' The class key's default value becomes the extension's Description.
            Dim Found = New Files.Info().GetExtensions.Where(Function(E) E.Name = Ext)
            Assert.Equal("Test file", Found.Single.Description)
        Finally
            ' Passing False lets the cleanup go on quietly when a key was never created.
            Root.DeleteSubKeyTree(Ext, False)
            Root.DeleteSubKeyTree(Cls, False)
        End Try
    End Sub

    ' ---- Rules the routines rest on ----

    <Theory>
    <InlineData(4096, 1024, "1024 1024 1024 1024")>
    <InlineData(3145728, 1572864, "1572864 1572864")>
    <InlineData(2621440, 1572864, "1572864 1048576")>
    <InlineData(2000, 2000, "")>
    <InlineData(2000, 1000 - 1, "")>
    <InlineData(3145728, 1572864, "1048576", "Instatus:36")>
    Public Sub SplitPartsHaveTheGivenSize(ByVal Length As Integer, ByVal SegSize As Long, ByVal Sizes As String, Optional ByVal Abort As String = Nothing)
        Using T As New TempFolder
            Dim Src As String = T.File("d.bin")
            IO.File.WriteAllBytes(Src, Bytes(Length))
            AbortOn = Abort
            ' For example, 2621440 bytes at 1572864 give a first part of 1572864 and a second of
            ' 1048576. When the segment size is not below the length, or is 999, no parts are
            ' made. Aborting on "Instatus:36" leaves only one part, of 1048576 bytes.
            Run(Sub() Call New Files.Action().SplitFile(Src, SegSize, T.Path))
            ' An abort from AbortOn would otherwise carry into the next job.
            Helper.ScanResponse = ScanFilesResponse.Accepted
            Assert.Equal(Sizes, String.Join(" ", IO.Directory.GetFiles(T.Path, "d.bin.0*").OrderBy(Function(F) F).Select(Function(F) New IO.FileInfo(F).Length)))
            ' An empty result goes together with a Warning message.
            If Sizes = "" Then Assert.Contains("Warning:34", Seen)
        End Using
    End Sub

    <Theory>
    <InlineData("r.txt", "", "r.txt")>
    <InlineData("r.txt", "r.txt", "r 2.txt")>
    <InlineData("r.txt", "r.txt|r 2.txt", "r 3.txt")>
    <InlineData("New", "New/", "New (2)")>
    <InlineData("New", "New/|New (2)/", "New (3)")>
    Public Sub IncrementedNameIsTheFirstFreeOne(ByVal Name As String, ByVal Existing As String, ByVal Expected As String)
        Using T As New TempFolder
            For Each E As String In Existing.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                ' A trailing "/" marks an existing folder rather than a file.
                If E.EndsWith("/") Then IO.Directory.CreateDirectory(T.File(E)) Else T.File(E, "")
            Next
            ' Files get " 2", " 3" and so on before the extension, while folders get " (2)", "
            ' (3)" and so on. In each case the first free name is taken, so with r.txt and r 2.txt
            ' present the result is r 3.txt.
            Dim Result As String = If(Name.Contains("."), Files.MiscFileRoutines.IncFileName(T.File(Name)), Files.MiscFileRoutines.IncDirName(T.File(Name)))
            Assert.Equal(T.File(Expected), Result)
        End Using
    End Sub

    <Theory>
    <InlineData("a/b/c.txt", True, "|a/b/|c.txt")>
    <InlineData("a/b/c.txt", False, "|a|b||c.txt")>
    <InlineData("c.txt", True, "||c.txt")>
    <InlineData("c.txt", False, "|c.txt")>
    Public Sub ParsePathSplitsRootFoldersAndName(ByVal P As String, ByVal ThreeWay As Boolean, ByVal Parts As String)
        ' With ThreeWay, the parts are root, folders and name ("", "a/b/", "c.txt"). Without it,
        ' each folder is a separate part and an empty part comes before the name.
        Assert.Equal(Parts, String.Join("|", Files.MiscFileRoutines.ParsePath(P, ThreeWay).Cast(Of String)))
    End Sub

    <Theory>
    <InlineData("a", "a\", "a/", "a")>
    <InlineData("a\", "a\", "a\/", "a")>
    <InlineData("a/", "a/\", "a/", "a")>
    Public Sub SlashesAreAddedAndRemovedOnce(ByVal P As String, ByVal Slash As String, ByVal Web As String, ByVal Removed As String)
        ' AddSlash treats only a backslash as already present, so "a/" becomes "a/\". AddSlashWeb
        ' treats only "/" that way, so "a\" becomes "a\/". RemoveSlash strips either one.
        Assert.Equal({Slash, Web, Removed}, {Files.MiscFileRoutines.AddSlash(P), Files.MiscFileRoutines.AddSlashWeb(P), Files.MiscFileRoutines.RemoveSlash(P)})
    End Sub

    <Theory>
    <InlineData("WINDOWS/system32", "No", True)>
    <InlineData("Windows", "Yes", False)>
    <InlineData("Docs", "No", False)>
    Public Sub NoWinFoldAsksOnlyInsideTheWindowsFolder(ByVal Folder As String, ByVal Button As String, ByVal Refused As Boolean)
        Using T As New TempFolder
            ' windir is pointed into the temp folder, so the check runs against a folder the test
            ' controls.
            Environment.SetEnvironmentVariable("windir", T.File("windows"))
            Try
                Dim P As String = T.File(Folder), Result As Boolean
                ' "WINDOWS/system32" differs in case from windir yet still asks, and answering
                ' "No" refuses it. Answering "Yes" for windir itself allows it. Docs, outside
                ' windir, opens no window.
                Assert.Equal(If(Folder = "Docs", 0, 1), Run(Sub() Result = Files.Info.NoWinFold(P), Button))
                Assert.Equal(Refused, Result)
            Finally
                Environment.SetEnvironmentVariable("windir", Nothing)
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(IO.FileAttributes.System Or IO.FileAttributes.Hidden, "No", True, 1)>
    <InlineData(IO.FileAttributes.System, "Yes", False, 1)>
    <InlineData(IO.FileAttributes.Hidden, "No", False, 0)>
    Public Sub NoSystemFileAsksOnlyForSystemItems(ByVal Attr As IO.FileAttributes, ByVal Button As String, ByVal Refused As Boolean, ByVal Asked As Integer)
        Dim Result As Boolean
        ' Only the System attribute makes it ask. Hidden alone opens no window and is allowed.
        Assert.Equal(Asked, Run(Sub() Result = Files.Info.NoSystemFile(Attr), Button))
        Assert.Equal(Refused, Result)
    End Sub

    <Fact>
    Public Sub DriveChecksLeaveAFolderBelowTheRoot()
        Using T As New TempFolder
            Dim Result As Boolean = True
            ' A folder below the root raises no window in any of the three checks, and all three
            ' allow it.
            Assert.Equal(0, Run(Sub() Result = Files.Info.NoEntireDrive(T.Path) Or Files.Info.NoEntireSystem(T.Path) Or Files.Info.NoSystemFile(T.Path)))
            Assert.False(Result)
        End Using
    End Sub

    <Theory>
    <InlineData(4, 5)>
    <InlineData(6, 8)>
    Public Sub CollectionFileSizesStopsOnceEnough(ByVal Enough As Long, ByVal Total As Long)
        Using T As New TempFolder
            Files.Search.FeedFilesToCollectionFromArray({T.File("a", "12345"), T.File("missing"), T.File("b", "123")})
            ' The sizes are 5, none for the missing file, and 3. A limit of 4 stops after the
            ' first file, at 5. A limit of 6 needs both files, giving 8, and the missing file adds
            ' nothing.
            Assert.Equal(Total, Files.Info.CollectionFileSizes(Enough))
            cFilesCol.Clear()
        End Using
    End Sub

    <Fact>
    Public Sub SortCollectionOrdersByANamedPropertyWithKeys()
        Dim C As New Collection From {"bb", "a", "ccc"}
        ' False sorts by Length from longest to shortest. "ToUpper" builds each item's key, so
        ' "ccc" can be fetched as "CCC".
        Call New FileSearchers().SortCollection(C, "Length", False, "ToUpper")
        Assert.Equal({"ccc", "bb", "a"}, C.Cast(Of String))
        Assert.Equal("ccc", C("CCC"))
    End Sub

    <Theory>
    <InlineData("a", FileSearchers.Directions.p_previous, True, "")>
    <InlineData("c", FileSearchers.Directions.p_next, True, "")>
    <InlineData("x", FileSearchers.Directions.p_next, True, "a")>
    <InlineData("a", FileSearchers.Directions.p_current, True, "")>
    <InlineData("a/", FileSearchers.Directions.p_next, False, "b/")>
    Public Sub SearchNextPrevStopsAtTheEnds(ByVal From As String, ByVal Direction As FileSearchers.Directions, ByVal FilesOnly As Boolean, ByVal Expected As String)
        Using T As New TempFolder
            For Each N As String In {"a", "b", "c"}
                If FilesOnly Then T.File(N, "") Else IO.Directory.CreateDirectory(T.File(N))
            Next
            Dim Found As String = New FileSearchers().SearchNextPrev(T.File(From.TrimEnd("/"c)), Direction, SortOrder.Ascending, FilesOnly, False)
            ' Moving past either end, or asking for p_current, yields "". A name that is not in
            ' the folder starts from the first entry. With FilesOnly False, folders are walked the
            ' same way.
            Assert.Equal(If(Expected = "", "", T.File(Expected.TrimEnd("/"c))), Found)
        End Using
    End Sub
End Class
