Imports System.Drawing
Imports System.Windows.Forms
Imports GaltaRel
Imports Microsoft.WindowsAPICodePack.Shell
Imports PRIBENIXCommon.SystemCommons
Imports OSKind = GaltaRel.SystemProcs.MyComputer.KomputerSystem

''' <summary>
''' Tests of Folders.vb, Libraries.vb and SystemProcs.vb. Libraries made here live under HOME and
''' are deleted in Dispose; the OS kind and the special folders table are restored there.
''' </summary>
Public Class FolderTests
    Implements IDisposable
    ''' <summary>
    ''' Each Helper.Connection message lands here as "ID:SIData1:SIData2", so a test can check that
    ''' a routine reported its result; CreateNewFolder's report, for example, reads "Status:[Folder
    ''' 71]:" followed by the new folder's path.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)
    Private ReadOnly Tf As New TempFolder
    Private ReadOnly L As New Libraries
    ''' <summary>
    ''' The "N" format gives the Guid's digits without hyphens, so each instance has its own library
    ''' name, and Dispose can still find every such file by the "FolderTests-" prefix.
    ''' </summary>
    Private ReadOnly LibName As String = "FolderTests-" & Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' LibFile is where a library named LibName is expected to appear, inside the folder
    ''' Libraries.GetLibraryPath returns.
    ''' </summary>
    Private ReadOnly LibFile As String = Path.Combine(Libraries.GetLibraryPath, LibName & ".library-ms")
    ''' <summary>
    ''' WasOS is read before the constructor pins Win7, so Dispose can put back the kind the process
    ''' started with.
    ''' </summary>
    Private ReadOnly WasOS As OSKind = SystemProcs.MyComputer.OS

    ''' <summary>Sets the OS kind the routines branch on, through MyComputer's own field.</summary>
    Private Class Pin
        Inherits SystemProcs.MyComputer
        ''' <summary>
        ''' Pin writes vOS directly because going through the OS property would not keep the given
        ''' kind; OSIsSetFromTheSystemWhateverTheValue shows that the setter ends with the same
        ''' value whatever it is given.
        ''' </summary>
        Shared Sub OS(ByVal Kind As OSKind)
            vOS = Kind
        End Sub
    End Class

    ''' <summary>
    ''' Subscribing first means no message from the routines is missed. Pinning Win7 makes the
    ''' routines take the same branch on any machine, and clearing the table keeps rows filled by an
    ''' earlier test from carrying over.
    ''' </summary>
    Public Sub New()
        AddHandler Helper.Connection, AddressOf OnConnection
        Pin.OS(OSKind.Win7)
        Folders.ShellFolders.SpecFoldersTable.Rows.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Helper.Connection is reached through the class, not an instance, so without this removal
        ' the handler would keep this instance alive and go on collecting later tests' messages.
        RemoveHandler Helper.Connection, AddressOf OnConnection
        Pin.OS(WasOS)
        Folders.ShellFolders.SpecFoldersTable.Rows.Clear()
        ' Every file with the prefix is deleted, not only LibFile, so libraries from any instance
        ' of this class are removed, including ones created by ShellLibrary directly.
        For Each F As String In Directory.GetFiles(Libraries.GetLibraryPath, "FolderTests-*")
            File.Delete(F)
        Next
        Tf.Dispose()
    End Sub

    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        ' Only ID and the first two data parts are kept; a Nothing part becomes empty text between
        ' the colons.
        Seen.Add(ID.ToString & ":" & CStr(SIData1) & ":" & CStr(SIData2))
    End Sub

    ''' <summary>Presses the button captioned Reply in the next window that has one, typing Text into its box first.</summary>
    Private Shared Sub Answer(ByVal Reply As String, Optional ByVal Text As String = Nothing)
        ' With Once set, the timer stops after the first window it answers. Call this before the
        ' routine that opens the window: the routine blocks while its window is modal, and the
        ' timer presses the button from that window's message loop.
        Dim Once As New Answering(Reply, Text, True)
    End Sub

    Private Function NewDir(ByVal Name As String) As String
        ' Tf.File without text only builds the path; CreateDirectory makes the folder and FullName
        ' returns its full path.
        Return Directory.CreateDirectory(Tf.File(Name)).FullName
    End Function

    Private Function Held(ByVal Folder As String) As Boolean
        ' The library is loaded again, read-only, on each call, so the check sees what the
        ' Libraries routines last wrote to disk.
        Return ShellLibrary.Load(LibName, True).Contains(Folder)
    End Function

    ' ---- The routines at work ----

    <Fact>
    Public Sub CreateNewFolderIncrementsTheName()
        ' All three calls create folders in the same place, so each call finds the earlier names
        ' taken and adds the next number.
        For Each Name As String In {"New Folder", "New Folder (2)", "New Folder (3)"}
            Dim R As Helper.ActionResults = Folders.CreateNewFolder(Tf.Path)
            Assert.True(R.Succes)
            Assert.Equal(Tf.File(Name), R.ReturnString)
            Assert.True(Directory.Exists(R.ReturnString))
            Assert.Contains("Status:[Folder 71]:" & R.ReturnString, Seen)
        Next
    End Sub

    <Fact>
    Public Sub IsAccessibleOffersToCreateAMissingFolder()
        Dim Missing As String = Tf.File("missing")
        ' With False the routine only checks; with the argument left out it asks the user whether
        ' to create the missing folder.
        Assert.True(Folders.IsAccessible(Tf.Path, False))
        Assert.False(Folders.IsAccessible(Missing, False))
        ' After "No" the folder stays missing and the result is False; after "Yes" it is created
        ' and the result is True.
        Answer("No")
        Assert.False(Folders.IsAccessible(Missing))
        Assert.False(Directory.Exists(Missing))
        Answer("Yes")
        Assert.True(Folders.IsAccessible(Missing))
        Assert.True(Directory.Exists(Missing))
    End Sub

    <Fact>
    Public Sub SpecialFolderPathGivesTheFolderOfItsId()
        Assert.Equal(My.Computer.FileSystem.SpecialDirectories.Temp, Folders.ShellFolders.SpecialFolderPath(9))
        Assert.Equal(Folders.ShellFolders.SpecialFolderPath(13), Folders.ShellFolders.SpecialFolderPath(12))
        ' An id the routine gives no folder for yields an empty string rather than an exception.
        Assert.Equal("", Folders.ShellFolders.SpecialFolderPath(36))
    End Sub

    <Fact>
    Public Sub FindSpecFolderFindsAKnownFolderRow()
        ' The constructor emptied the table, so this lookup must work without rows left by other
        ' tests. Its Path and GUID must agree with KnownFolders, and an unknown name gives
        ' Nothing.
        Dim Row As HelperTables.SpecFolderRow = Folders.ShellFolders.FindSpecFolder("Downloads")
        Assert.Equal(KnownFolders.Downloads.Path, Row.Path)
        Assert.Equal(KnownFolders.Downloads.FolderId, Row.GUID)
        Assert.Null(Folders.ShellFolders.FindSpecFolder("No such folder"))
    End Sub

    <Fact>
    Public Sub LibraryIsCreatedFilledEmptiedAndDeleted()
        Dim One As String = NewDir("one"), Two As String = NewDir("two")
        ' CreateLibrary asks for the name in a window; typing LibName there is what places the
        ' file at LibFile.
        Answer("OK", LibName)
        Assert.True(L.CreateLibrary())
        Assert.True(File.Exists(LibFile))
        Assert.True(Libraries.IsLibraryPath(LibFile))
        ' AddFolder takes its folders from the shared cFoldersCol, so it is cleared first to keep
        ' entries from other code out.
        Helper.cFoldersCol.Clear()
        Helper.cFoldersCol.Add(One) : Helper.cFoldersCol.Add(Two)
        Assert.True(L.AddFolder(LibFile))
        Assert.True(Held(One) And Held(Two))
        ' The first folder added is expected to become the default save location.
        Assert.Equal(One, L.GetDefaultSaveLocation(LibFile))
        ' A file stands for its folder (Folders.IsFolder needs shlwapi, so folders are given by a file in them).
        Helper.cFilesCol.Clear()
        Helper.cFilesCol.Add(New Helper.ShellFileInfo With {.Path = Tf.File("one/a.txt", "a")})
        Assert.True(L.DeleteFolderFromLibrary(LibFile))
        Assert.False(Held(One))
        ' ShowUI opens a window and returns only after OK is pressed.
        Answer("OK")
        L.ShowUI(LibFile)
        ' DeleteLibrary asks for confirmation before removing the file.
        Answer("Yes")
        Assert.True(L.DeleteLibrary(New Helper.ShellFileInfo With {.Path = LibFile}))
        Assert.False(File.Exists(LibFile))
        Assert.Contains("System:[Library 167]:" & LibName, Seen)
    End Sub

    <Fact>
    Public Sub NewFolderAtTheLibrariesRootMakesALibraryInstead()
        ' At the Libraries root, CreateNewFolder asks whether to make a library instead. "No" ends
        ' with a Nothing ReturnString and creates no file.
        Answer("No")
        Assert.Null(Folders.CreateNewFolder(Libraries.GetLibraryPath).ReturnString)
        Assert.False(File.Exists(LibFile))
        ' Two answers are queued: "Yes" for the question, then OK with LibName for the name
        ' window. Each Answering skips windows without its button, so each press goes to the right
        ' window.
        Answer("Yes")
        Answer("OK", LibName)
        ' No folder is made, so Succes is False even though the library file now exists.
        Assert.False(Folders.CreateNewFolder(Libraries.GetLibraryPath).Succes)
        Assert.True(File.Exists(LibFile))
        Assert.False(Directory.Exists(Path.Combine(Libraries.GetLibraryPath, "New Folder")))
    End Sub

    <Fact>
    Public Sub OSIsSetFromTheSystemWhateverTheValue()
        ' Setting WinXP yields the system's kind, and setting NotSupported afterwards leaves that
        ' same kind, so the value given is ignored.
        SystemProcs.MyComputer.OS = OSKind.WinXP
        Dim Kind As OSKind = SystemProcs.MyComputer.OS
        Assert.NotEqual(OSKind.NotSupported, Kind)
        SystemProcs.MyComputer.OS = OSKind.NotSupported
        Assert.Equal(Kind, SystemProcs.MyComputer.OS)
    End Sub

    <Fact>
    Public Sub ThumbnailsOfPicturesFoldersAndMissingItems()
        Using B As New Bitmap(300, 150)
            B.Save(Tf.File("p.png"), Imaging.ImageFormat.Png)
        End Using
        ' IsFolder is set from the path alone, so "gone" is treated as a folder and "gone.png" as
        ' a file.
        Dim Thumb = Function(P As String, N As Byte) SystemProcs.SystemImageListManager.GetThumbnail(New Helper.ShellFileInfo With {.Path = P, .IsFolder = Not P.EndsWith("png")}, N)
        ' The 300x150 picture keeps its 2:1 ratio: with N=0 it is scaled to 96 wide, giving 96x48,
        ' and with N=1 to 256 wide, giving 128 high.
        Assert.Equal(New Size(96, 48), Thumb(Tf.File("p.png"), 0).Size)
        Assert.Equal(New Size(256, 128), Thumb(Tf.File("p.png"), 1).Size)
        Assert.Equal(New Size(96, 96), Thumb(NewDir("d"), 0).Size)
        Assert.Null(Thumb(NewDir("d"), 3))
        ' Items the shell cannot find get the 32x32 folder and file placeholders.
        Assert.Equal(New Size(32, 32), Thumb(Tf.File("gone"), 0).Size)
        Assert.Equal(New Size(32, 32), Thumb(Tf.File("gone.png"), 0).Size)
    End Sub

    ' ---- Rules the routines rest on ----

    <Theory>
    <InlineData("a/b.txt", "a", Nothing)>
    <InlineData("v1.2", "", Nothing)>
    <InlineData("taken", "taken 2", "taken")>
    Public Sub IfDirDontExistCreateMakesTheFolderOfAPath(ByVal Given As String, ByVal Made As String, ByVal FileThere As String)
        ' A file named "taken" occupies the folder's name, so the routine must make "taken 2"
        ' instead.
        If FileThere IsNot Nothing Then Tf.File(FileThere, "x")
        ' The given path is read as a file path and its folder is created: "a/b.txt" gives "a";
        ' "v1.2" is taken as a file name, so the folder is Tf.Path itself, since Path.Combine with
        ' "" returns Tf.Path.
        Assert.Equal(Path.Combine(Tf.Path, Made), Folders.IfDirDontExistCreate(Tf.File(Given)))
        Assert.True(Directory.Exists(Path.Combine(Tf.Path, Made)))
    End Sub

    <Theory>
    <InlineData(CSIDL.DESKTOP)>
    <InlineData(CSIDL.DRIVES)>
    <InlineData(CSIDL.MYDOCUMENTS)>
    <InlineData(CSIDL.CONTROLS)>
    <InlineData(CSIDL.FAVORITES)>
    <InlineData(CSIDL.NETWORK)>
    <InlineData(CSIDL.NETHOOD)>
    <InlineData(CSIDL.COMMON_STARTMENU)>
    <InlineData(CSIDL.BITBUCKET)>
    <InlineData(CSIDL.HOMEGROUP)>
    <InlineData(CSIDL.LIBRARIES)>
    Public Sub GuidTableMatchesCsidlTable(ByVal Id As CSIDL)
        ' Each id must survive the round trip to a GUID and back, so the two tables agree in both
        ' directions.
        Assert.Equal(Id, Folders.ShellFolders.GUIDToCLSID(Folders.ShellFolders.CLSIDtoGUID(Id)))
    End Sub

    <Theory>
    <InlineData("::{645FF040-5081-101B-9F08-00AA002F954E}", "Recycle Bin")>
    <InlineData("::{20D04FE0-3AEA-1069-A2D8-08002B30309D}", "My Computer")>
    <InlineData("::{031E4825-7B94-4DC3-B131-E946B44C8DD5}", "Libraries")>
    <InlineData("::{031E4825-7B94-4DC3-B131-E946B44C8DD5}\Music.library-ms", "Libraries - Music")>
    <InlineData("::{F3364BA0-65B9-11CE-A9BA-00AA004AE837}", "Shell File System Folder")>
    <InlineData("::{00000000-0000-0000-0000-000000000001}", "Unknown")>
    Public Sub GuidToPathNamesShellFolders(ByVal GuidPath As String, ByVal Name As String)
        ' A name after the libraries GUID is added to "Libraries - ", and a GUID with no entry
        ' gives "Unknown".
        Assert.Equal(Name, Folders.ShellFolders.GUIDToPath(GuidPath))
    End Sub

    <Fact>
    Public Sub CsidlRowsAreNamedWhenTheShellGivesNoName()
        ' Under WinXP the rows come from the CSIDL table; each row must still get a real name, and
        ' "Program Files" must carry its CSIDL.
        Pin.OS(OSKind.WinXP)
        Assert.Equal(CSIDL.PROGRAM_FILES, CType(Folders.ShellFolders.FindSpecFolder("Program Files").CSIDL, CSIDL))
        Assert.DoesNotContain("Unknown", Folders.ShellFolders.SpecFoldersTable.Rows.Cast(Of HelperTables.SpecFolderRow).Select(Function(R) R.DisplayName))
    End Sub

    <Fact>
    Public Sub IsLibraryPathTestsTheLibrariesFolder()
        ' Any path inside the libraries folder counts, here written with "/", while an ordinary
        ' folder does not.
        Assert.True(Libraries.IsLibraryPath(Libraries.GetLibraryPath & "/Music.library-ms"))
        Assert.False(Libraries.IsLibraryPath(Tf.Path))
    End Sub

    <Theory>
    <InlineData("/{0}.library-ms/sub/New Folder")>
    <InlineData("\{0}.library-ms")>
    Public Sub LibraryNameIsTakenFromItsPath(ByVal Tail As String)
        ' The library is built with ShellLibrary directly, not through Libraries, so the test
        ' depends only on the name being read from the path.
        Dim L1 As New ShellLibrary(LibName, False)
        L1.Add(NewDir("one"))
        ' Both tails, one followed by subfolders and one joined with "\", must lead back to
        ' LibName and so to its first folder.
        Assert.Equal(Tf.File("one"), L.GetDefaultSaveLocation(Libraries.GetLibraryPath & String.Format(Tail, LibName)))
    End Sub

    <Fact>
    Public Sub DeleteFolderFromLibraryFailsWhenAnyFolderIsNotHeld()
        Dim L1 As New ShellLibrary(LibName, False)
        L1.Add(NewDir("two"))
        NewDir("out")
        Helper.cFilesCol.Clear()
        ' "out" is not in the library, so the whole call fails; "two" staying held shows that no
        ' folder is removed when any one is not held.
        Helper.cFilesCol.Add(New Helper.ShellFileInfo With {.Path = Tf.File("out/c.txt", "c")})
        Helper.cFilesCol.Add(Tf.File("two/b.txt", "b"))
        Assert.False(L.DeleteFolderFromLibrary(LibFile))
        Assert.False(Held(Tf.File("two")))
    End Sub
End Class
