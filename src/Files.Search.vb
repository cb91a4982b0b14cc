' Fills the shared cFilesCol collection, either through a recursive FileSearchers search or from a
' string array. Each entry point clears the collection first, so it holds only the latest results,
' and the searches raise status 49 when nothing was found.
Option Compare Text
Imports System.Collections.Specialized.StringCollection
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper
Partial Public Class Files
    Public Class Search
        ''' <summary>
        ''' Runs a recursive FileSearchers search for Wildkard under FolderToSearchIn in files-only
        ''' collection mode. With PerformCheckIfIsFoder, a path that is not a folder raises warning
        ''' 6 and nothing is searched.
        ''' </summary>
        Public Shared Sub GetAllOnlyFilesToCollectionRecurse(ByVal FolderToSearchIn As String, ByVal PerformCheckIfIsFoder As Boolean, _
           Optional ByVal Wildkard As String = "*.*")
            On Error Resume Next
            cFilesCol.Clear()
            If PerformCheckIfIsFoder Then
                If Folders.IsFolder(FolderToSearchIn) = False Then RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Warning, 6, 3, 0, "", "", "", "", 0, 0) : Exit Sub
            End If
            RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Instatus, 93, 0, 0, "", "", "", "", 0, 0)
            Dim prFFilesOnlySimple As New FileSearchers
            prFFilesOnlySimple.Init(Wildkard, FolderToSearchIn, True, _
                                    FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection, False, False)
            prFFilesOnlySimple.FindFiles(True)

            prFFilesOnlySimple = Nothing
            If cFilesCol.Count = 0 Then RaiseMyEvent(Messkeys.General, ConnectionTypes.Instatus, 49, FolderToSearchIn, 0, "", "", "", "", 0, 0)
        End Sub
        ''' <summary>
        ''' Replaces the contents of cFilesCol with the array items, in order.
        ''' </summary>
        Public Shared Sub FeedFilesToCollectionFromArray(ByVal vAry() As String)
            On Error Resume Next
            cFilesCol.Clear()
            Dim i As Integer
            For i = 0 To vAry.Length - 1
                cFilesCol.Add(vAry(i))
            Next i
        End Sub

        ''' <summary>
        ''' Follows the same flow as GetAllOnlyFilesToCollectionRecurse in specific-files mode; the
        ''' wanted name is put in ActionState.ReturnString, since Init receives only the "*.*"
        ''' pattern.
        ''' </summary>
        Public Shared Sub GetAllOnlySpecificFileToCollectionRecurse(ByVal FolderToSearchIn As String, ByVal PerformCheckIfIsFoder As Boolean, _
           ByVal FileToLookFor As String)
            On Error Resume Next
            cFilesCol.Clear()
            If PerformCheckIfIsFoder Then
                If Folders.IsFolder(FolderToSearchIn) = False Then RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Warning, 6, 3, 0, "", "", "", "", 0, 0) : Exit Sub
            End If
            RaiseMyEvent(Messkeys.Browser, ConnectionTypes.Instatus, 93, 0, 0, "", "", "", "", 0, 0)
            Dim prSFFilesOnlySimple As New FileSearchers
            ActionState.ReturnString = FileToLookFor
            prSFFilesOnlySimple.Init("*.*", FolderToSearchIn, True, _
                                     FileSearchers.EFileFinderOutputStyle.FillSpecificFilesOnlyCollection, False, False)
            prSFFilesOnlySimple.FindFiles(True)

            prSFFilesOnlySimple = Nothing
            If cFilesCol.Count = 0 Then RaiseMyEvent(Messkeys.General, ConnectionTypes.Instatus, 49, FolderToSearchIn, 0, "", "", "", "", 0, 0)
        End Sub
    End Class
End Class
