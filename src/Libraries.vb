Option Compare Text
Option Strict On
Imports Microsoft.WindowsAPICodePack.Shell
Imports PRIBENIXCommon.Helper.Messkeys
Imports PRIBENIXCommon.Helper.ConnectionTypes
Imports PRIBENIXCommon.Helper
Imports System.IO
Imports PRIBENIXCommon.SoftFunctions
Imports PRIBENIXCommon.DataRoutines
Imports Microsoft.VisualBasic.FileIO.FileSystem

''' <summary>
''' Wraps Windows shell libraries: reading a library's default save folder, adding or removing
''' folders, creating, deleting and managing libraries, and reporting outcomes through RaiseMyEvent.
''' </summary>
Public Class Libraries
    Public Function GetDefaultSaveLocation(vLibraryPath As String) As String
        ' Any failure, such as a name that does not load, skips the remaining lines, so the
        ' function returns Nothing instead of throwing.
        On Error Resume Next
        Dim [Lib] As ShellLibrary
        [Lib] = ShellLibrary.Load(GetLibName(vLibraryPath), False)
        GetDefaultSaveLocation = [Lib].DefaultSaveFolder
        [Lib].Close()
    End Function
    ''' <summary>
    ''' Adds each path held in cFoldersCol to the library named by vLibraryPath and returns False
    ''' only if an exception occurred.
    ''' </summary>
    Public Function AddFolder(vLibraryPath As String) As Boolean
        Dim UnableAdd As Boolean
        Dim LibName As String, TmpString As String = ""
        Dim [Lib] As ShellLibrary
        Dim i As Integer

        Try
            LibName = GetLibName(vLibraryPath)

            [Lib] = ShellLibrary.Load(LibName, False)
            For i = 1 To cFoldersCol.Count
                TmpString = CStr(cFoldersCol(i))
                ' Paths already in the library are skipped, so running it twice adds nothing new.
                If [Lib].Contains(TmpString) = False Then [Lib].Add(TmpString)
            Next
            [Lib].Close()
        Catch Ex As Exception
            UnableAdd = True
            RaiseMyEvent(Messkeys.Application, ConnectionTypes.Status, SI(Messkeys.Application, 74), Ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            ' The success event carries only the last folder processed, or an empty string when
            ' cFoldersCol is empty.
            If UnableAdd = False Then RaiseMyEvent(Messkeys.Application, ConnectionTypes.System, SI(Messkeys.Folder, 104), TmpString, 0, "", "", "", "", 0, 0)
        End Try
        Return UnableAdd = False
    End Function
    ''' <summary>
    ''' Removes from the library the folders that hold the items in cFilesCol; the result is False
    ''' if any single removal failed or an exception occurred.
    ''' </summary>
    Public Function DeleteFolderFromLibrary(vLibraryPath As String) As Boolean
        Dim UnableDelete As Boolean
        Dim TmpString As String = ""
        Dim TmpList As ArrayList
        Dim LibName As String
        Dim [Lib] As ShellLibrary
        Dim i As Integer
        Try
            ' Paths outside the Libraries known folder are refused before loading anything; the
            ' Finally block still runs but raises no success event.
            If IsLibraryPath(vLibraryPath) = False Then
                Message(Messkeys.Folder, 103, 0, 0, MsgBoxStyle.Exclamation, 0)
                UnableDelete = True
                Return False
            End If
            RaiseMyEvent(Messkeys.Application, ConnectionTypes.Status, SI(Messkeys.Library, 89), 0, 0, "", "", "", "", 0, 0)
            LibName = GetLibName(vLibraryPath)

            [Lib] = ShellLibrary.Load(LibName, False)
            TmpList = New ArrayList
            For i = 1 To cFilesCol.Count
                ' Items may be ShellFileInfo objects or plain path strings.
                TmpString = If(TypeOf cFilesCol(i) Is ShellFileInfo, CType(cFilesCol(i), ShellFileInfo).Path, CStr(cFilesCol(i)))
                ' A file is replaced by its parent folder, so C:\A\x.txt and C:\A\y.txt both give
                ' C:\A, and TmpList lets only the first cause a Remove.
                If Folders.IsFolder(TmpString) = False Then TmpString = My.Computer.FileSystem.GetParentPath(TmpString)
                If TmpList.Contains(TmpString) = False Then
                    ' Or keeps a failure sticky while the loop goes on to try the remaining
                    ' folders.
                    UnableDelete = UnableDelete Or ([Lib].Remove(TmpString) = False)
                    TmpList.Add(TmpString)
                End If
            Next
            [Lib].Close()
            TmpList = Nothing

        Catch Ex As Exception
            UnableDelete = True
            ' The message names the item being handled when the exception happened.
            RaiseMyEvent(Messkeys.Application, ConnectionTypes.FileSystem, SI(Messkeys.Library, 3) & " - " & Path.GetFileName(TmpString), Ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If UnableDelete = False Then RaiseMyEvent(Messkeys.Application, ConnectionTypes.System, SI(Messkeys.General, 134), 0, 0, "", "", "", "", 0, 0)
        End Try
        Return UnableDelete = False
    End Function
    Public Shared Function IsLibraryPath(vPath As String) As Boolean
        On Error Resume Next
        ' A null vPath raises an error that is skipped, so the result stays False.
        If vPath.StartsWith(KnownFolders.Libraries.Path) = True Then IsLibraryPath = True
    End Function
    Public Shared Function GetLibraryPath() As String
        On Error Resume Next
        Return KnownFolders.Libraries.Path
    End Function
    Public Function CreateLibrary() As Boolean
        Dim LibName As String = ""
        Dim UnableCreate As Boolean
        Dim [Lib] As ShellLibrary

        ' Cancelling the dialog returns False with no event raised.
        SetInputDialog(SoftName, SI(Messkeys.Library, 168), "", False, 0, 0)
        If InputDialogSet.Accepted = True Then
            LibName = InputDialogSet.UserAnswer
        Else
            Return False
        End If
        Try
            [Lib] = New ShellLibrary(LibName, False)
            ' The new library is pinned so it shows in the navigation pane.
            [Lib].IsPinnedToNavigationPane = True
            [Lib].Close()
        Catch Ex As Exception
            UnableCreate = True
            RaiseMyEvent(Messkeys.Application, ConnectionTypes.FileSystem, SI(Messkeys.General, 11), Ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If UnableCreate = False Then RaiseMyEvent(Messkeys.Application, ConnectionTypes.System, SI(Messkeys.Library, 166), LibName, 0, "", "", "", "", 0, 0)
        End Try
        Return UnableCreate = False
    End Function
    Public Function DeleteLibrary(SelectedLib As ShellFileInfo) As Boolean
        Dim LibName, LibPath As String
        Dim UnableDelete As Boolean
        LibName = GetLibName(SelectedLib.Path)

        ' Option Compare Text makes these names match regardless of case; the built-in library
        ' names get an extra warning before confirmation.
        Select Case LibName
            Case "Music", "Audio", "Video", "Documents", "Pictures"
                If Message(Messkeys.Library, 170, 169, LibName, vbQuestion Or vbYesNo Or vbDefaultButton2, 0) = vbNo Then Return False
            Case Else
                If Message(Messkeys.Library, 169, LibName, 0, vbQuestion Or vbYesNo Or vbDefaultButton2, 0) = vbNo Then Return False
        End Select
        Try
            ' The library is removed by deleting its .library-ms file directly from the Libraries
            ' folder. File.Delete does not throw for a missing file, so a nonexistent library
            ' still reports success.
            LibPath = Path.Combine(KnownFolders.Libraries.Path, LibName & ".library-ms")
            File.Delete(LibPath)
        Catch Ex As Exception
            UnableDelete = True
            RaiseMyEvent(Messkeys.Application, ConnectionTypes.FileSystem, SI(Messkeys.General, 11), Ex.Message, 0, "", "", "", "", 0, 0)
        Finally
            If UnableDelete = False Then RaiseMyEvent(Messkeys.Application, ConnectionTypes.System, SI(Messkeys.Library, 167), LibName, 0, "", "", "", "", 0, 0)
        End Try
        Return UnableDelete = False
    End Function

    Public Sub ShowUI(vPath As String)
        On Error Resume Next
        Dim LibName As String
        LibName = GetLibName(vPath)
        ' The library name is passed as both the library to manage and the dialog title, with
        ' ProcessorHwnd as owner.
        ShellLibrary.ShowManageLibraryUI(LibName, ProcessorHwnd, LibName, "", True)
    End Sub


    Private Function GetLibName(vPath As String) As String
        On Error Resume Next
        Dim LibPath As String

        ' Example: Libraries.Path & "\Music.library-ms" becomes "library-ms\Music.library-ms",
        ' then "library-msMusic.library-ms" once separators are stripped. Stripping also joins any
        ' deeper path segments into one string.
        LibPath = "library-ms" & vPath.Replace(KnownFolders.Libraries.Path, "")
        LibPath = LibPath.Replace("\", "").Replace("/", "")
        ' The "library-ms" prefix added above guarantees the opening marker is present for
        ' BetweenChars.
        Return BetweenChars(LibPath, "library-ms", ".library-ms")

    End Function

End Class
