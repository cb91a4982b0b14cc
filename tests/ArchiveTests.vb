Imports System.Linq
Imports ICSharpCode.SharpZipLib.Zip
Imports GaltaRel.Archive
Imports PRIBENIXCommon.SoftFunctions

''' <summary>
''' The archive jobs of Archive/*.vb as a host runs them: a selection in Helper.cFilesCol, events
''' through Helper.Connection (a password request answered with Archives.CurrentPassword).
''' </summary>
Public Class ArchiveTests
    ''' <summary>
    ''' Each Connection event is recorded as "ID:PlainText:SIData1", so a test can assert that a
    ''' request was made; the password test looks for "toplabel:passarch:0".
    ''' </summary>
    Private Seen As New List(Of String)
    Private Const Pass As String = "secret"
    ''' <summary>The user aborts once the progress bar reaches this percent.</summary>
    Private AbortAt As Integer = 101

    ''' <summary>
    ''' Handles every event a job raises while Run has it attached: it records the event, answers
    ''' the password request by setting Archives.CurrentPassword, and aborts the job when a progress
    ''' percent reaches AbortAt, which with the default of 101 never happens.
    ''' </summary>
    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Seen.Add(ID.ToString & ":" & PlainText & ":" & CStr(SIData1))
        If PlainText = "passarch" Then Archives.CurrentPassword = Pass
        ' The progress percent arrives in SIData1; setting the shared ScanResponse to Aborted is
        ' how the job learns the user stopped it.
        If ID = PRIBENIXCommon.Helper.ConnectionTypes.progress AndAlso CInt(SIData1) >= AbortAt Then Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
    End Sub

    ''' <summary>Runs a job as a host does; Answer, when given, is the button pressed on any question.</summary>
    Private Function Run(Of T)(ByVal Job As Func(Of T), Optional ByVal Answer As String = "Cancel") As T
        ' Helper.Connection is a shared event, so the handler is attached only for this job and
        ' removed in the Finally; a job that throws would otherwise leave it attached and feed
        ' events of later tests into this instance.
        AddHandler Helper.Connection, AddressOf OnConnection
        ' Answer covers the questions asked while the job runs; the inner Finally removes the
        ' handler before the Using ends.
        Using New Answering(Answer)
            Try
                Return Job()
            Finally
                RemoveHandler Helper.Connection, AddressOf OnConnection
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Program settings. Reg reads Software\(Application.ProductName), which under the test runner
    ''' (no entry assembly) is the product of the calling assembly, PRIBENIXCommon.
    ''' </summary>
    Private Shared Sub Setting(ByVal Section As String, ByVal Name As String, ByVal Value As Object)
        ' Section starts with a backslash and is appended to the Archiver key, for example
        ' "\ZIP\ZIPPassword" gives Software\PRIBENIXCommon\Archiver\ZIP\ZIPPassword; CreateSubKey
        ' makes any missing key on the way.
        Using K = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\PRIBENIXCommon\Archiver" & Section)
            K.SetValue(Name, Value)
        End Using
    End Sub

    Private Shared Sub ClearSettings()
        ' With False a missing tree is no error, so this can run in every Finally whether or not a
        ' setting was written, and later tests read the defaults again.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\PRIBENIXCommon\Archiver", False)
    End Sub

    ''' <summary>
    ''' Fills the shared selection that the archive jobs read: strings stand for entry paths inside
    ''' an archive, FileInfo and DirectoryInfo items for files on disk.
    ''' </summary>
    Private Shared Sub [Select](ByVal ParamArray Items() As Object)
        ' Cleared first so that the selection of an earlier job or test does not carry into this
        ' one.
        Helper.cFilesCol.Clear()
        For Each P As Object In Items
            If TypeOf P Is String Then Helper.cFilesCol.Add(P) : Continue For
            ' Disk items become ShellFileInfo with the full path, the folder flag, and the
            ' FileSystemInfo itself in Data2.
            Dim S As New Helper.ShellFileInfo With {.Path = CType(P, FileSystemInfo).FullName, .IsFolder = TypeOf P Is DirectoryInfo, .Data2 = P}
            Helper.cFilesCol.Add(S)
        Next
    End Sub

    ''' <summary>Makes src/a.txt and src/docs/sub/b.txt and archives both files, relative to src.</summary>
    Private Function Pack(ByVal T As TempFolder, ByVal Kind As ArchHelper.ArchType, Optional ByVal Answer As String = "Cancel") As String
        ' With a content argument T.File writes the file, creating its folders; without one it
        ' only gives the full path.
        T.File("src/a.txt", "alpha")
        T.File("src/docs/sub/b.txt", "beta")
        [Select](New FileInfo(T.File("src/a.txt")), New FileInfo(T.File("src/docs/sub/b.txt")))
        ' src is the base folder, so the entries are named a.txt and docs/sub/b.txt; the archive
        ' named "pack" goes into the temp folder and its path comes back in ReturnString.
        Dim R As Helper.ActionResults = Run(Function() Archives.CompressToArchive(T.File("src"), T.Path, Kind, "pack"), Answer)
        Assert.True(R.Succes)
        Return R.ReturnString
    End Function

    ''' <summary>A ZIP written to a stream that cannot seek: its entries carry a data descriptor.</summary>
    Private Shared Function StreamedZip(ByVal T As TempFolder) As String
        ' A stream that reports it cannot seek keeps ZipOutputStream from going back to patch the
        ' local header, so sizes and CRC follow the data in a descriptor and the header itself
        ' holds no size.
        Dim M As New OneWay
        ' IsStreamOwner False leaves M open when the Using finishes the archive, so its bytes are
        ' still there for ToArray.
        Using O As New ZipOutputStream(M) With {.IsStreamOwner = False}
            O.PutNextEntry(New ZipEntry("docs/sub/b.txt"))
            O.Write(Text.Encoding.ASCII.GetBytes("beta"), 0, 4)
        End Using
        File.WriteAllBytes(T.File("streamed.zip"), M.ToArray)
        Return T.File("streamed.zip")
    End Function

    Private Shared Function EmptyZip(ByVal T As TempFolder) As String
        ' A ZipOutputStream closed without entries still writes the end-of-central-directory
        ' record, giving a valid empty ZIP to copy entries into.
        Dim B As String = T.File("other.zip")
        Using Z As New ZipOutputStream(File.Create(B))
        End Using
        Return B
    End Function

    Private Class OneWay : Inherits MemoryStream
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Maps each entry name to its text, with "" for folder entries; the password lets the entries
    ''' of the encrypted test archive be read as well.
    ''' </summary>
    Private Shared Function Entries(ByVal Zip As String) As Dictionary(Of String, String)
        Dim D As New Dictionary(Of String, String)
        Using Z As New ZipFile(Zip) With {.Password = Pass}
            For Each E As ZipEntry In Z
                D(E.Name) = If(E.IsFile, New StreamReader(Z.GetInputStream(E)).ReadToEnd, "")
            Next
        End Using
        Return D
    End Function

    ''' <summary>
    ''' Gives Nothing rather than throwing for a missing file, so a test can assert that nothing was
    ''' written, as with Assert.Null or the renamed file of OverwriteAnswer.
    ''' </summary>
    Private Shared Function Read(ByVal T As TempFolder, ByVal Name As String) As String
        Dim P As String = T.File(Name)
        Return If(File.Exists(P), File.ReadAllText(P), Nothing)
    End Function

    ' Compression and whole extraction: an existing archive is replaced when the user agrees;
    ' each kind comes back whole into a new folder; BZip2 and GZip hold the first file only.
    <Theory>
    <InlineData(ArchHelper.ArchType.ZIP, "out/docs/sub/b.txt")>
    <InlineData(ArchHelper.ArchType.TAR, "out/docs/sub/b.txt")>
    <InlineData(ArchHelper.ArchType.BZIP2, "out/pack")>
    <InlineData(ArchHelper.ArchType.GZIP, "out/pack")>
    Public Sub CompressedSelectionExtractsWhole(ByVal Kind As ArchHelper.ArchType, ByVal Expected As String)
        Using T As New TempFolder
            ' The first Pack creates the archive; the second finds it already there and answers
            ' Yes, so the result shows that an existing archive is replaced.
            Pack(T, Kind)
            Dim A As String = Pack(T, Kind, "Yes")
            Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
            ' ZIP and TAR keep the tree, so a.txt lands in out; BZip2 and GZip hold a single
            ' stream, extracted under the archive name without its extension, out/pack, which
            ' holds the first selected file, alpha.
            Assert.Equal("alpha", Read(T, If(Kind = ArchHelper.ArchType.ZIP Or Kind = ArchHelper.ArchType.TAR, "out/a.txt", Expected)))
            If Expected.EndsWith("b.txt") Then Assert.Equal("beta", Read(T, Expected))
        End Using
    End Sub

    ' Compression and extraction with the ZIP password setting; the extractions ask for it.
    <Fact>
    Public Sub PasswordZipIsEncryptedAndExtractsWithTheAnsweredPassword()
        Using T As New TempFolder
            Dim A As String
            Try
                ' The registry setting turns the ZIP password on; ClearSettings in the Finally
                ' keeps the packs of other tests unencrypted even if this one fails.
                Setting("\ZIP\ZIPPassword", "ZIPUsePass", True)
                Archives.CurrentPassword = Pass
                A = Pack(T, ArchHelper.ArchType.ZIP)
            Finally
                ClearSettings()
            End Try
            Using Z As New ZipFile(A)
                Assert.True(Z.GetEntry("a.txt").IsCrypted)
            End Using
            ' No password is passed here: the job asks with "passarch" and OnConnection answers
            ' with Pass, which the Seen check at the end confirms.
            Run(Function() Archives.DecompressEntireArchive(A, T.File("all")))
            [Select]("docs/sub/b.txt")
            ' BasePath "docs" is cut from docs/sub/b.txt, so the entry lands in T.Path as
            ' sub/b.txt.
            Assert.True(Run(Function() Archives.DecompressSingleFiles(A, T.Path, "docs", False)))
            Assert.Equal({"alpha", "beta", "beta"}, {Read(T, "all/a.txt"), Read(T, "all/docs/sub/b.txt"), Read(T, "sub/b.txt")})
            Dim B As String = EmptyZip(T)
            Assert.True(Run(Function() Archives.DecompressSingleFilesToArchive(A, B, Pass, "", "", "")))
            Assert.Equal("beta", Entries(B)("docs/sub/b.txt"))
            Assert.Contains("toplabel:passarch:0", Seen)
        End Using
    End Sub

    ' Selected entries: the part of the entry path below BasePath is kept; the viewer takes the
    ' file alone.
    <Theory>
    <InlineData(ArchHelper.ArchType.ZIP, False, "sub/b.txt")>
    <InlineData(ArchHelper.ArchType.TAR, False, "sub/b.txt")>
    <InlineData(ArchHelper.ArchType.ZIP, True, "new.txt")>
    Public Sub SelectedEntryExtractsBelowBasePath(ByVal Kind As ArchHelper.ArchType, ByVal Viewer As Boolean, ByVal Expected As String)
        Using T As New TempFolder
            Dim A As String = Pack(T, Kind)
            [Select]("docs/sub/b.txt")
            ' With Viewer False the part below "docs" is kept, giving out/sub/b.txt; with Viewer
            ' True the entry is written under the given name new.txt directly in out.
            Assert.True(Run(Function() Archives.DecompressSingleFiles(A, T.File("out"), "docs", Viewer, If(Viewer, "new.txt", ""))))
            Assert.Equal("beta", Read(T, "out/" & Expected))
        End Using
    End Sub

    ' A new folder entry inside an existing ZIP.
    <Fact>
    Public Sub FolderIsCreatedInsideZip()
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.ZIP)
            ' The folder "new" is made under "docs"; ZIP names folder entries with a trailing
            ' slash, hence "docs/new/".
            Assert.True(Run(Function() Archives.CreateFolderArchive(A, "", "docs", "new")))
            Assert.True(Entries(A).ContainsKey("docs/new/"))
        End Using
    End Sub

    ' Selected entries are deleted from a ZIP.
    <Fact>
    Public Sub SelectedEntriesAreDeletedFromZip()
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.ZIP)
            [Select]("a.txt")
            Dim R As Helper.ActionResults = Run(Function() Archives.DeleteSingleFilesFromArchive(A, ""))
            ' InitCount counts the two entries before the deletion, OutCount the one that is left.
            Assert.Equal({2, 1}, {R.InitCount, R.OutCount})
            Assert.Equal({"docs/sub/b.txt"}, Entries(A).Keys)
        End Using
    End Sub

    ' A selected entry is copied from one ZIP into another.
    <Fact>
    Public Sub SelectedEntryIsCopiedIntoAnotherZip()
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.ZIP)
            Dim B As String = EmptyZip(T)
            [Select]("docs/sub/b.txt")
            ' The part below BasePath "docs" is put under the target folder "in", so
            ' docs/sub/b.txt becomes in/sub/b.txt.
            Assert.True(Run(Function() Archives.DecompressSingleFilesToArchive(A, B, "", "", "docs", "in")))
            Assert.Equal("beta", Entries(B)("in/sub/b.txt"))
        End Using
    End Sub

    ' The ZIP test: a byte of stored data changed makes the CRC fail; a file cut short is no ZIP.
    <Theory>
    <InlineData("", True)>
    <InlineData("byte", False)>
    <InlineData("cut", False)>
    Public Sub ZipTestFindsDamage(ByVal Damage As String, ByVal Sound As Boolean)
        Using T As New TempFolder
            Dim A As String = T.File("t.zip")
            Using Z As New ZipOutputStream(File.Create(A))
                ' Level 0 stores the data uncompressed, so the ten digits appear verbatim in the
                ' file and can be found and damaged.
                Z.SetLevel(0)
                Z.PutNextEntry(New ZipEntry("x.txt"))
                Z.Write(Text.Encoding.ASCII.GetBytes("0123456789"), 0, 10)
            End Using
            Dim Bytes() As Byte = File.ReadAllBytes(A)
            ' ASCII decoding turns each byte into one character, bytes above 127 into "?", so the
            ' string index of "0123" is also its byte index; the data byte there becomes "A" (65)
            ' and the stored CRC no longer matches.
            If Damage = "byte" Then Bytes(Text.Encoding.ASCII.GetString(Bytes).IndexOf("0123")) = 65 : File.WriteAllBytes(A, Bytes)
            ' Keeping only the first 40 bytes drops the central directory at the end of the file,
            ' so nothing is left to read as a ZIP.
            If Damage = "cut" Then File.WriteAllBytes(A, Bytes.Take(40).ToArray)
            Assert.Equal(Sound, Run(Function() New Executors().TestZipArchive(A)))
        End Using
    End Sub

    ' An archive folder selects everything below it, on the rows a listing leaves (listing itself
    ' needs shell32, absent here).
    <Fact>
    Public Sub ArchiveFolderSelectsEverythingBelowIt()
        Dim L As New ArchiveLister
        ' Rows turns paths into list items as a listing leaves them, each tagged with a
        ' ShellFileInfo that is a folder when its path ends with "/".
        Dim Rows = Function(Paths() As String) Paths.Select(Function(P) New Windows.Forms.ListViewItem(P) With {.Tag = New Helper.ShellFileInfo With {.Path = P, .IsFolder = P.EndsWith("/")}}).ToArray
        ' The folder and file rows are private fields, set by reflection in place of a listing.
        GetType(ArchiveLister).GetField("FoldersList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(L, Rows({"docs/", "docs/sub/", "other/"}))
        GetType(ArchiveLister).GetField("FilesList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(L, Rows({"docs/sub/b.txt", "other/c.txt", "a.txt"}))
        ' The folder is named in the "\docs" form; the result has docs and all below it, folders
        ' before files, and leaves out other/ and a.txt.
        L.TraverseArchiveFolder("\docs", True)
        Assert.Equal({"docs/", "docs/sub/", "docs/sub/b.txt"}, Helper.cFilesCol.Cast(Of String))
    End Sub

    ' Entries whose size is only in a data descriptor (Size -1) extract and copy.
    <Theory>
    <InlineData("entire", "out/docs/sub/b.txt")>
    <InlineData("single", "out/sub/b.txt")>
    <InlineData("copy", "")>
    Public Sub StreamedEntriesExtract(ByVal Job As String, ByVal Expected As String)
        Using T As New TempFolder
            Dim A As String = StreamedZip(T)
            [Select]("docs/sub/b.txt")
            ' Both the selection and the empty target archive are made for every case, though only
            ' the copy case uses the target.
            Dim B As String = EmptyZip(T)
            Select Case Job
                Case "entire" : Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
                Case "single" : Run(Function() Archives.DecompressSingleFiles(A, T.File("out"), "docs", False))
                Case "copy" : Run(Function() Archives.DecompressSingleFilesToArchive(A, B, "", "", "", ""))
            End Select
            ' The copy case gives no base path or target folder, so the entry keeps its full name
            ' in the other archive.
            Assert.Equal("beta", If(Expected = "", Entries(B)("docs/sub/b.txt"), Read(T, Expected)))
        End Using
    End Sub

    ' The archive type comes from the extension; other files are not extracted.
    <Theory>
    <InlineData("x.jar", "out/b.txt")>
    <InlineData("x.bz2", "out/x")>
    <InlineData("x.txt", Nothing)>
    Public Sub ArchiveTypeFollowsExtension(ByVal Name As String, ByVal Expected As String)
        Using T As New TempFolder
            Dim A As String = T.File(Name)
            Using O As Stream = File.Create(A)
                If Name.EndsWith("bz2") Then
                    ' The .bz2 file is a raw BZip2 stream of "beta"; False leaves O open for its
                    ' Using, and 9 is the block size.
                    ICSharpCode.SharpZipLib.BZip2.BZip2.Compress(New MemoryStream(Text.Encoding.ASCII.GetBytes("beta")), O, False, 9)
                Else
                    Using Z As New ZipOutputStream(O)
                        Z.PutNextEntry(New ZipEntry("b.txt")) : Z.Write(Text.Encoding.ASCII.GetBytes("beta"), 0, 4)
                    End Using
                End If
            End Using
            ' out is made beforehand so GetFiles can count it even when nothing is extracted, as
            ' for x.txt.
            Directory.CreateDirectory(T.File("out"))
            Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
            ' GetFiles counts only the files directly in out: b.txt from the .jar, read as a ZIP,
            ' and x from the .bz2, named without its extension; the .txt, though a ZIP inside,
            ' gives none.
            Assert.Equal(If(Expected Is Nothing, 0, 1), Directory.GetFiles(T.File("out")).Length)
            If Expected IsNot Nothing Then Assert.Equal("beta", Read(T, Expected))
        End Using
    End Sub

    ' Compression filters: a 5-byte and a 2000-byte file against each rule.
    <Theory>
    <InlineData("ext", 5, False)>
    <InlineData("smaller", 5, True)>
    <InlineData("smaller", 2000, False)>
    <InlineData("larger", 5, False)>
    <InlineData("larger", 2000, True)>
    <InlineData("largerKB", 5, False)>
    <InlineData("largerKB", 2000, True)>
    <InlineData("readonly", 5, False)>
    <InlineData("before", 5, False)>
    <InlineData("after", 5, False)>
    Public Sub CompressionFilter(ByVal Rule As String, ByVal Size As Integer, ByVal Kept As Boolean)
        Using T As New TempFolder
            Dim F As New FileInfo(T.File("f.txt", New String("x"c, Size)))
            ' All rule data is set here and every rule is off; each case then turns one on, with
            ' thresholds of 1000 bytes, or 1 KB for largerKB, and dates two days either side of
            ' today.
            ArchHelper.OPT = New ArchHelper.ArchiveOptions With {.SizeSmallerTypeCM = "Bytes", .SizeLargerTypeCM = "Bytes", .BeforeDateTypeCM = "modified", .AfterDateTypeCM = "modified", .ExcludeFilesDataCM = ".log .txt", .ExcludeAttrDataCM = "readonly", .SizeSmallerDataCM = 1000, .SizeLargerDataCM = 1000, .BeforeDateDataCM = Today.AddDays(2), .AfterDateDataCM = Today.AddDays(-2)}
            ' As the data shows, 5 bytes passes only the smaller rule and 2000 bytes only the
            ' larger ones; a .txt file, a read-only file and a file modified today, within both
            ' dates, are each rejected.
            Select Case Rule
                Case "ext" : ArchHelper.OPT.ExcludeFilesUseCM = True
                Case "smaller" : ArchHelper.OPT.SizeSmallerUseCM = True
                Case "larger" : ArchHelper.OPT.SizeLargerUseCM = True
                Case "largerKB" : ArchHelper.OPT.SizeLargerUseCM = True : ArchHelper.OPT.SizeLargerTypeCM = "KB" : ArchHelper.OPT.SizeLargerDataCM = 1
                Case "readonly" : ArchHelper.OPT.ExcludeAttrUseCM = True : F.IsReadOnly = True
                Case "before" : ArchHelper.OPT.BeforeDateUseCM = True
                Case "after" : ArchHelper.OPT.AfterDateUseCM = True
            End Select
            Assert.Equal(Kept, Archives.FilterFilesForCompression(F.FullName, New Helper.ShellFileInfo With {.Path = F.FullName, .Data2 = F}))
            ' Reset so that the temp folder can delete the file; File.Delete fails on a read-only
            ' file.
            F.IsReadOnly = False
        End Using
    End Sub

    ' Decompression filters, for an entry of Size bytes dated today, over an older existing target.
    <Theory>
    <InlineData("overwrite", 5, True)>
    <InlineData("older", 5, False)>
    <InlineData("ext", 5, False)>
    <InlineData("noext", 5, True)>
    <InlineData("hidden", 5, False)>
    <InlineData("smallerKB", 5, True)>
    <InlineData("smallerKB", 2000, False)>
    <InlineData("larger", 5, False)>
    <InlineData("larger", 2000, True)>
    <InlineData("before", 5, False)>
    Public Sub DecompressionFilter(ByVal Rule As String, ByVal Size As Integer, ByVal Kept As Boolean)
        Using T As New TempFolder
            Dim Dest As String = T.File("b.txt", "old")
            ' The existing target is an hour newer than the entry date Now, so for the "older"
            ' rule the entry counts as older and is skipped.
            File.SetLastWriteTime(Dest, Now.AddHours(1))
            ArchHelper.OPT = New ArchHelper.ArchiveOptions With {.SizeSmallerTypeDE = "KB", .SizeLargerTypeDE = "Bytes", .SizeSmallerDataDE = 1, .SizeLargerDataDE = 1000, .ExcludeFilesDataDE = ".txt", .ExcludeAttrDataCM = "readonly", .ExcludeAttrDataDE = "hidden", .BeforeDateDataDE = Today.AddDays(2)}
            Select Case Rule
                ' With Overwrite on, the entry is expected to be kept even though the .txt
                ' exclusion is on as well.
                Case "overwrite" : ArchHelper.OPT.OverwiteDE = True : ArchHelper.OPT.ExcludeFilesUseDE = True
                Case "older" : ArchHelper.OPT.SkipIfOlderDE = True
                Case "ext", "noext" : ArchHelper.OPT.ExcludeFilesUseDE = True
                Case "hidden" : ArchHelper.OPT.ExcludeAttrUseDE = True
                Case "smallerKB" : ArchHelper.OPT.SizeSmallerUseDE = True
                Case "larger" : ArchHelper.OPT.SizeLargerUseDE = True
                Case "before" : ArchHelper.OPT.BeforeDateUseDE = True
            End Select
            ' The "noext" entry, docs/b, has no extension, so the .txt exclusion lets it through;
            ' sizes are checked against 1 KB for smallerKB and 1000 bytes for larger.
            Assert.Equal(Kept, Archives.FilterFilesForDeCompression(If(Rule = "noext", "docs/b", "docs/b.txt"), Dest, Now, 2, Size, False))
        End Using
    End Sub

    ' An abort in the middle of a file still leaves a finished archive with the files before it.
    <Theory>
    <InlineData(ArchHelper.ArchType.ZIP)>
    <InlineData(ArchHelper.ArchType.TAR)>
    Public Sub AbortInAFileLeavesAFinishedArchive(ByVal Kind As ArchHelper.ArchType)
        Using T As New TempFolder
            T.File("src/a.txt", "alpha")
            ' Two million bytes raise enough progress events that the abort at 10 percent falls
            ' inside this second file, after a.txt is written.
            T.File("src/big.bin", New String("x"c, 2000000))
            [Select](New FileInfo(T.File("src/a.txt")), New FileInfo(T.File("src/big.bin")))
            Dim A As String = T.File("pack." & LCase(Kind.ToString))
            AbortAt = 10
            Run(Function() Archives.CompressToArchive(T.File("src"), T.Path, Kind, "pack"))
            ' Reset before the extraction below, which would otherwise be aborted in turn.
            AbortAt = 101
            ' Only the ZIP is read entry by entry; for both kinds the extraction must still find
            ' a.txt.
            If Kind = ArchHelper.ArchType.ZIP Then Assert.Equal("alpha", Entries(A)("a.txt"))
            Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
            Assert.Equal("alpha", Read(T, "out/a.txt"))
        End Using
    End Sub

    ' A setting read by LoadArchOpt: an excluded entry is not written and is logged.
    <Fact>
    Public Sub ExcludedEntryIsLoggedNotExtracted()
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.ZIP)
            Try
                Setting("\Decompression", "ExcludeFilesUse", True)
                Setting("\Decompression", "ExcludeFilesData", ".txt")
                ' The settings are read when the job starts, so they only need to exist while it
                ' runs; the Finally removes them even if it fails.
                Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
            Finally
                ClearSettings()
            End Try
            Assert.Null(Read(T, "out/a.txt"))
            ' Both entries end in .txt, so none is written and the log has two rows.
            Assert.Equal(2, Files.Action.ActionLogTable.Rows.Count)
        End Using
    End Sub

    ' Overwrite answers for an existing target: the old file is replaced, kept beside a renamed
    ' new one, or the extraction stops.
    <Theory>
    <InlineData("Increment Name", "beta", False, True)>
    <InlineData("As For Previous", "beta", False, True)>
    <InlineData("No For Previous", "old", True, True)>
    <InlineData("No", "old", True, True)>
    <InlineData("Cancel", "old", False, False)>
    Public Sub OverwriteAnswer(ByVal Answer As String, ByVal Left As String, ByVal Renamed As Boolean, ByVal Result As Boolean)
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.ZIP)
            T.File("out/sub/b.txt", "old")
            [Select]("docs/sub/b.txt")
            ' The existing out/sub/b.txt raises the overwrite question; "Increment Name" and "As
            ' For Previous" leave beta in it, "No" and "No For Previous" keep old and write the
            ' new file as b 2.txt, and Cancel stops with a False result.
            Assert.Equal(Result, Run(Function() Archives.DecompressSingleFiles(A, T.File("out"), "docs", False), Answer))
            Assert.Equal(Left, Read(T, "out/sub/b.txt"))
            Assert.Equal(If(Renamed, "beta", Nothing), Read(T, "out/sub/b 2.txt"))
        End Using
    End Sub

    ' With the Overwrite setting an existing file is replaced without a question.
    <Fact>
    Public Sub OverwriteSettingReplacesExistingFile()
        Using T As New TempFolder
            Dim A As String = Pack(T, ArchHelper.ArchType.TAR)
            T.File("out/a.txt", "old")
            Try
                Setting("\Decompression", "Overwrite", True)
                ' Run keeps its default answer of Cancel, so alpha in a.txt shows that the setting
                ' replaced the file without asking.
                Run(Function() Archives.DecompressEntireArchive(A, T.File("out")))
            Finally
                ClearSettings()
            End Try
            Assert.Equal("alpha", Read(T, "out/a.txt"))
        End Using
    End Sub
End Class
