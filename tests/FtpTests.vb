Imports System.Net
Imports System.Net.Sockets
Imports GaltaRel

''' <summary>
''' The FTP client (FTPServer) against a real FTP server from Debian's python3-pyftpdlib, started
''' for each test on a free port of 127.0.0.1 and serving a fresh folder.
''' </summary>
Public Class FtpTests
    Implements IDisposable
    ''' <summary>
    ''' Root is the folder the server serves, and Here is the local side of transfers.
    ''' </summary>
    Private ReadOnly Root As New TempFolder, Here As New TempFolder
    Private ReadOnly Server As Process
    Private ReadOnly Ftp As New FTPServer
    ''' <summary>
    ''' Events arrive on the client's threads as well as the test's, so writers go through Note's
    ''' lock.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)

    Public Sub New()
        ' Port 0 makes the system pick a free port; the listener is stopped so the server can bind
        ' that port.
        Dim L As New TcpListener(IPAddress.Loopback, 0)
        L.Start() : Ftp.RemotePort = CType(L.LocalEndpoint, IPEndPoint).Port : L.Stop()
        ' The arguments give pyftpdlib its interface, port, write permission, user, password and
        ' served folder. The output is redirected and read asynchronously so the server never
        ' blocks on a full pipe.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -u tester -P secret -d ""{1}""", Ftp.RemotePort, Root.Path)) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        Server.BeginErrorReadLine() : Server.BeginOutputReadLine()
        ' The loop polls up to 100 times, 100 ms apart (about 10 s), until the server accepts a
        ' connection; if it never does, the tests fail at their first command.
        For I = 1 To 100
            Try
                Call New TcpClient("127.0.0.1", Ftp.RemotePort).Close()
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
        Ftp.RemoteHost = "127.0.0.1" : Ftp.RemoteUser = "tester" : Ftp.RemotePassword = "secret"
        ' Client events are recorded by their enum names, such as "Connected" and "ListingReady".
        AddHandler Ftp.Connection, Sub(ID, Dane) Note(ID.ToString)
        AddHandler Helper.Connection, AddressOf OnHelper
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Helper.Connection, AddressOf OnHelper
        ' AServerThatGoesAwayEndsCommandsWithoutAHang kills the server itself, hence the check,
        ' and the wait is capped at 5 s.
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit(5000)
        Root.Dispose() : Here.Dispose()
    End Sub

    Private Sub OnHelper(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        ' Only errors are kept, trimmed and prefixed with "Error ", which
        ' RefusedCommandsRaiseTheServersText compares against.
        If ID = PRIBENIXCommon.Helper.ConnectionTypes.Errors Then Note("Error " & PlainText.Trim)
    End Sub

    Private Sub Note(ByVal What As String)
        SyncLock Seen
            Seen.Add(What)
        End SyncLock
    End Sub

    ''' <summary>Runs a job on another thread; it must end within 20 seconds.</summary>
    Private Sub Run(ByVal Job As Action)
        ' Wait returns False on timeout, which fails the assert; an exception thrown inside the
        ' job comes out of Wait instead.
        Assert.True(Threading.Tasks.Task.Run(Job).Wait(20000), "the job hangs")
    End Sub

    Private Sub WaitFor(ByVal What As String)
        ' The loop polls up to 200 times, 50 ms apart (10 s), taking the lock for each check; the
        ' final Contains fails with the list shown.
        For I = 1 To 200
            SyncLock Seen
                If Seen.Contains(What) Then Exit Sub
            End SyncLock
            Threading.Thread.Sleep(50)
        Next
        Assert.Contains(What, Seen)
    End Sub

    Private Function Remote(ByVal Name As String, Optional ByVal Data() As Byte = Nothing) As String
        Dim P = IO.Path.Combine(Root.Path, Name)
        ' Without Data, only the path inside the served folder is returned, so tests use this both
        ' to seed files and to inspect them.
        If Data IsNot Nothing Then IO.File.WriteAllBytes(P, Data)
        Return P
    End Function

    Private Shared Function Bytes(ByVal Count As Integer) As Byte()
        Dim B(Count - 1) As Byte
        ' Positions 0, 7, 14 and so on hold 13 and the next ones hold 10, so Bytes(9) is
        ' 13,10,2,3,4,5,6,13,10; any rewriting of line ends in transit changes the data.
        For I = 0 To Count - 1 : B(I) = CByte(If(I Mod 7 = 0, 13, If(I Mod 7 = 1, 10, I Mod 251))) : Next
        Return B
    End Function

    Private Sub Connect()
        Run(Sub() Ftp.ConnectToServer())
        WaitFor("ListingReady")
        Assert.True(Ftp.ServerStatuses.LoggedIN)
        ' Clearing after login leaves only the events of the test's own commands.
        Seen.Clear()
    End Sub

    <Theory, InlineData(FTPServer.ConnectionModeEnums.Synch), InlineData(FTPServer.ConnectionModeEnums.Asynch)>
    Public Sub ConnectLogsInAndListsTheFolder(ByVal Mode As FTPServer.ConnectionModeEnums)
        Remote("a.txt", Bytes(5))
        Ftp.ServerStatuses.ConnectionMode = Mode
        Run(Sub() Ftp.ConnectToServer())
        WaitFor("ListingReady")
        Assert.True(Ftp.ServerStatuses.LoggedIN)
        Assert.Equal("a.txt", Ftp.FilesList.Single.Text)
        ' "Connected" must come before the listing's event.
        Assert.Equal("Connected", Seen(0))
    End Sub

    <Fact>
    Public Sub ServerDirAndGoUpListEveryEntryWithSizeAndDate()
        For I = 1 To 30
            ' The sizes run from 1 to 30 bytes, so file number 30 must show 30.
            Remote("a long enough file name number " & I & ".txt", Bytes(I))
        Next
        ' One old date and one from today cover both date forms a Unix-style listing uses, a year
        ' or a time of day.
        IO.File.SetLastWriteTime(Remote("old.txt", Bytes(3)), New Date(2020, 1, 5))
        Dim Stamp As Date = Date.UtcNow.Date.AddHours(22).AddMinutes(8)
        IO.File.SetLastWriteTimeUtc(Remote("a long enough file name number 30.txt"), Stamp)
        IO.Directory.CreateDirectory(Remote("sub"))
        Remote("sub/inner.bin", Bytes(1))
        Connect()
        Run(Sub() Ftp.ServerDir("/sub"))
        Assert.Equal("inner.bin", Ftp.FilesList.Single.Text)
        Run(Sub() Ftp.GoUp())
        ' ServerDir and GoUp each end with exactly one ListingReady.
        Assert.Equal({"ListingReady", "ListingReady"}, Seen)
        Assert.Equal("/", Ftp.RemotePath)
        Assert.Equal("sub", Ftp.DirsList.Single.Text)
        ' 30 numbered files plus old.txt; "sub" appears only in DirsList.
        Assert.Equal(31, Ftp.FilesList.Length)
        Dim Old = Ftp.FilesList.Single(Function(F) F.Text = "old.txt")
        ' SubItems(2) holds the date text, and the Tag's Data1 the size in bytes.
        Assert.Equal(New Date(2020, 1, 5), Date.Parse(Old.SubItems(2).Text))
        Assert.Equal(3L, CType(Old.Tag, Helper.ShellFileInfo).Data1)
        Dim Newest = Ftp.FilesList.Single(Function(F) F.Text = "a long enough file name number 30.txt")
        Assert.Equal(Stamp, Date.Parse(Newest.SubItems(2).Text))
        Assert.Equal(30L, CType(Newest.Tag, Helper.ShellFileInfo).Data1)
    End Sub

    <Theory, InlineData(0, False), InlineData(5000, False), InlineData(700, True)>
    Public Sub DownloadFilesGivesTheServersBytes(ByVal LocalBefore As Integer, ByVal ResumeIt As Boolean)
        Dim Data = Bytes(3000)
        Remote("data.bin", Data)
        Dim Local = Here.File("data.bin")
        ' In the three cases, either no local file exists, a longer 5000-byte file must end up
        ' exactly the server's 3000 bytes, or the first 700 bytes are already there and the
        ' resumed download appends the rest.
        If LocalBefore > 0 Then IO.File.WriteAllBytes(Local, If(ResumeIt, Data.Take(LocalBefore).ToArray, Bytes(LocalBefore)))
        Connect()
        Run(Sub() Ftp.DownloadFiles("data.bin", Local, ResumeIt, "data.bin"))
        Assert.Equal(Data, IO.File.ReadAllBytes(Local))
        Assert.Equal("TransferComplete", Seen.Last)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub UploadGivesTheLocalBytes(ByVal ResumeIt As Boolean)
        Dim Data = Bytes(3000)
        Dim Local = Here.File("up.bin")
        IO.File.WriteAllBytes(Local, Data)
        ' With resume, the server already holds the first 1200 bytes, and the upload must add the
        ' remaining 1800.
        If ResumeIt Then Remote("up.bin", Data.Take(1200).ToArray)
        Connect()
        If ResumeIt Then Run(Sub() Ftp.upload(Local, True)) Else Run(Sub() Ftp.upload(Local))
        Assert.Equal(Data, IO.File.ReadAllBytes(Remote("up.bin")))
        ' A successful upload raises neither client events nor errors.
        Assert.Empty(Seen)
    End Sub

    <Fact>
    Public Sub GetFileSizeGivesTheRemoteSize()
        Remote("a.txt", Bytes(1234))
        Connect()
        Assert.Equal(1234L, Ftp.GetFileSize("a.txt"))
    End Sub

    <Fact>
    Public Sub MkdirRenameDeleteRmdirChangeTheServersFolder()
        Remote("a.txt", Bytes(4))
        Connect()
        ' The order matters: the rename needs "made" to exist, and rmdir needs it emptied by the
        ' delete.
        Run(Sub() Ftp.mkdir("made"))
        Assert.True(IO.Directory.Exists(Remote("made")))
        Run(Sub() Ftp.renameRemoteFile("a.txt", "made/b.txt"))
        Assert.True(IO.File.Exists(Remote("made/b.txt")))
        Run(Sub() Ftp.deleteRemoteFile("made/b.txt"))
        Assert.False(IO.File.Exists(Remote("made/b.txt")))
        Run(Sub() Ftp.rmdir("made"))
        Assert.False(IO.Directory.Exists(Remote("made")))
        Assert.Empty(Seen)
    End Sub

    <Fact>
    Public Sub AbortStopsADownloadAndTheNextReplyStillMatches()
        ' 30,000,000 bytes keeps the transfer running when the first Downloading event arrives.
        Dim Data = Bytes(30000000)
        Remote("big.bin", Data)
        Dim Local = Here.File("big.bin")
        Connect()
        Dim Aborted As Boolean
        AddHandler Ftp.Connection, Sub(ID, Dane)
                                       ' Downloading can fire many times, so the flag limits the
                                       ' abort to one call.
                                       If ID = FTPServer.ConnectionEnums.Downloading AndAlso Not Aborted Then Aborted = True : Ftp.Abort()
                                   End Sub
        Run(Sub() Ftp.DownloadFiles("big.bin", Local, False, "big.bin"))
        Assert.True(New IO.FileInfo(Local).Length < Data.Length)
        ' After the abort, SIZE must get its own reply rather than one left over from the cut
        ' transfer.
        Assert.Equal(30000000L, Ftp.GetFileSize("big.bin"))
    End Sub

    <Theory, InlineData(FTPServer.ConnectionModeEnums.Synch), InlineData(FTPServer.ConnectionModeEnums.Asynch)>
    Public Sub DisconnectAndCloseEndTheSession(ByVal Mode As FTPServer.ConnectionModeEnums)
        Ftp.ServerStatuses.ConnectionMode = Mode
        Connect()
        Run(Sub() Ftp.Disconnect())
        WaitFor("Disconected")
        ' LoggedIN may turn False after the event, so the check waits up to 5 s.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Ftp.ServerStatuses.LoggedIN, 5000))
        Run(Sub() Ftp.close())
        ' After close, a command must end in ErrorOcurredStop instead of hanging.
        Run(Sub() Ftp.ServerDir("/"))
        Assert.Equal("ErrorOcurredStop", Seen.Last)
    End Sub

    <Fact>
    Public Sub AWrongPasswordEndsInErrorOcurredStop()
        Ftp.RemotePassword = "wrong"
        Run(Sub() Ftp.ConnectToServer())
        Assert.False(Ftp.ServerStatuses.LoggedIN)
        ' The exact order is the stop event first, then the server's refusal text through Helper.
        Assert.Equal({"Connected", "ErrorOcurredStop", "Error Authentication failed."}, Seen)
    End Sub

    <Fact>
    Public Sub AMissingRemoteFolderEndsInErrorOcurredStopAndKeepsTheListing()
        Remote("a.txt", Bytes(1))
        Connect()
        Run(Sub() Ftp.ServerDir("/missing"))
        Assert.Equal("ErrorOcurredStop", Seen.First)
        Assert.DoesNotContain("ListingReady", Seen)
        ' A failed change of folder leaves RemotePath and the listing as they were.
        Assert.Equal("/", Ftp.RemotePath)
        Assert.Equal("a.txt", Ftp.FilesList.Single.Text)
    End Sub

    <Fact>
    Public Sub ADownloadIntoAMissingLocalFolderEndsInErrorOcurredStop()
        Remote("a.txt", Bytes(3))
        Connect()
        Run(Sub() Ftp.DownloadFiles("a.txt", Here.File("none/a.txt"), False, "a.txt"))
        Assert.Equal("ErrorOcurredStop", Seen.First)
    End Sub

    <Fact>
    Public Sub AServerThatGoesAwayEndsCommandsWithoutAHang()
        Connect()
        ' Waiting for the exit ensures the server is gone before the next command.
        Server.Kill() : Server.WaitForExit()
        Run(Sub() Ftp.ServerDir("/"))
        Assert.Equal("ErrorOcurredStop", Seen.First)
        Seen.Clear()
        ' In Asynch mode, the failure is reported on another thread, hence WaitFor.
        Ftp.ServerStatuses.ConnectionMode = FTPServer.ConnectionModeEnums.Asynch
        Run(Sub() Ftp.ConnectToServer())
        WaitFor("ErrorOcurredStop")
        Assert.Equal("ErrorOcurredStop", Seen.First)
    End Sub

    ''' <summary>Each refusing reply reaches Helper.Connection as an error with the server's text.</summary>
    <Theory, InlineData("DELE", "Error No such file or directory."), InlineData("RNFR", "Error No such file or directory."),
        InlineData("RMD", "Error No such file or directory."), InlineData("MKD", "Error File exists."),
        InlineData("SIZE", "Error /there is not retrievable."), InlineData("STOR", "Error Is a directory."),
        InlineData("RETR", "Error No such file or directory.")>
    Public Sub RefusedCommandsRaiseTheServersText(ByVal Command As String, ByVal Expected As String)
        ' "there" is a folder on the server and a 10-byte file locally: MKD finds it existing,
        ' SIZE refuses a folder with -1, STOR cannot replace a folder, and a failed RETR must
        ' leave the local 10 bytes untouched.
        IO.Directory.CreateDirectory(Remote("there"))
        IO.File.WriteAllBytes(Here.File("there"), Bytes(10))
        Connect()
        Select Case Command
            Case "DELE" : Run(Sub() Ftp.deleteRemoteFile("none"))
            Case "RNFR" : Run(Sub() Ftp.renameRemoteFile("none", "other"))
            Case "RMD" : Run(Sub() Ftp.rmdir("none"))
            Case "MKD" : Run(Sub() Ftp.mkdir("there"))
            Case "SIZE" : Assert.Equal(-1L, Ftp.GetFileSize("there"))
            Case "STOR" : Run(Sub() Ftp.upload(Here.File("there")))
            Case "RETR" : Run(Sub() Ftp.DownloadFiles("none", Here.File("there"), False, "none")) : Assert.Equal(Bytes(10), IO.File.ReadAllBytes(Here.File("there")))
        End Select
        ' Only the first Expected.Length characters of each entry are compared, so any text after
        ' the server's message is ignored.
        Assert.Contains(Expected, Seen.Select(Function(S) Left(S, Expected.Length)))
    End Sub

    ''' <summary>
    ''' Reply reading, with a scripted server on 127.0.0.1 that sends its greeting's three lines and
    ''' the listing's two entries in separate pieces, and the 150 and 226 of RETR in one piece, as a
    ''' busy server may: each reply and the whole listing are still taken in turn.
    ''' </summary>
    <Fact>
    Public Sub RepliesAndListingsAreReadWholeHoweverTheyArrive()
        ' One listener plays the control connection and the other the passive data connection.
        Dim Ctl As New TcpListener(IPAddress.Loopback, 0), Dat As New TcpListener(IPAddress.Loopback, 0)
        Ctl.Start() : Dat.Start()
        Dim DP = CType(Dat.LocalEndpoint, IPEndPoint).Port
        Threading.Tasks.Task.Run(
            Sub()
                Using C = Ctl.AcceptTcpClient(), R As New StreamReader(C.GetStream), W As New StreamWriter(C.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    W.Write("220-Hi" & vbCrLf & "All is well" & vbCrLf) : Threading.Thread.Sleep(200) : W.WriteLine("220 Ready")
                    Dim Cmd = R.ReadLine()
                    While Cmd IsNot Nothing
                        Select Case Left(Cmd, 4)
                            Case "USER" : W.WriteLine("230 In")
                            ' The data port goes out as high and low byte: port 50000 is sent as
                            ' 195,80, since 195*256+80 = 50000.
                            Case "PASV" : W.WriteLine(String.Format("227 Passive (127,0,0,1,{0},{1})", DP >> 8, DP And 255))
                            Case "LIST"
                                W.WriteLine("150 Here")
                                Using D = Dat.AcceptTcpClient(), DW As New StreamWriter(D.GetStream) With {.AutoFlush = True}
                                    DW.Write("-rw-r--r--   1 root     root            3 Dec 15 20:47 a.txt" & vbCrLf)
                                    Threading.Thread.Sleep(200)
                                    ' The two listing lines arrive 200 ms apart, and 226 is sent
                                    ' only after the data connection closes.
                                    DW.Write("-rw-r--r--   1 root     root            3 Dec 15 20:47 b.txt" & vbCrLf)
                                End Using
                                W.WriteLine("226 Done")
                            Case "RETR"
                                Using D = Dat.AcceptTcpClient(), DW As New StreamWriter(D.GetStream)
                                    DW.Write("abc")
                                End Using
                                Threading.Thread.Sleep(200)
                                ' Here 150 and 226 come in one write after the data is sent, so
                                ' the client must split them into two replies.
                                W.Write("150 Here" & vbCrLf & "226 Done" & vbCrLf)
                            ' Every other command the client sends is answered with 250.
                            Case Else : W.WriteLine("250 Ok")
                        End Select
                        ' ReadLine gives Nothing once the client closes, which ends the script.
                        Cmd = R.ReadLine()
                    End While
                End Using
            End Sub)
        ' The client is pointed at the scripted server; the pyftpdlib server started by the
        ' constructor is not used in this test.
        Ftp.RemotePort = CType(Ctl.LocalEndpoint, IPEndPoint).Port
        Run(Sub() Ftp.ConnectToServer())
        Assert.Equal({"a.txt", "b.txt"}, Ftp.FilesList.Select(Function(F) F.Text))
        Run(Sub() Ftp.DownloadFiles("a.txt", Here.File("a.txt"), False, "a.txt"))
        Run(Sub() Ftp.close())
        Ctl.Stop() : Dat.Stop()
        ' Every event, in the exact order expected across the connect, listing and download.
        Assert.Equal({"Connected", "ListingReady", "TransferStart", "Downloading", "TransferComplete"}, Seen)
        Assert.Equal("abc", IO.File.ReadAllText(Here.File("a.txt")))
    End Sub
End Class
