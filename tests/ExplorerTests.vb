Imports System.Windows.Forms
Imports Microsoft.WindowsAPICodePack.Shell

''' <summary>
''' The Explorer control in a form under Xvfb, driven as a host drives it, on a folder holding
''' sub/a.txt, b.txt and c.zip (view order: sub, b.txt, c.zip).
''' </summary>
Public Class ExplorerTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with its own temporary
    ''' folder, form and Explorer, and Dispose tears them down afterwards.
    ''' </summary>
    Private ReadOnly T As New TempFolder, F As New Form With {.Width = 800, .Height = 600}, Ex As New Explorer With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Records each reported event as text, so a test can compare the whole run of events at once.
    ''' The Connection handler writes "ID:Data1", the ListFiles handler writes "List name:IsFolder",
    ''' and OnHelper writes "Helper ID:SIData2".
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)

    ' Under Xvfb no window manager gives the window the keyboard; SendKeys needs it.
    Private Declare Function XOpenDisplay Lib "libX11" (ByVal Name As IntPtr) As IntPtr
    ''' <summary>
    ''' The window handle from F.Handle is passed straight in as the X window to focus.
    ''' </summary>
    Private Declare Function XSetInputFocus Lib "libX11" (ByVal Display As IntPtr, ByVal Window As IntPtr, ByVal RevertTo As Integer, ByVal Time As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11" (ByVal Display As IntPtr) As Integer

    Public Sub New()
        T.File("sub/a.txt", "a") : T.File("b.txt", "b") : T.File("c.zip", "c")
        F.Controls.Add(Ex)
        ' Loading the folder in the constructor already raises one AfterFolderChanged for T.Path.
        ' That is why the tests expect it at the head of Seen, or skip it.
        AddHandler Ex.Connection, Sub(ID, Data1, Data2) Seen.Add(ID.ToString & ":" & Data1)
        AddHandler Ex.ListFiles, Sub(Name, IsFolder) Seen.Add("List " & Path.GetFileName(Name) & ":" & IsFolder)
        ' Helper.Connection is reached through the type rather than this instance, so the handler
        ' outlives the test object unless Dispose removes it.
        AddHandler Helper.Connection, AddressOf OnHelper
        F.Show()
        Ex.Init(False)
        Ex.SetViewStyle(Helper.ListViewStyle.Details)
        ' Must come after F.Show and Init, so the view exists before it is filled with sub, b.txt
        ' and c.zip.
        Ex.LoadingFilesContents(T.Path)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removed before the form is disposed, so a later test's events never reach this test's
        ' Seen list.
        RemoveHandler Helper.Connection, AddressOf OnHelper
        F.Dispose()
        T.Dispose()
    End Sub

    Private Sub OnHelper(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Seen.Add("Helper " & ID.ToString & ":" & CStr(SIData2))
    End Sub

    ''' <summary>Selects the items at these places in the view as clicks do; the last one clicked has the focus.</summary>
    Private Sub Pick(ByVal ParamArray Places As Integer())
        ' The ListView sits among the children of the Explorer's first child control.
        Dim Lv As ListView = Ex.Controls(0).Controls.OfType(Of ListView).First
        For Each I As ListViewItem In Lv.Items
            ' Setting Selected on every item, not just on the chosen ones, clears any selection
            ' left by an earlier Pick.
            I.Selected = Places.Contains(I.Index)
        Next
        ' The last place given gets the focus. For example, Pick(1, 2) selects b.txt and c.zip and
        ' focuses c.zip.
        Lv.FocusedItem = Lv.Items(Places.Last)
    End Sub

    ''' <summary>Lets the window work until the condition holds, for at most a second.</summary>
    Private Sub WaitFor(ByVal Condition As Func(Of Boolean))
        ' 50 rounds of 20 ms bound the wait to about a second. On timeout it returns without
        ' failing, so the Assert that follows reports the failure.
        For K As Integer = 1 To 50
            Application.DoEvents()
            If Condition() Then Exit Sub
            Threading.Thread.Sleep(20)
        Next
    End Sub

    <Fact>
    Public Sub BrowseNavigatesAndReportsTheNewFolder()
        Dim Folder As String = T.File("sub")
        Ex.SpecialActions(Helper.BrowserActions.Dir, Folder)
        ' Seen ends up holding T.Path from the constructor, then Folder, T.Path from GoUp and
        ' T.Path from Refresh. Redraw adds no entry but clears the selection made by Pick.
        Ex.SpecialActions(Helper.BrowserActions.GoUp)
        Ex.SpecialActions(Helper.BrowserActions.Refresh)
        Pick(0)
        Ex.SpecialActions(Helper.BrowserActions.Redraw)
        Assert.Equal(0, Ex.ItemSelectedCount)
        Assert.Equal({T.Path, Folder, T.Path, T.Path}.Select(Function(P) "AfterFolderChanged:" & P), Seen)
        For Each K As IKnownFolder In {KnownFolders.Desktop, KnownFolders.Network, KnownFolders.Computer}
            ' Upper-casing the localized name shows that the lookup of a known folder by name
            ' ignores case.
            Ex.LoadingFilesContents(UCase(K.LocalizedName))
            Assert.Equal(K.Path, Ex.FolderPathName)
        Next
    End Sub

    <Fact>
    Public Sub ReportsFolderAndSelection()
        Dim Sources As New List(Of String)
        Ex.LetsGo = True
        AddHandler Ex.NowSource, Sub(MainParentDir, She) Sources.Add(She.Path)
        ' c.zip is focused, yet CurrentSelectedPath and NowSource report b.txt, the first selected
        ' item in view order.
        Pick(1, 2)
        Assert.Equal(T.Path, Ex.FolderPathName)
        Assert.Equal(2, Ex.ItemSelectedCount)
        Assert.Equal(T.File("b.txt"), Ex.CurrentSelectedPath)
        Assert.Equal(T.File("b.txt"), Ex.CurrentSelectedShellInfo.Path)
        Assert.Equal(T.File("b.txt"), Sources.Last)
    End Sub

    <Fact>
    Public Sub GathersWhatIsInAndUnderTheFolder()
        Ex.GetAllFilesAsIsRecurse_ShellObject(False)
        ' The recursive gathering lists sub's contents right after sub itself, in view order.
        Assert.Equal({"sub", "sub/a.txt", "b.txt", "c.zip"}.Select(AddressOf T.File), Helper.cFilesCol.Cast(Of Helper.ShellFileInfo).Select(Function(S) S.Path))
        Pick(0, 1)
        ' With sub and b.txt selected, this call leaves only sub/a.txt in cFilesCol.
        Ex.GetAllOnlyFilesToCollectionRecurse_ShellObject(True, True)
        Assert.Equal({T.File("sub/a.txt")}, Helper.cFilesCol.Cast(Of Helper.ShellFileInfo).Select(Function(S) S.Path))
    End Sub

    <Fact>
    Public Sub ListingRaisesListFiles()
        Ex.ListingFiles(False)
        Pick(1)
        Ex.ListingFolderItems(True)
        ' ListingFiles(False) raises ListFiles for b.txt and c.zip but not for the folder sub.
        ' ListingFolderItems(True) raises it for the selected b.txt only.
        Assert.Equal({"List b.txt:False", "List c.zip:False", "List b.txt:False"}, Seen.Where(Function(S) S.StartsWith("List ")))
    End Sub

    <Fact>
    Public Sub MakesNewFolderAndShortcut()
        Ex.SpecialActions(Helper.BrowserActions.NewFolder)
        Assert.True(Directory.Exists(T.File("New Folder")))
        ' The new folder's path is reported as a Status message on Helper.Connection.
        Assert.Contains("Helper Status:" & T.File("New Folder"), Seen)
        Pick(1)
        Ex.SpecialActions(Helper.BrowserActions.Shortcut)
        ' The shortcut is named after the file's base name with " - Shortcut.lnk" added, and it
        ' points back to b.txt.
        Assert.Equal(T.File("b.txt"), Files.Info.IfLink(T.File("b - Shortcut.lnk")))
    End Sub

    <Fact>
    Public Sub RunHandsFilesToTheHostAndOpensFolders()
        Pick(2)
        Ex.SpecialActions(Helper.BrowserActions.Run)
        Pick(1)
        Ex.SpecialActions(Helper.BrowserActions.Run)
        Pick(0)
        Ex.SpecialActions(Helper.BrowserActions.Run)
        ' Skip(1) drops the constructor's AfterFolderChanged. Files go to the host as
        ' CheckMojeStart, while running the folder navigates into it.
        Assert.Equal({"CheckMojeStart:" & T.File("c.zip"), "CheckMojeStart:" & T.File("b.txt"), "AfterFolderChanged:" & T.File("sub")}, Seen.Skip(1))
    End Sub

    <Fact>
    Public Sub DriveInfoStatReportsTheDrive()
        Ex.DriveInfoStat()
        Ex.ShowDriveStat = True
        Ex.DriveInfoStat()
        ' The first call, made while ShowDriveStat is off, adds nothing. The second call adds the
        ' only entry besides the constructor's.
        Assert.Equal(2, Seen.Count)
        Assert.Matches("^DriveInfo:/ Total 3 object\(s\) Free: .+ of .+ total$", Seen.Last)
    End Sub

    <Fact>
    Public Sub SelectsAllDeselectsCutsAndCopies()
        Dim Display As IntPtr = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(Display, F.Handle, 1, IntPtr.Zero)
        XCloseDisplay(Display)
        Ex.SpecialActions(Helper.BrowserActions.SelectAll)
        ' The selection arrives through the window's messages, so the test has to pump them before
        ' it can count.
        WaitFor(Function() Ex.ItemSelectedCount = 3)
        Assert.Equal(3, Ex.ItemSelectedCount)
        For Each Action In {Helper.BrowserActions.CutSelected, Helper.BrowserActions.CopySelected}
            Ex.SpecialActions(Action)
            Dim Data As IDataObject = Clipboard.GetDataObject
            Assert.Equal({"sub", "b.txt", "c.zip"}.Select(AddressOf T.File), CType(Data.GetData(DataFormats.FileDrop), String()))
            ' Cut and copy put the same FileDrop list on the clipboard and differ only in the
            ' first byte of "Preferred DropEffect".
            Assert.Equal(If(Action = Helper.BrowserActions.CutSelected, 2, 5), CType(Data.GetData("Preferred DropEffect"), MemoryStream).ToArray(0))
        Next
        ' A paste hands the copy on to the shell's copy, which reports when it ends.
        Ex.SpecialActions(Helper.BrowserActions.PasteSelected)
        ' The end of the paste is reported only through Helper.Connection, so the test waits for
        ' that message.
        WaitFor(Function() Seen.Contains("Helper Control_Status:0"))
        Assert.Contains("Helper Control_Status:0", Seen)
        Ex.SpecialActions(Helper.BrowserActions.Deselect)
        Assert.Equal(0, Ex.ItemSelectedCount)
    End Sub
End Class
