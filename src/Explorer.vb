' Drives a Windows API Code Pack ExplorerBrowser (explorerBrowser): it navigates folders, runs
' file commands on the current selection and gathers selected or listed paths for other code.
' Navigation goes through explorerBrowser.Navigate, and the NavigationComplete handler stores the
' new location in LastShellInfo, so commands that read the current folder need one finished
' navigation first. Commands arrive through SpecialActions, which dispatches to rename, delete,
' clipboard, shortcut, open and copy or move helpers. The collection methods refill the shared
' Helper.cFilesCol and Helper.cFoldersCol lists and stop when Helper.ScanResponse is Aborted.
' Results go back to the host through the Informacja, Connection, NowSource, GetGui and ListFiles
' events, and Option Compare Text makes the string Select Case, = and default InStr comparisons
' here case-insensitive.
Option Compare Text
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Controls
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper
Imports PRIBENIXCommon.SoftFunctions

Public Class Explorer
    ''' <summary>
    ''' Win32 SetParent, which gives the child window handle a new parent window.
    ''' </summary>
    Declare Auto Function SetParent Lib "user32.dll" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Integer
    ''' <summary>
    ''' Standard Windows message codes for system commands and key presses, plus the maximize system
    ''' command.
    ''' </summary>
    Const WM_SYSCOMMAND As Integer = &H112
    Const WM_KEYDOWN As Integer = &H100
    Const WM_KEYUP As Integer = &H101
    Const SC_MAXIMIZE As Integer = &HF030
    ''' <summary>
    ''' Status notice for the host: a BarInfoTypes kind such as Success, Fails, Warning, Working or
    ''' Progress, a message text and a detail such as a path or error text; Success is often raised
    ''' with empty texts just to mark that an action finished.
    ''' </summary>
    Public Event Informacja(ByVal One As BarInfoTypes, ByVal Two As Object, ByVal Three As Object)
    ''' <summary>
    ''' General channel to the host, keyed by Connections; Data1 carries a path or text and Data2 a
    ''' number, e.g. -1 after a navigation and 5 when the action log holds rows.
    ''' </summary>
    Public Event Connection(ByVal ID As Connections, ByVal Data1 As String, ByVal Data2 As Integer)
    ''' <summary>
    ''' Raised on selection change while LetsGo is True; She is the first selected item in view
    ''' order as a ShellFileInfo, or Nothing with no selection, and MainParentDir is False in the
    ''' one place it is raised.
    ''' </summary>
    Public Event NowSource(ByVal MainParentDir As Boolean, ByVal She As Helper.ShellFileInfo)
    ''' <summary>
    ''' Raised with no data on every selection change, before NowSource.
    ''' </summary>
    Public Event GetGui()
    ''' <summary>
    ''' Current location, replaced in NavigationComplete and Nothing until the first navigation
    ''' finishes; FolderPathName, GoUp, Refresh, NewFolder, Shortcut, Deleting, DriveInfoStat,
    ''' PasteFiles and ListingFiles all take it as the current folder.
    ''' </summary>
    Dim LastShellInfo As ShellObject
    Dim ShowTree As Boolean
    Public CurrentGui As Guid
    ''' <summary>
    ''' Gate for NowSource in the SelectionChanged handler; while False, selection changes raise
    ''' only GetGui.
    ''' </summary>
    Public LetsGo As Boolean
    ''' <summary>
    ''' While False, DriveInfoStat returns at once and no DriveInfo message is sent.
    ''' </summary>
    Public ShowDriveStat As Boolean
    ''' <summary>
    ''' IDs sent through the Connection event: CheckMojeStart passes a file path for the host to
    ''' open, ListingItems marks the start of a scan, AfterFolderChanged reports a navigation,
    ''' DriveInfo carries the status text, and ProgresOn/ProgresOff bracket ListingFiles.
    ''' </summary>
    Public Enum Connections
        CheckMojeStart
        ListingItems
        AfterFolderChanged
        DriveInfo
        ProgresOn
        ProgresOff
        PassedData
        ActionLogExists
    End Enum
    ''' <summary>
    ''' Parsing name of the current location: a file-system path, or a '::{' shell path for virtual
    ''' folders. With no error handler here, reading it before any navigation throws because
    ''' LastShellInfo is Nothing.
    ''' </summary>
    Public ReadOnly Property FolderPathName As String
        Get
            Return LastShellInfo.ParsingName
        End Get
    End Property
    Public Function ItemSelectedCount() As Integer

        On Error Resume Next

        ' If the selection can't be read, the error is skipped and the function returns its
        ' default of 0.
        Return explorerBrowser.SelectedItems.Count

    End Function

    ''' <summary>
    ''' Shows the navigation tree pane beside the file list when vShowTree is True and hides it
    ''' otherwise, keeping the choice in ShowTree.
    ''' </summary>
    Public Sub Init(ByVal vShowTree As Boolean)

        On Error Resume Next

        ShowTree = vShowTree
        If ShowTree Then
            explorerBrowser.NavigationOptions.PaneVisibility.Navigation = PaneVisibilityState.Show
        Else
            explorerBrowser.NavigationOptions.PaneVisibility.Navigation = PaneVisibilityState.Hide
        End If

    End Sub
    ''' <summary>
    ''' Maps the program's list-view style onto the browser's view mode one to one, with LargeIcon
    ''' becoming Icon; any other style value leaves the current mode as it is.
    ''' </summary>
    Public Sub SetViewStyle(ByVal ViewListStyle As Helper.ListViewStyle)


        On Error Resume Next

        Select Case ViewListStyle

            Case Helper.ListViewStyle.Details
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.Details
            Case Helper.ListViewStyle.LargeIcon
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.Icon
            Case Helper.ListViewStyle.List
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.List
            Case Helper.ListViewStyle.SmallIcon
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.SmallIcon
            Case Helper.ListViewStyle.Thumbnail
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.Thumbnail
            Case Helper.ListViewStyle.Tile
                explorerBrowser.ContentOptions.ViewMode = ExplorerBrowserViewMode.Tile

        End Select

    End Sub
    ''' <summary>
    ''' Navigates the browser to vpath. The words desktop, network and computer (also mycomputer or
    ''' my computer) select the matching known folders in any letter case, and anything else is
    ''' parsed as a shell path. LastShellInfo is not set here; it changes only when
    ''' NavigationComplete fires.
    ''' </summary>
    Public Sub LoadingFilesContents(ByVal vpath As String)


        On Error Resume Next

        Select Case LCase(vpath)

            Case "desktop"
                explorerBrowser.Navigate(KnownFolders.Desktop)

            Case "network"
                explorerBrowser.Navigate(KnownFolders.Network)


            Case "computer", "mycomputer", "my computer"
                explorerBrowser.Navigate(KnownFolders.Computer)

            Case Else

                ' If the shell can't parse the path, ShE stays Nothing, the following errors are
                ' skipped, no navigation happens and the view stays where it was.
                Dim ShE As ShellObject = ShellObject.FromParsingName(vpath)

                explorerBrowser.Navigate(ShE)

                ' The ShellObject is released as soon as Navigate returns; the current location is
                ' later taken from the navigation event, not from this object.
                ShE.Dispose()
        End Select

    End Sub

    ''' <summary>
    ''' Single entry point for browser commands. Most branches act on the current selection and
    ''' report through Informacja. SpecPath is the target path for Dir, CopyTo and MoveTo. Errors
    ''' are skipped everywhere, so a failing step lets the branch go on to its next statement rather
    ''' than ending the command.
    ''' </summary>
    Public Sub SpecialActions(ByVal Akcja As Helper.BrowserActions, Optional ByVal SpecPath As String = "")

        On Error Resume Next

        Select Case Akcja
            Case Helper.BrowserActions.Dir
                LoadingFilesContents(SpecPath)
            Case Helper.BrowserActions.FiltrBy

            ' Drops the selection, re-reads the listing and gives keyboard focus back to the
            ' browser.
            Case Helper.BrowserActions.Redraw
                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Refresh()
                explorerBrowser.Focus()


            Case Helper.BrowserActions.GoUp
                ' Goes one level up in the shell namespace, e.g. from C:\Docs to C:\.
                explorerBrowser.Navigate(LastShellInfo.Parent)

            Case Helper.BrowserActions.Refresh
                ' Navigates to the same location again, so the listing is rebuilt and
                ' NavigationComplete fires again.
                explorerBrowser.Navigate(LastShellInfo)

            Case Helper.BrowserActions.Rename
                If explorerBrowser.SelectedItems.Count = 0 Then
                    SoftFunctions.Message(Messkeys.Warning, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                    Exit Sub
                End If
                ' The dialog is pre-filled with the current name. With several items selected,
                ' CurrentSelectedPath gives the first one in view order, so only that item is
                ' renamed.
                SoftFunctions.SetInputDialog(Helper.SoftName, SoftFunctions.SI(Messkeys.Warning, 111), IO.Path.GetFileName(CurrentSelectedPath), False, 0, 0)

                If SoftFunctions.InputDialogSet.Accepted Then

                    ' The answer is joined to the item's own directory, so a plain name keeps the
                    ' item in its folder: C:\Docs\a.txt with the answer b.txt becomes
                    ' C:\Docs\b.txt.
                    If Files.Action.PribenixShellRename(CurrentSelectedPath, IO.Path.Combine(IO.Path.GetDirectoryName(CurrentSelectedPath), SoftFunctions.InputDialogSet.UserAnswer)) Then
                        RaiseEvent Informacja(BarInfoTypes.Success, SoftFunctions.SI(Messkeys.Information, 37), "")
                    End If

                End If

            Case Helper.BrowserActions.Delete
                ' Both delete commands go through Deleting and differ only in the RecycleOption.
                Deleting(RecycleOption.DeletePermanently)

            Case Helper.BrowserActions.Recycle
                Deleting(RecycleOption.SendToRecycleBin)

            Case Helper.BrowserActions.CutSelected
                If explorerBrowser.SelectedItems.Count = 0 Then
                    SoftFunctions.Message(Messkeys.Warning, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                    ' Succes is set on both outcomes, so the caller never reads a value left over
                    ' from an earlier command.
                    Helper.ActionState.Succes = False
                    Exit Sub
                End If
                ' True marks the clipboard data as a cut, so a later paste moves the files instead
                ' of copying them.
                CopyToClipboard(True)
                Helper.ActionState.Succes = True
            Case Helper.BrowserActions.CopySelected
                If explorerBrowser.SelectedItems.Count = 0 Then
                    SoftFunctions.Message(Messkeys.Warning, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                    Helper.ActionState.Succes = False
                    Exit Sub
                End If
                CopyToClipboard(False)
                Helper.ActionState.Succes = True
            Case Helper.BrowserActions.PasteSelected
                PasteFiles()
            Case Helper.BrowserActions.NewFolder
                ' The new folder is made inside the current location, not inside a selected
                ' folder.
                Folders.CreateNewFolder(LastShellInfo.ParsingName)

            Case Helper.BrowserActions.Shortcut

                Dim spath As String = CurrentSelectedPath
                ' The shortcut goes into the current folder and is named after the target without
                ' its extension: in C:\Docs, selecting report.txt gives C:\Docs\report -
                ' Shortcut.lnk.
                Dim dpath As String = IO.Path.Combine(LastShellInfo.ParsingName, IO.Path.GetFileNameWithoutExtension(spath) & " - Shortcut.lnk")

                Dim FileAction As New Files.Action
                If Not FileAction.CreateShortCut(IO.Path.GetFileName(spath), spath, dpath, "", "", "", 0) Then
                    ' Helper.ActionState.ReturnString supplies the failure detail shown with the
                    ' warning.
                    RaiseEvent Informacja(BarInfoTypes.Fails, SoftFunctions.SI(Messkeys.Warning, 54), Helper.ActionState.ReturnString)
                End If

                FileAction = Nothing

            ' Opens the selection item by item. A folder is entered, and a file or a link to a
            ' file is passed to the host as CheckMojeStart. A path that is neither an existing
            ' file nor an existing folder goes to Process.Start. The loop stops at the first
            ' folder entered or the first plain file passed on, but links to files and broken
            ' links let it continue to the next item.
            Case Helper.BrowserActions.Run
                Dim FolPath As String
                Dim tfolp As String
                Dim i As Integer

                For i = 0 To explorerBrowser.SelectedItems.Count - 1
                    FolPath = explorerBrowser.SelectedItems(i).ParsingName

                    If My.Computer.FileSystem.DirectoryExists(FolPath) Then
                        ' The extension test is a substring search in '.zip.tar': '.zip' is found
                        ' at 1 and '.tar' at 5. Such items are passed to the host instead of being
                        ' entered.
                        If explorerBrowser.SelectedItems(i).Properties.System.FileExtension.Value <> "" AndAlso InStr(".zip.tar", explorerBrowser.SelectedItems(i).Properties.System.FileExtension.Value.ToLower) > 0 Then 'viewing
                            RaiseEvent Connection(Connections.CheckMojeStart, explorerBrowser.SelectedItems(i).ParsingName, 0)
                        Else
                            ' A directory whose extension is not zip or tar is entered in this
                            ' view, and the loop ends.
                            LoadingFilesContents(FolPath)
                        End If
                        Exit For
                    Else

                        If explorerBrowser.SelectedItems(i).Properties.System.FileExtension.Value.ToLower = ".lnk" Then

                            ' IfLink gives the shortcut's target path, and the target is checked
                            ' for existence before use; a missing target produces a warning that
                            ' names it.
                            tfolp = Files.Info.IfLink(FolPath, False)
                            If Folders.IsFolder(tfolp) Then
                                If My.Computer.FileSystem.DirectoryExists(tfolp) Then
                                    LoadingFilesContents(tfolp)
                                    Exit For
                                Else   '' refer to path
                                    RaiseEvent Informacja(BarInfoTypes.Warning, SoftFunctions.SI(Messkeys.Warning, 46), tfolp)
                                End If
                            Else
                                If My.Computer.FileSystem.FileExists(tfolp) Then      'viewing
                                    RaiseEvent Connection(Connections.CheckMojeStart, tfolp, 0)
                                Else   '' refer to path
                                    RaiseEvent Informacja(BarInfoTypes.Warning, SoftFunctions.SI(Messkeys.Warning, 46), tfolp)
                                End If
                            End If
                        Else
                            ' An existing plain file is passed to the host to open, and the loop
                            ' ends, so only the first such file is opened.
                            If My.Computer.FileSystem.FileExists(FolPath) Then    'viewing
                                RaiseEvent Connection(Connections.CheckMojeStart, FolPath, 0)
                                Exit For
                            Else
                                If My.Computer.FileSystem.DirectoryExists(FolPath) Then
                                    LoadingFilesContents(FolPath)
                                    Exit For
                                Else
                                    ' The path is handed to the shell to open. If that fails, the
                                    ' error is skipped and the Success notice below is still
                                    ' raised.
                                    Process.Start(FolPath)
                                    RaiseEvent Informacja(BarInfoTypes.Success, "", "")
                                End If
                            End If
                        End If
                    End If

                Next
            Case Helper.BrowserActions.FilInfoDialog

                ' Selected paths are joined with a null character after each one, e.g. C:\a.txt,
                ' vbNullChar, C:\b.txt, vbNullChar. With nothing selected, the first three
                ' characters of the current path are passed instead, such as C:\ from C:\Docs,
                ' naming the drive.
                Dim pths As String = ""
                If explorerBrowser.SelectedItems.Count > 0 Then
                    Dim nx As Integer
                    For nx = 0 To explorerBrowser.SelectedItems.Count - 1
                        pths &= explorerBrowser.SelectedItems(nx).ParsingName & vbNullChar
                    Next
                Else
                    pths = Strings.Left(FolderPathName, 3)
                End If
                Dim inf As New Files.Info
                inf.ShowProps(pths)
                inf = Nothing


            Case Helper.BrowserActions.ToggleView

                If explorerBrowser.Items.Count > 0 Then
                    Dim arrayCount As Integer
                    For arrayCount = 0 To explorerBrowser.Items.Count - 1

                    Next
                End If
            Case Helper.BrowserActions.Deselect

                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Focus()

            Case Helper.BrowserActions.SelectAll
                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Focus()
                ' Ctrl+A goes to whichever control has focus, so the Focus call before it is what
                ' makes the keystroke select every item in the browser.
                SendKeys.Send("^a")

            Case Helper.BrowserActions.DeselectChecked
                If explorerBrowser.Items.Count > 0 Then
                    Dim arrayCount As Integer
                    For arrayCount = 0 To explorerBrowser.Items.Count - 1
                    Next
                End If
                explorerBrowser.Focus()
            Case Helper.BrowserActions.SelectAllChecked

                If explorerBrowser.Items.Count > 0 Then
                    Dim arrayCount As Integer
                    For arrayCount = 0 To explorerBrowser.Items.Count - 1

                    Next
                End If
            Case Helper.BrowserActions.SelectWord
                Dim ix As Integer = 0
            Case Helper.BrowserActions.SelectExtensions

            Case Helper.BrowserActions.SelectFile

            Case Helper.BrowserActions.SelectFiles

            Case Helper.BrowserActions.SelectFolders

            Case Helper.BrowserActions.SelectArchives

            Case Helper.BrowserActions.RenameDisk

            Case Helper.BrowserActions.CopyTo


                ' Collects the selected items as they are, with folders not expanded, into
                ' Helper.cFilesCol. An empty result ends the command with a warning; otherwise a
                ' progress notice comes before the copy to SpecPath.
                GetAllFilesAsIsNoRecurse(True)

                If Helper.cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Warning, SoftFunctions.SI(Messkeys.Warning, 2), SoftFunctions.SI(Messkeys.Warning, 40))
                    Exit Sub
                Else
                    RaiseEvent Informacja(BarInfoTypes.Progress, SoftFunctions.SI(Messkeys.Reports, 19), "")
                End If

                Files.Action.PribenixShellCopyMove(True, SpecPath, Files.Action.pribenixCopyMethod.sCopy, True, False, True, True)

            Case Helper.BrowserActions.MoveTo
                ' Same flow as CopyTo, with the move method and its own progress text.
                GetAllFilesAsIsNoRecurse(True)

                If Helper.cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Warning, SoftFunctions.SI(Messkeys.Warning, 2), SoftFunctions.SI(Messkeys.Warning, 40))
                    Exit Sub
                Else
                    RaiseEvent Informacja(BarInfoTypes.Progress, SoftFunctions.SI(Messkeys.Reports, 102), "")
                End If

                Files.Action.PribenixShellCopyMove(True, SpecPath, Files.Action.pribenixCopyMethod.sMove, True, False, True, True)

            Case Helper.BrowserActions.EraseFolder

                RaiseEvent Informacja(BarInfoTypes.Working, SoftFunctions.SI(Messkeys.Reports, 93), "")
                ' Collects every file below the selected folders at any depth. Loose selected
                ' files are left out because GetOnlyFromSelFolders is True. The files found are
                ' then deleted permanently, not sent to the Recycle Bin.
                GetAllOnlyFilesToCollectionRecurse(True, True)

                If Helper.cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Working, SoftFunctions.SI(Messkeys.Warning, 72), "")
                    Exit Sub
                End If
                Files.Action.PribenixShellDelete(True, RecycleOption.DeletePermanently, True)

                RaiseEvent Informacja(BarInfoTypes.Success, "", "")
        End Select

    End Sub

    ''' <summary>
    ''' Builds the status text for the current location and sends it as a DriveInfo connection. A
    ''' path that is not a known folder gets drive statistics, e.g. 'C:\ Total 12 object(s) Free: x
    ''' of y total'. Known folders get an item count worded by kind: library items, devices,
    ''' connections or plain objects. The counts cover the finished listing because
    ''' ViewEnumerationComplete calls this method.
    ''' </summary>
    Public Sub DriveInfoStat()

        On Error Resume Next

        If Not ShowDriveStat Then Exit Sub
        Dim inform As String = ""

        Dim key As String = LastShellInfo.ParsingName

        ' If the lookup raises an error, the error is skipped and CurrentFolder stays Nothing,
        ' which sends the path to the drive branch below.
        Dim CurrentFolder As IKnownFolder = KnownFolderHelper.FromParsingName(LastShellInfo.ParsingName)

        If CurrentFolder Is Nothing Then
            ' The text is read from Drives.DRW after this call: FreeSizeB and TotalSizeB when it
            ' returns True, Erroro when it returns False.
            If Drives.OneDriveInfo(key) Then
                inform = IO.Path.GetPathRoot(key) & " Total " & explorerBrowser.Items.Count & " object(s) Free: " & _
              Helper.CurrencyToString(False, Drives.DRW.FreeSizeB, Helper.CurrencyMethoda.Auto, True) & " of " & Helper.CurrencyToString(False, Drives.DRW.TotalSizeB, Helper.CurrencyMethoda.Auto, True) & " total"
            Else
                inform = IO.Path.GetPathRoot(key) & " " & Drives.DRW.Erroro

            End If
        Else
            ' Checked before the canonical names, so a library shows its item count rather than
            ' drive figures.
            If Libraries.IsLibraryPath(key) Then
                inform = "Total " & explorerBrowser.Items.Count & " library items"
            Else
                ' Canonical names match without regard to case under Option Compare Text. Known
                ' folders not listed here, such as a Documents folder on disk, fall to Case Else
                ' and show drive statistics.
                Select Case CurrentFolder.CanonicalName
                    Case "Homegroup", "Desktop", "NetworkShareFolders", "NetworkPlacesFolder", "RecycleBin"
                        inform = "Total " & explorerBrowser.Items.Count & " object(s)"
                    Case "MyComputerFolder"

                        inform = SystemProcs.MyComputer.GetMyComputerText() & " Total " & explorerBrowser.Items.Count & " devices"
                    Case "Network"
                        inform = "Total " & explorerBrowser.Items.Count & " connections"
                    Case Else
                        If Drives.OneDriveInfo(key) Then
                            inform = IO.Path.GetPathRoot(key) & " Total " & explorerBrowser.Items.Count & " object(s) Free: " & _
                              Helper.CurrencyToString(False, Drives.DRW.FreeSizeB, Helper.CurrencyMethoda.Auto, True) & " of " & Helper.CurrencyToString(False, Drives.DRW.TotalSizeB, Helper.CurrencyMethoda.Auto, True) & " total"
                        Else
                            inform = IO.Path.GetPathRoot(key) & " " & Drives.DRW.Erroro
                        End If
                End Select

            End If
        End If
        RaiseEvent Connection(Connections.DriveInfo, inform, 0)


    End Sub

    ''' <summary>
    ''' Gives the parsing name of the single selected item. With several selected, it walks Items
    ''' and returns the first one in view order that SelectedItems contains. With nothing selected
    ''' it returns an empty string. If no listed item matches, the getter ends without a Return and
    ''' gives Nothing.
    ''' </summary>
    Public Property CurrentSelectedPath() As String
        Get

            On Error Resume Next

            Select Case explorerBrowser.SelectedItems.Count

                Case 0
                    Return ""
                Case 1
                    Return explorerBrowser.SelectedItems(0).ParsingName
                Case Is > 1
                    Dim i As Integer
                    For i = 0 To explorerBrowser.Items.Count - 1
                        If explorerBrowser.SelectedItems.Contains(explorerBrowser.Items(i)) Then
                            Return explorerBrowser.Items(i).ParsingName
                        End If
                    Next
            End Select

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Picks the item the same way as CurrentSelectedPath and converts it through ToShellFileInfo.
    ''' It returns Nothing with no selection. When several items are selected but none is found in
    ''' Items, the ShellFileInfo created at the start is returned unfilled.
    ''' </summary>
    Public ReadOnly Property CurrentSelectedShellInfo() As Helper.ShellFileInfo
        Get

            On Error Resume Next
            Dim she As New Helper.ShellFileInfo

            Select Case explorerBrowser.SelectedItems.Count

                Case 0
                    Return Nothing
                Case 1
                    ' The item is parsed again from its parsing name, so the conversion works on a
                    ' new ShellObject rather than on the browser's own item.
                    Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.SelectedItems(0).ParsingName)
                    she = ToShellFileInfo(shel)

                Case Is > 1
                    Dim i As Integer
                    For i = 0 To explorerBrowser.Items.Count - 1
                        If explorerBrowser.SelectedItems.Contains(explorerBrowser.Items(i)) Then
                            Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.Items(i).ParsingName)
                            she = ToShellFileInfo(shel)
                            Return she
                        End If
                    Next
            End Select
            Return she
        End Get

    End Property


    Public WriteOnly Property SetSelectedPath() As String
        Set(ByVal value As String)

        End Set

    End Property

    ''' <summary>
    ''' Deletes the selected items, permanently or to the Recycle Bin as Action says, after a chain
    ''' of guards: something must be selected, the view must not be Computer, the folder must be
    ''' accessible, and Files.Info.NoWinFold must be False. Each item is then checked for delete
    ''' permission, and only the items that pass go to PribenixShellDelete. Results come back as
    ''' Informacja notices, an ActionLogExists connection when the log has rows, and a final message
    ''' to the main window.
    ''' </summary>
    Public Sub Deleting(ByVal Action As RecycleOption)

        '' Check if has Item(s) selected then if not then error and quit

        On Error Resume Next

        If explorerBrowser.SelectedItems.Count = 0 Then
            SoftFunctions.Message(Messkeys.Reports, 6, 0, 0, MsgBoxStyle.Exclamation, 0)
            Exit Sub
        End If

        Dim FullSourcePath As String = LastShellInfo.ParsingName


        ' Name is compared without regard to case, so the Computer view, which lists drives, is
        ' refused with an information message.
        If LastShellInfo.Name = "Computer" Then
            SoftFunctions.Message(Messkeys.Warning, 122, 0, 0, MsgBoxStyle.Information, 0)
            Exit Sub
        End If

        If Not Folders.IsAccessible(FullSourcePath, True) Then Exit Sub

        ' When NoWinFold holds for the folder, the method reports Success and deletes nothing.
        If Files.Info.NoWinFold(FullSourcePath) Then
            RaiseEvent Informacja(BarInfoTypes.Success, "", "")
            Exit Sub
        End If

        ' A selection of more than 100 items first shows a working notice, because the permission
        ' checks below run once for each item.
        If explorerBrowser.SelectedItems.Count > 100 Then
            RaiseEvent Informacja(BarInfoTypes.Working, SoftFunctions.SI(Messkeys.Reports, 24), Nothing)
        End If

        ' With CheckPermissions True, ActionLogTable is cleared and only items that pass
        ' CheckActionStatus for sDelete are kept, so an empty Helper.cFilesCol afterwards means
        ' none passed.
        GetAllFilesAsIsNoRecurse(True, True, Files.Action.pribenixCopyMethod.sDelete)

        If Helper.cFilesCol.Count > 0 Then
            If Not (Files.Action.PribenixShellDelete(True, Action, True)) Then
                ' Err.Description holds whatever error the skipped-error handler last recorded in
                ' this method, and it may be empty.
                RaiseEvent Informacja(BarInfoTypes.Fails, SoftFunctions.SI(Messkeys.Reports, 26), Err.Description)
            Else
                RaiseEvent Informacja(BarInfoTypes.Success, "", "")
            End If
        Else
            RaiseEvent Informacja(BarInfoTypes.Working, SoftFunctions.SI(Messkeys.Warning, 151), "")
        End If
        ' ActionLogTable was cleared at the start of the collection step, so any rows found here
        ' come from this delete's checks and run.
        If Files.Action.ActionLogTable.Rows.Count > 0 Then
            RaiseEvent Connection(Connections.ActionLogExists, "", 5)
        End If

        Helper.RaiseMyEvent(Messkeys.Reports, ConnectionTypes.SendMessageToMain, 0, 0, 0, "", "", "", "", 0, 0)
    End Sub

    ''' <summary>
    ''' Puts the selected paths on the clipboard as a file drop list together with a 'Preferred
    ''' DropEffect' entry that tells a paste whether to move or copy. PasteFiles reads that entry
    ''' back, and other programs that accept file drops can read the same entry.
    ''' </summary>
    Private Sub CopyToClipboard(ByVal cut As Boolean)

        On Error Resume Next
        Dim Ix As Integer = 0
        ' With nothing selected the upper bound is -1, which VB treats as an empty array, so an
        ' empty drop list would be placed.
        Dim items(explorerBrowser.SelectedItems.Count - 1) As String
        Dim i As Integer
        For i = 0 To explorerBrowser.SelectedItems.Count - 1
            items(Ix) = explorerBrowser.SelectedItems(i).ParsingName
            Ix += 1
        Next
        If items IsNot Nothing Then

            Dim data As New DataObject(DataFormats.FileDrop, items)
            Dim fileOps As New IO.MemoryStream(4)
            ' Four bytes with the effect in byte 0 and zeros after it: {2,0,0,0} for a cut and
            ' {5,0,0,0} for a copy.
            Dim moveEffect As Byte() = New Byte(3) {If(cut, CByte(2), CByte(5)), 0, 0, 0}
            fileOps.Write(moveEffect, 0, moveEffect.Length)
            data.SetData("Preferred DropEffect", fileOps)
            ' Without the copy flag, SetDataObject does not keep the data on the clipboard after
            ' the application exits.
            Clipboard.SetDataObject(data)

        End If

    End Sub
    ''' <summary>
    ''' Pastes clipboard files into the current folder when the clipboard holds both a file drop
    ''' list and a Preferred DropEffect entry. If the DropEffect entry is missing or the clipboard
    ''' is empty, the read fails inside the Try and is reported as a Fails notice with the exception
    ''' text.
    ''' </summary>
    Private Sub PasteFiles()

        Try
            Dim data As IDataObject = Clipboard.GetDataObject

            If Not data.GetDataPresent(DataFormats.FileDrop) Then Exit Sub

            Dim dropFiles As String() = DirectCast(data.GetData(DataFormats.FileDrop), String())
            Dim fileops As IO.MemoryStream = DirectCast(data.GetData("Preferred DropEffect", True), IO.MemoryStream)
            ' Only the low byte is read; 2 and 5 both fit in it. ToArray reads from the start
            ' wherever the stream stands (a paste in this process gets CopyToClipboard's stream
            ' back at its end), and still works after the Dispose below.
            Dim moveEffect As Integer = fileops.ToArray(0)

            fileops.Dispose()


            ' Only 2 (move) and 5 (copy) are acted on; any other value, such as another program's
            ' plain copy effect, falls through and nothing is pasted.
            Select Case moveEffect
                Case 2, 5

                    Dim movepaste As Boolean = If(moveEffect = 2, True, False)
                    Dim toStringList As String = ""

                    ' Paths are joined with a null character after each one, the same form
                    ' FilInfoDialog builds, before they go to the string overload of
                    ' PribenixShellCopyMove.
                    For Each f As String In dropFiles
                        toStringList &= f & vbNullChar
                    Next

                    ' The target is the current location, so pasting while a folder is selected
                    ' still drops the files into the folder being viewed.
                    Dim target As String = LastShellInfo.ParsingName
                    If movepaste Then
                        Files.Action.PribenixShellCopyMove(toStringList, target, Files.Action.pribenixCopyMethod.sPasteMove, False, False, True)
                    Else
                        Files.Action.PribenixShellCopyMove(toStringList, target, Files.Action.pribenixCopyMethod.sPasteCopy, False, False, True)
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent Informacja(BarInfoTypes.Fails, SoftFunctions.SI(Messkeys.Warning, 57), ex.Message)
        End Try
    End Sub

    Public Sub SetFocus()

    End Sub

    ''' <summary>
    ''' Fills the shared lists from the selection, or from every listed item when SearchSelected is
    ''' False. Each folder goes into Helper.cFoldersCol and every file at any depth beneath it into
    ''' Helper.cFilesCol; each plain file goes in as is. Selecting folder A (holding x.txt and
    ''' B\y.txt) plus z.txt gives cFoldersCol {A} and cFilesCol {A\x.txt, A\B\y.txt, z.txt}, and
    ''' subfolders are not added. An Aborted response leaves the lists partly filled.
    ''' </summary>
    Public Sub GetAllFilesToCollectionRecurse(ByVal SearchSelected As Boolean)

        On Error Resume Next
        ' Each scan starts from Accepted, so an Aborted value left by a previous scan does not end
        ' this one at its first check.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        Helper.cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then

            Dim i As Integer

            For i = 0 To explorerBrowser.SelectedItems.Count - 1

                If (Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName)) Then   ' go recursive

                    Helper.cFoldersCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})

                        EventDo()

                        Helper.cFilesCol.Add(item)

                        ' The abort check follows each EventDo call, so a response set to Aborted
                        ' while events are handled ends the scan at the next item.
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next

                Else

                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)

                    EventDo()

                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else

            Dim i As Integer

            For i = 0 To explorerBrowser.Items.Count - 1

                If (Folders.IsFolder(explorerBrowser.Items(i).ParsingName)) Then   ' go recursive

                    Helper.cFoldersCol.Add(explorerBrowser.Items(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.Items(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})


                        Helper.cFilesCol.Add(item)      ' folder files not selected

                        EventDo()

                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next
                Else
                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)

                    EventDo()

                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Splits the selection, or all listed items, into Helper.cFilesCol and Helper.cFoldersCol
    ''' without going into folders. The abort check runs once per item, but no EventDo call is made
    ''' here.
    ''' </summary>
    Public Sub GetAllFilesToCollectionNoRecurse(ByVal SearchSelected As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()

        Helper.cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                Else
                    Helper.cFoldersCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                End If
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

            Next
        Else

            'all
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then
                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                Else
                    Helper.cFoldersCol.Add(explorerBrowser.Items(i).ParsingName)
                End If
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gathers folder paths only: every subfolder at any depth below each selected (or listed)
    ''' folder, preceded by the folder itself when IncludeTop is True. Plain files are ignored and
    ''' Helper.cFilesCol is left untouched. Folder A with A\B and A\B\C gives {A\B, A\B\C}, or {A,
    ''' A\B, A\B\C} with IncludeTop.
    ''' </summary>
    Public Sub GetAllFoldersToCollectionRecurse(ByVal SearchSelected As Boolean, Optional ByVal IncludeTop As Boolean = False)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then   ' go recursive
                    If IncludeTop Then Helper.cFoldersCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(explorerBrowser.SelectedItems(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories, New String() {})

                        Helper.cFoldersCol.Add(item)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                End If
            Next
        Else
            'all
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then   ' go recursive
                    If IncludeTop Then Helper.cFoldersCol.Add(explorerBrowser.Items(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(explorerBrowser.Items(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories, New String() {})


                        Helper.cFoldersCol.Add(item)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gathers file paths only into Helper.cFilesCol: every file at any depth below each selected
    ''' (or listed) folder, plus the plain items themselves unless GetOnlyFromSelFolders is True.
    ''' cFoldersCol is not touched. Folder A holding x.txt, together with the file z.txt, gives
    ''' {A\x.txt, z.txt}, or {A\x.txt} when GetOnlyFromSelFolders is True.
    ''' </summary>
    Public Sub GetAllOnlyFilesToCollectionRecurse(ByVal SearchSelected As Boolean, ByVal GetOnlyFromSelFolders As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then   ' go recursive

                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories, New String() {})


                        Helper.cFilesCol.Add(item)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        Else

            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then   ' go recursive

                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.Items(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories, New String() {})


                        Helper.cFilesCol.Add(item)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    End If


                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same selection rules as GetAllOnlyFilesToCollectionRecurse, but Helper.cFilesCol receives
    ''' ShellFileInfo objects from ToShellFileInfo instead of path strings, so readers of the list
    ''' must expect that type after this call. A .zip or .tar item is marked as both folder and zip
    ''' and is not expanded: it is treated like a plain file and skipped when GetOnlyFromSelFolders
    ''' is True.
    ''' </summary>
    Public Sub GetAllOnlyFilesToCollectionRecurse_ShellObject(ByVal SearchSelected As Boolean, ByVal GetOnlyFromSelFolders As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.SelectedItems(i).ParsingName)
                Dim sho As Helper.ShellFileInfo = ToShellFileInfo(shel)

                If sho.IsFolder And Not sho.IsZip Then   ' go recursive

                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(sho.Path, FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        ' shel and sho are reused for each file found; this is safe because
                        ' GetFiles already received the folder's path before the loop began.
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)
                        Helper.cFilesCol.Add(sho)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else

                    If Not GetOnlyFromSelFolders Then
                        Helper.cFilesCol.Add(sho)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        Else


            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.Items(i).ParsingName)
                Dim sho As Helper.ShellFileInfo = ToShellFileInfo(shel)

                If sho.IsFolder And Not sho.IsZip Then

                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetFiles(sho.Path, FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)
                        Helper.cFilesCol.Add(sho)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next

                Else

                    If Not GetOnlyFromSelFolders Then
                        Helper.cFilesCol.Add(sho)
                        EventDo()
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Puts only the non-folder items of the selection, or of the whole listing, into
    ''' Helper.cFilesCol, with no descent into folders and no abort check inside the loop.
    ''' </summary>
    Public Sub GetAllOnlyFilesToCollectionNoRecurse(ByVal SearchSelected As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                End If
            Next
        Else
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then
                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Folder counterpart of the method above: only folder items, not expanded, go into
    ''' Helper.cFoldersCol.
    ''' </summary>
    Public Sub GetAllFoldersToCollectionNoRecurse(ByVal SearchSelected As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                    Helper.cFoldersCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                End If
            Next
        Else
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then
                    Helper.cFoldersCol.Add(explorerBrowser.Items(i).ParsingName)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Keeps non-folder items whose extension occurs anywhere in Wildcards, ignoring case. With
    ''' Wildcards '*.jpg;*.png', photo.PNG gives '.PNG', which is found in the text, so it is added.
    ''' An item with no extension gives an empty string, which InStr finds at position 1 in any
    ''' non-empty Wildcards, so such items are always added.
    ''' </summary>
    Public Sub GetFilesToCollectionNoRecurseWildcards(ByVal SearchSelected As Boolean, ByVal Wildcards As String)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                    If InStr(Wildcards, IO.Path.GetExtension(explorerBrowser.SelectedItems(i).ParsingName), CompareMethod.Text) > 0 Then
                        Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    End If
                End If
            Next
        Else
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not Folders.IsFolder(explorerBrowser.Items(i).ParsingName) Then
                    If InStr(Wildcards, IO.Path.GetExtension(explorerBrowser.Items(i).ParsingName), CompareMethod.Text) > 0 Then
                        Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                    End If
                End If
            Next
        End If

    End Sub

    Public Sub GetAllOnlyFilesAsIsNoRecurseChecked()

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

    End Sub

    ''' <summary>
    ''' Copies the selected (or all listed) items into Helper.cFilesCol as they are, with folders
    ''' included and not expanded. With CheckPermissions True, the action log is cleared first and
    ''' an item is kept only if CheckActionStatus accepts it for the method in Akcja, given the
    ''' item's folder flag; Deleting uses this to filter what it deletes. EventDo runs before each
    ''' item, and an Aborted response stops the scan.
    ''' </summary>
    Public Sub GetAllFilesAsIsNoRecurse(ByVal SearchSelected As Boolean, Optional ByVal CheckPermissions As Boolean = False, Optional ByVal Akcja As Files.Action.pribenixCopyMethod = Files.Action.pribenixCopyMethod.sNone)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If CheckPermissions Then Files.Action.ActionLogTable.Rows.Clear()

        If SearchSelected Then
            Dim i As Integer
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                EventDo()
                If CheckPermissions Then
                    If Files.Action.CheckActionStatus(explorerBrowser.SelectedItems(i).ParsingName, Akcja, Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName)) Then
                        Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    End If
                Else
                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
            Next
        Else
            'all
            Dim i As Integer
            For i = 0 To explorerBrowser.Items.Count - 1
                EventDo()
                If CheckPermissions Then
                    If Files.Action.CheckActionStatus(explorerBrowser.Items(i).ParsingName, Akcja, Folders.IsFolder(explorerBrowser.Items(i).ParsingName)) Then
                        Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                    End If
                Else
                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                End If

                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
            Next
        End If

    End Sub

    ''' <summary>
    ''' Flattens the selection, or every listed item, into Helper.cFilesCol with folders and files
    ''' mixed. For each folder it adds the folder itself, then every subfolder at any depth, then
    ''' every file at any depth; plain files are added as is. Folder A holding x.txt and B\y.txt
    ''' gives A and A\B, then A\x.txt and A\B\y.txt. Helper.cFoldersCol is not used.
    ''' </summary>
    Public Sub GetAllFilesAsIsRecurse(ByVal SearchSelected As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer

            For i = 0 To explorerBrowser.SelectedItems.Count - 1

                If (Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName)) Then   ' go recursive

                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(explorerBrowser.SelectedItems(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        EventDo()
                        Helper.cFilesCol.Add(item)

                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        EventDo()
                        Helper.cFilesCol.Add(item)

                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next

                Else
                    Helper.cFilesCol.Add(explorerBrowser.SelectedItems(i).ParsingName)
                    EventDo()
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else

            Dim i As Integer

            For i = 0 To explorerBrowser.Items.Count - 1

                If (Folders.IsFolder(explorerBrowser.Items(i).ParsingName)) Then   ' go recursive

                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(explorerBrowser.Items(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})

                        EventDo()
                        Helper.cFilesCol.Add(item)
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each item In My.Computer.FileSystem.GetFiles(explorerBrowser.Items(i).ParsingName, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})

                        EventDo()
                        Helper.cFilesCol.Add(item)
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next
                Else
                    Helper.cFilesCol.Add(explorerBrowser.Items(i).ParsingName)
                    EventDo()
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same order and contents as GetAllFilesAsIsRecurse, but as ShellFileInfo objects, and a .zip
    ''' or .tar item is added once without being expanded.
    ''' </summary>
    Public Sub GetAllFilesAsIsRecurse_ShellObject(ByVal SearchSelected As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        Helper.cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)

        If SearchSelected Then
            Dim i As Integer

            For i = 0 To explorerBrowser.SelectedItems.Count - 1

                Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.SelectedItems(i).ParsingName)
                Dim sho As Helper.ShellFileInfo = ToShellFileInfo(shel)

                If Not sho.IsZip And sho.IsFolder Then   ' go recursive

                    Helper.cFilesCol.Add(sho)
                    ' The folder path is saved before the loops because sho is overwritten with
                    ' each item found, and the second loop still needs the top folder.
                    Dim topPath As String = sho.Path
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(topPath, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)

                        EventDo()
                        Helper.cFilesCol.Add(sho)

                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next
                    For Each item In My.Computer.FileSystem.GetFiles(topPath, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)
                        EventDo()
                        Helper.cFilesCol.Add(sho)

                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next

                Else

                    Helper.cFilesCol.Add(sho)
                    EventDo()
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else

            Dim i As Integer

            For i = 0 To explorerBrowser.Items.Count - 1
                Dim shel As ShellObject = ShellObject.FromParsingName(explorerBrowser.Items(i).ParsingName)
                Dim sho As Helper.ShellFileInfo = ToShellFileInfo(shel)

                If Not sho.IsZip And sho.IsFolder Then   ' go recursive

                    Helper.cFilesCol.Add(sho)
                    Dim topPath As String = sho.Path
                    Dim item As String
                    For Each item In My.Computer.FileSystem.GetDirectories(topPath, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)
                        EventDo()
                        Helper.cFilesCol.Add(sho)
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each item In My.Computer.FileSystem.GetFiles(topPath, _
                                FileIO.SearchOption.SearchAllSubDirectories, New String() {})
                        shel = ShellObject.FromParsingName(item)
                        sho = ToShellFileInfo(shel)
                        EventDo()
                        Helper.cFilesCol.Add(sho)
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

                    Next
                Else
                    Helper.cFilesCol.Add(sho)
                    EventDo()
                    If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If

    End Sub

    Public Sub GetCheckedFolders()

        On Error Resume Next

        Helper.cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)


    End Sub

    ''' <summary>
    ''' Raised once for each listed entry by ListingFiles and ListingFolderItems, with the entry's
    ''' full path; IsFolder is True only for selected folders sent by ListingFolderItems.
    ''' </summary>
    Public Event ListFiles(ByVal FileName As String, ByVal IsFolder As Boolean)

    ''' <summary>
    ''' Sends file paths to the host through ListFiles, between ProgresOn and ProgresOff. With
    ''' SelectedTylko, each selected file is sent, and each selected folder adds its own direct
    ''' files but not those of its subfolders. Otherwise the direct files of the current folder are
    ''' sent. Folders themselves are not sent. Every run ends with ProgresOff, a Success notice and
    ''' ScanResponse set back to Accepted, aborted or not.
    ''' </summary>
    Public Sub ListingFiles(ByVal SelectedTylko As Boolean)

        On Error Resume Next

        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted

        ' Unlike the collection methods, which send an empty string, ListingItems here carries the
        ' current path.
        RaiseEvent Connection(Connections.ListingItems, FolderPathName, 0)
        RaiseEvent Connection(Connections.ProgresOn, FolderPathName, 0)

        If SelectedTylko Then
            Dim i As Integer

            For i = 0 To explorerBrowser.SelectedItems.Count - 1

                EventDo()
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit For

                If Not Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                    RaiseEvent ListFiles(explorerBrowser.SelectedItems(i).ParsingName, False)
                Else
                    Dim drc As New IO.DirectoryInfo(explorerBrowser.SelectedItems(i).ParsingName)
                    Dim t As IO.FileInfo
                    For Each t In drc.GetFiles
                        EventDo()
                        ' GoTo leaves both loops at once; Exit For here would end only the inner
                        ' loop, and the outer loop would go on to the next selected item.
                        If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then GoTo ListingDone
                        RaiseEvent ListFiles(t.FullName, False)

                    Next
                End If
            Next

        Else
            Dim drc As New IO.DirectoryInfo(LastShellInfo.ParsingName)
            Dim t As IO.FileInfo
            For Each t In drc.GetFiles
                EventDo()
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit For
                RaiseEvent ListFiles(t.FullName, False)

            Next
        End If
ListingDone:
        RaiseEvent Connection(Connections.ProgresOff, "", 0)
        RaiseEvent Informacja(BarInfoTypes.Success, "", "")
        ' Reset so that an abort during this listing does not end the next scan early.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted

    End Sub

    ''' <summary>
    ''' Sends each selected item through ListFiles with its folder flag, without looking inside
    ''' folders. ScanResponse is not reset first, so an Aborted value left by an earlier scan stops
    ''' this one before the first item.
    ''' </summary>
    Public Sub ListingFolderItems(ByVal SelectedTylko As Boolean)

        On Error Resume Next

        RaiseEvent Connection(Connections.ListingItems, "", 0)
        Dim i As Integer

        For i = 0 To explorerBrowser.SelectedItems.Count - 1

            If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Sub

            If Not Folders.IsFolder(explorerBrowser.SelectedItems(i).ParsingName) Then
                RaiseEvent ListFiles(explorerBrowser.SelectedItems(i).ParsingName, False)
            Else
                RaiseEvent ListFiles(explorerBrowser.SelectedItems(i).ParsingName, True)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Builds the program's ShellFileInfo record from a shell item: path, the folder, zip, hidden,
    ''' system and disk flags, type text, display name, a .NET info object in Data2, attributes, and
    ''' an icon index in Data1. Any step that fails is skipped, and its field keeps its default
    ''' value.
    ''' </summary>
    Private Function ToShellFileInfo(ByVal she As ShellObject) As Helper.ShellFileInfo

        On Error Resume Next

        Dim shel As New Helper.ShellFileInfo
        shel.Path = she.ParsingName
        shel.Pidl = IntPtr.Zero

        ' A name with an extension is checked for .zip and .tar first; these count as folders with
        ' IsZip set. Any other name, including a folder such as 'v1.2', falls back to the
        ' Directory attribute.
        If IO.Path.HasExtension(she.ParsingName) Then

            Select Case she.Properties.System.FileExtension.Value.ToLower
                Case ".zip", ".tar"
                    shel.IsFolder = True
                    shel.IsZip = True
                Case Else
                    shel.IsFolder = CBool(she.Properties.System.FileAttributes.Value And IO.FileAttributes.Directory)
            End Select
        Else
            shel.IsFolder = CBool(she.Properties.System.FileAttributes.Value And IO.FileAttributes.Directory)

        End If
        shel.IsHidden = CBool(she.Properties.System.FileAttributes.Value And IO.FileAttributes.Hidden)
        shel.SystemFile = CBool(she.Properties.System.FileAttributes.Value And IO.FileAttributes.System)

        ' A drive root is recognized by its form alone: 'C:\' is three characters ending in ':\',
        ' so it becomes a disk, while 'C:\Docs' does not.
        If shel.Path.Length = 3 AndAlso shel.Path.EndsWith(":\") Then
            shel.IsDisk = True

        End If


        shel.Data3 = she.Properties.System.ItemTypeText.Value
        shel.DisplayName = she.Name

        ' Data2 holds a DriveInfo, a DirectoryInfo or a FileInfo depending on the kind, so readers
        ' must check its type; a .zip or .tar gets a DirectoryInfo because it was marked as a
        ' folder. Disks take Device as their Attribute instead of reading attributes.
        If shel.IsDisk Then
            Dim Drive As New IO.DriveInfo(shel.Path)
            shel.Data2 = Drive
            shel.Attribute = IO.FileAttributes.Device
            If Drive.IsReady Then
                shel.DisplayName = she.Name
                SystemProcs.SystemImageListManager.IconIndexFromFileAttr(shel.Path, True)

            End If

        ElseIf shel.IsFolder Then
            Dim Folder As New IO.DirectoryInfo(shel.Path)
            shel.Data2 = Folder
            shel.Attribute = Folder.Attributes
        Else


            Dim FileI As New IO.FileInfo(shel.Path)
            shel.Data2 = FileI
            shel.Attribute = FileI.Attributes
        End If
        ' The icon index is looked up in the system image list by path for every kind of item.
        shel.Data1 = SystemProcs.SystemImageListManager.IconIndexFromFileAttr(shel.Path, True)
        Return shel
    End Function

    ''' <summary>
    ''' Records each finished navigation as the current location and tells the host. A virtual
    ''' location whose parsing name starts with '::{', such as Computer, is reported by its display
    ''' name rather than that GUID path, and file-system folders are reported by path. Data2 is -1
    ''' for these messages.
    ''' </summary>
    Private Sub explorerBrowser_NavigationComplete(ByVal sender As Object, ByVal e As Microsoft.WindowsAPICodePack.Controls.NavigationCompleteEventArgs) Handles explorerBrowser.NavigationComplete

        On Error Resume Next

        LastShellInfo = e.NewLocation

        If e.NewLocation.ParsingName.StartsWith("::{") Then
            RaiseEvent Connection(Connections.AfterFolderChanged, e.NewLocation.Name, -1)
        Else
            RaiseEvent Connection(Connections.AfterFolderChanged, e.NewLocation.ParsingName, -1)
        End If
    End Sub

    ''' <summary>
    ''' Every selection change raises GetGui. NowSource follows only while LetsGo is True and
    ''' carries the first selected item in view order, or Nothing.
    ''' </summary>
    Private Sub explorerBrowser_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.SelectionChanged

        On Error Resume Next

        RaiseEvent GetGui()

        If LetsGo Then
            RaiseEvent NowSource(False, CurrentSelectedShellInfo)
        End If

    End Sub

    ''' <summary>
    ''' Runs once the view has finished listing the location, so DriveInfoStat counts the complete
    ''' set of items.
    ''' </summary>
    Private Sub explorerBrowser_ViewEnumerationComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.ViewEnumerationComplete
        DriveInfoStat()
    End Sub

    Private Sub explorerBrowser_ViewSelectedItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.ViewSelectedItemChanged

    End Sub

    Private UseExtensionFiltr As Boolean
    Private CheckFloppies As Boolean
    Private BeingEdited As Boolean
    Private UsePhraseFiltr As Boolean
    Public ShowSystemFiles As Boolean
    Public ShowHiddenFiles As Boolean
    Public ShowFiles As Boolean
    Public ShowFolders As Boolean
    Public ShowArchives As Boolean
    Public NotAllowFoldersChange As Boolean

    Private FiltowanieExt As String

    Private FiltowaniePhrase As String

End Class
