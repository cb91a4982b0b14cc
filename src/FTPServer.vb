' Option Compare Text makes the =, <> and Like comparisons below case-insensitive. The class runs
' an FTP session over one TCP control socket: it connects and logs in, sends commands, reads
' numeric replies, and opens a passive-mode data socket for each listing or file transfer.
' Commands go through SendCommand, which sends a CRLF-terminated line and then reads one reply
' into Reply and its code into retValue; callers test retValue right after. ReadReplyLine keeps
' text received past the current line in Rest, so replies that arrive together are consumed in
' order. Results go out through the Connection event and RaiseMyEvent, not return values.
Option Compare Text

Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports PRIBENIXCommon.Helper
Imports PRIBENIXCommon.Mathematic

''' <summary>
''' Holds one control connection at a time in ServerSocket; ConnectToServer replaces it, and cleanup
''' closes it and sets it to Nothing.
''' </summary>
Public Class FTPServer

    ''' <summary>
    ''' ConnectionMode picks the branch taken in ConnectToServer, SendCommand and Disconnect, so set
    ''' it before connecting; left unset it is Synch, the enum's first member.
    ''' </summary>
    Public ServerStatuses As ServerStatusesStruct
    ''' <summary>
    ''' Values sent as the ID of the Connection event; Dane carries 0, the chunk byte count for
    ''' Downloading, or the CurrentFile text for TransferStart, TransferComplete and one of the
    ''' download failures.
    ''' </summary>
    Enum ConnectionEnums
        ErrorOcurredStop
        ErrorOcurredSkip
        Connected
        Disconected
        ListingReady
        Downloading
        TransferStart
        Uploading
        TransferComplete
    End Enum


    ''' <summary>
    ''' Synch uses blocking Connect, Send and Disconnect; Asynch uses ConnectAsync, SendAsync and
    ''' DisconnectAsync, finished in FTPServer_Completed. Replies are read with a blocking Receive
    ''' in both modes.
    ''' </summary>
    Enum ConnectionModeEnums
        Synch
        Asynch
    End Enum


#Region "EventsDeclaration"
    Event Connection(ByVal ID As ConnectionEnums, ByVal Dane As Object)
    ''' <summary>
    ''' Used by ConnectAsync and DisconnectAsync; CheckConnection also reads its LastOperation to
    ''' choose a warning.
    ''' </summary>
    Private sEvents As SocketAsyncEventArgs
    Private sHandler As EventHandler(Of System.Net.Sockets.SocketAsyncEventArgs)

    Private Event Completed As EventHandler(Of SocketAsyncEventArgs)

#End Region

#Region "Objects/Variables"
    ''' <summary>
    ''' Read by ConnectToServer and ConnectionEstablished, so set them before connecting; ServerDir
    ''' rewrites RemotePath after each successful CWD.
    ''' </summary>
    Public RemoteHost As String
    Public RemotePath As String
    Public RemoteUser As String
    Public RemotePassword As String
    Public RemotePort As Integer
    ''' <summary>
    ''' Code of the last reply, set by ReadServerReply from the reply's first three characters; Val
    ''' gives 0 when they are not digits.
    ''' </summary>
    Dim retValue As Integer

    Dim mes As String
    ''' <summary>
    ''' Text received after the last reply line ended; ReadReplyLine starts from it, and
    ''' ConnectToServer clears it so a new session inherits nothing.
    ''' </summary>
    Dim Rest As String = ""
    ''' <summary>
    ''' Text of the last reply line; callers use Reply.Substring(4) to drop the code and the space
    ''' after it.
    ''' </summary>
    Dim Reply As String
    Dim ServerSocket As Socket


    Dim bytes As Integer
    ''' <summary>
    ''' One 512-byte buffer shared by control reads, data reads and file writes; BLOCK_SIZE is
    ''' shared, so it is set before any instance builds this array.
    ''' </summary>
    Dim buffer(BLOCK_SIZE - 1) As Byte
    ''' <summary>
    ''' Replies and listings are decoded as ASCII, so bytes above 127 turn into '?'.
    ''' </summary>
    Dim ASCII As System.Text.Encoding = System.Text.Encoding.ASCII
    Private Shared BLOCK_SIZE As Integer = 512
    ''' <summary>
    ''' Patterns are joined, so each entry is read by the first one that matches its line.
    ''' The first four read Unix-style lines, with a year or an hh:mm time and with
    ''' owner and group as words or numbers. The last one reads DOS-style lines. ServerDir relies on
    ''' the group names dir, permission, size, timestamp and name.
    ''' </summary>
    Dim ParseFormats() As String = {"(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{4})\s+(?<name>.+)", _
       "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{4})\s+(?<name>.+)", _
       "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<name>.+)", _
       "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<name>.+)", _
       "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})(\s+)(?<size>(\d+))(\s+)(?<ctbit>(\w+\s\w+))(\s+)(?<size2>(\d+))\s+(?<timestamp>\w+\s+\d+\s+\d{2}:\d{2})\s+(?<name>.+)", _
         "(?<timestamp>\d{2}\-\d{2}\-\d{2}\s+\d{2}:\d{2}[Aa|Pp][mM])\s+(?<dir>\<\w+\>){0,1}(?<size>\d+){0,1}\s+(?<name>.+)"}

    ''' <summary>
    ''' Filled by ServerDir only after a listing ends with reply 226; each is set to Nothing when
    ''' the listing had no entry of that kind, otherwise trimmed to exactly its entries.
    ''' </summary>
    Public DirsList() As ListViewItem     ' Listing serwera
    Public FilesList() As ListViewItem     ' Listing serwera

#End Region

    ''' <summary>
    ''' Sets default connection values and attaches FTPServer_Completed to sEvents, so asynchronous
    ''' connect and disconnect completions come back to this class.
    ''' </summary>
    Sub New()
        Try
            RemoteHost = "192.168.1.62"
            RemotePath = "/"
            RemoteUser = "anonymous"
            RemotePassword = ""
            RemotePort = 21
            ServerStatuses.LoggedIN = False

            sEvents = New SocketAsyncEventArgs
            AddHandler sEvents.Completed, AddressOf FTPServer_Completed


        Catch ex As Exception
            Dim msg = ex.Message
        End Try


    End Sub

#Region "Commands"

    ''' <summary>
    ''' Changes to dirName with CWD, opens a passive data socket, sends LIST, reads the data until
    ''' the server closes it, then waits for 226 and parses the text. For example "drwxr-xr-x 2 user
    ''' group 4096 Oct 15 22:08 docs" fails patterns one to three and matches the fourth, so it
    ''' becomes a folder row named docs with permission rwxr-xr-x and an empty size column.
    ''' </summary>
    Public Sub ServerDir(ByVal dirName As String)
        ' A failing statement is skipped and the next one runs, so the retValue checks below are
        ' what end the method early.
        On Error Resume Next

        If Not CheckConnection() Then Exit Sub
        ' file.Path is later built by appending each entry name directly to the value returned
        ' here.
        dirName = Files.MiscFileRoutines.AddSlashWeb(dirName)
        ' "." sends no command at all and leaves the lists as they were.
        If dirName.Equals(".") Then Exit Sub

        'changes to directory dirName on
        RaiseMyEvent(Messkeys.FTP, ConnectionTypes.DataTransfer, 9, 0, 0, "", "", "", dirName)

        ' CWD comes first, so a bad path stops the method before a data socket is opened.
        SendCommand("CWD " & dirName)

        'if not 250 then it was an error
        If retValue <> 250 Then
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
            Exit Sub
        End If

        ' RemotePath changes only after CWD returned 250; GoUp derives the parent folder from it.
        RemotePath = dirName

        ' In passive mode the data connection must exist before LIST, because the server sends the
        ' listing over it right after the 150 or 125 reply.
        Dim mySocket As Socket = createDataSocket()

        SendCommand("LIST")


        ' 150 and 125 both mean the transfer is starting; anything else ends the method without
        ' reading the data socket.
        If retValue <> 150 AndAlso retValue <> 125 Then
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
            Exit Sub
        End If


        Dim listing As String = ""

        While True
            Dim bytes As Integer = mySocket.Receive(buffer, buffer.Length, 0)
            listing += ASCII.GetString(buffer, 0, bytes)
            ' The listing ends when a receive returns 0, once the server closes the data connection.
            If bytes <= 0 Then
                Exit While
            End If
        End While
        Dim separator = New Char() {ControlChars.Lf}
        'closes connection
        mySocket.Close()

        ' The 226 arrives on the control socket after the data; reading it here keeps the next
        ' command from taking it as its own reply.
        ReadServerReply()
        If retValue <> 226 Then

            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))

        Else

            ' One folder icon index, taken from the system directory, is used for every folder
            ' row.
            Dim IndexFolder As Integer = SystemProcs.SystemImageListManager.IconIndexFromFileDisk(Environment.SystemDirectory, True)
            Dim itm As ListViewItem
            Dim size As Long
            Dim dirlis As Integer

            ' Both arrays start with 11 slots (0 to 10); once an index passes 10 they grow by one
            ' slot per entry, and are trimmed to size at the end.
            dirlis = 10
            ReDim FilesList(dirlis)
            ReDim DirsList(dirlis)

            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim match As Match
            Dim file As ShellFileInfo
            Dim name As String
            Dim timestamp As String
            Dim permission As String
            Dim dir As String
            Dim CurrencyString As String
            ' All matches of the combined pattern over the whole listing, one per line that fits.
            Dim result As MatchCollection = GetMatchingRegex(listing)

            If result.Count = 0 Or result Is Nothing Then
                Dim lines() = listing.Split(separator)

            Else

                ' Each match is one line; lines that fit no pattern produce no row.
                For k = 0 To result.Count - 1
                    match = result.Item(k)
                    file = New ShellFileInfo


                    name = match.Groups("name").Value

                    ' (?<name>.+) stops at LF but keeps the CR of CRLF lines, so Trim is what
                    ' removes it from "docs\r".
                    file.DisplayName = name.Trim().Trim(Char.Parse(" "))

                    itm = New ListViewItem(file.DisplayName)
                    ' "Oct 15 22:08" (month, day and time of this year) is read exactly; other forms by Date.Parse.
                    Dim stamp As Date
                    If Date.TryParseExact(Regex.Replace(match.Groups("timestamp").Value, "\s+", " "), "MMM d H:mm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, stamp) Then timestamp = stamp.ToString() Else timestamp = Date.Parse(match.Groups("timestamp").Value).ToString()
                    permission = match.Groups("permission").Value
                    ' No separator is added here, so this depends on dirName's form after
                    ' AddSlashWeb.
                    file.Path = dirName & file.DisplayName
                    dir = match.Groups("dir").Value
                    ' The dir group is "d" for Unix folders and "<DIR>" for DOS folders; files
                    ' give "-" or an empty group.
                    If dir <> "" AndAlso dir <> "-" Then
                        itm.SubItems.Add("") '<DIR> size = 0 
                        itm.SubItems.Add(timestamp)
                        itm.SubItems.Add(permission) ' nie wyswietla modyfikacji
                        itm.ImageIndex = IndexFolder
                        file.IsFolder = True
                        file.Data1 = 0
                        itm.Tag = file

                        ' Folders get an "A" prefix and files a "B" prefix, so sorting this column
                        ' as text puts folders before files.
                        itm.SubItems.Add("A" & file.DisplayName)

                        DirsList(i) = itm
                        i = i + 1
                        If i > dirlis Then
                            ReDim Preserve DirsList(i)
                            RaiseMyEvent(Messkeys.DataClear, ConnectionTypes.FTP, 0, 0, 0, "", "", "", "")
                        End If

                    Else
                        ' A Unix file line such as "-rw-r--r-- 1 0 0 1024 Jan 5 2021 a.txt"
                        ' matches the second pattern and gives size 1024; text that does not parse
                        ' leaves size at 0.
                        Long.TryParse(match.Groups("size").Value, size)


                        CurrencyString = CurrencyToString(False, size, CurrencyMethoda.Auto, True)


                        ' Data1 keeps the raw byte count while the visible column shows the
                        ' formatted text.
                        file.Data1 = size
                        itm.SubItems.Add(CurrencyString)
                        itm.SubItems.Add(timestamp)
                        itm.SubItems.Add(permission)
                        ' A file's icon is looked up from its name, while folders share
                        ' IndexFolder.
                        itm.ImageIndex = SystemProcs.SystemImageListManager.IconIndexFromFileAttr(file.DisplayName, True)

                        file.IsFolder = False
                        itm.Tag = file

                        itm.SubItems.Add("B" & file.DisplayName)

                        FilesList(j) = itm
                        j = j + 1
                        If j > dirlis Then
                            ReDim Preserve FilesList(j)
                            RaiseMyEvent(Messkeys.DataClear, ConnectionTypes.FTP, 0, 0, 0, "", "", "", "")
                        End If
                    End If
                Next
            End If

            ' When no entry of a kind was read its counter is still 0, so callers must test for
            ' Nothing rather than an empty array.
            If j = 0 Then
                FilesList = Nothing
            Else
                ReDim Preserve FilesList(j - 1)
            End If

            If i = 0 Then
                DirsList = Nothing
            Else
                ReDim Preserve DirsList(i - 1)
            End If
        End If

        ' ListingReady is raised whether or not the final reply was 226, but not on the earlier
        ' exits.
        RaiseEvent Connection(ConnectionEnums.ListingReady, 0)
    End Sub
    ''' <summary>
    ''' Joins all patterns into one alternation and returns its matches over the listing, or Nothing
    ''' when there are none. At each position the alternatives are tried left to right, so "10-15-21
    ''' 10:08PM  &lt;DIR&gt;  docs" fails the five Unix patterns, which need a leading d or -, and
    ''' is read by the DOS one with dir "&lt;DIR&gt;" and no size.
    ''' </summary>
    Private Function GetMatchingRegex(listing As String) As MatchCollection

        On Error Resume Next
        Dim rx As Regex
        For i As Integer = 0 To ParseFormats.Length - 1
            rx = New Regex(String.Join("|", ParseFormats))
            Dim matches As MatchCollection = rx.Matches(listing)

            If matches.Count > 0 Then
                Return matches
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the parent of RemotePath. "/pub/docs/" is trimmed to "/pub/docs", the last "/" is at
    ''' index 4, Left keeps "/pub", and ServerDir("/pub") runs; from "/pub" the last "/" is at 0, so
    ''' "/" is listed.
    ''' </summary>
    Public Sub GoUp()
        On Error Resume Next
        Dim len As Integer
        Dim TmpDirPath As String
        Dim pos As Integer

        TmpDirPath = RemotePath
        If TmpDirPath.EndsWith("/") Then
            ' TrimEnd() first drops trailing whitespace, then TrimEnd("/") drops every trailing
            ' slash.
            TmpDirPath = TmpDirPath.TrimEnd().TrimEnd(Char.Parse("/"))
        End If

        pos = TmpDirPath.LastIndexOf("/")

        If pos = 0 Then
            ServerDir("/")
            Exit Sub
        Else
            len = TmpDirPath.LastIndexOf("/") 'Find the greatest "/" e cut the string  
            TmpDirPath = Left(TmpDirPath, len)
            ServerDir(TmpDirPath)
        End If

    End Sub
    ''' <summary>
    ''' Returns False and raises ErrorOcurredStop with a warning when the control socket is not
    ''' connected. sEvents serves only the asynchronous connect and disconnect, so in synchronous
    ''' mode its LastOperation stays None and the first warning key is used.
    ''' </summary>
    Private Function CheckConnection() As Boolean
        On Error Resume Next
        If Not ServerSocket.Connected Then
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            Dim MessKey As Short

            If sEvents.LastOperation = SocketAsyncOperation.None Or sEvents.LastOperation = SocketAsyncOperation.Disconnect Then
                MessKey = 20
            Else
                MessKey = 14
            End If
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Warnings, MessKey, 0, 0, "", "", "", "")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Ends the control connection without sending QUIT; ServerSocket is kept, and LoggedIN turns
    ''' False, so upload and the other commands that check it reconnect.
    ''' </summary>
    Public Sub Disconnect()
        On Error Resume Next
        Dim pending As Boolean


        Select Case ServerStatuses.ConnectionMode
            Case ConnectionModeEnums.Asynch

                pending = False
                ' DisconnectAsync returns False when it finished at once; Completed is then not
                ' raised, so the event and status change must happen here. A True result leaves
                ' them to FTPServer_Completed.
                pending = ServerSocket.DisconnectAsync(sEvents)


                If Not pending Then
                    RaiseEvent Connection(ConnectionEnums.Disconected, 0)
                    ServerStatuses.LoggedIN = False
                End If

            Case ConnectionModeEnums.Synch
                ' False means the socket cannot be reused; a later connect makes a new one.
                ServerSocket.Disconnect(False)


                RaiseEvent Connection(ConnectionEnums.Disconected, 0)
                ServerStatuses.LoggedIN = False


        End Select


    End Sub
    ''' <summary>
    ''' Logs in with USER and, when needed, PASS, then lists RemotePath. Both modes take the Case
    ''' Else branch, and a refused step closes the connection through cleanup.
    ''' </summary>
    Private Sub ConnectionEstablished()
        On Error Resume Next
        Select Case ServerStatuses.ConnectionMode



            Case Else
                SendCommand("USER " & RemoteUser)

                ' 230 means logged in with no password needed; 331 asks for PASS.
                If retValue <> 331 AndAlso retValue <> 230 Then
                    cleanup()
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
                    Exit Sub
                End If

                If (retValue <> 230) Then
                    SendCommand("PASS " & RemotePassword)
                    ' 202 means no password step is needed and is taken as success, like 230.
                    If retValue <> 230 AndAlso retValue <> 202 Then
                        cleanup()
                        RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)

                        RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
                        Exit Sub
                    End If
                End If
                ServerStatuses.LoggedIN = True
                ' This first listing also checks through CWD that RemotePath exists.
                ServerDir(Me.RemotePath)

        End Select

    End Sub
    ''' <summary>
    ''' Resolves RemoteHost by DNS, connects to its first address on RemotePort, then reads the
    ''' greeting and logs in. The socket is IPv4 (InterNetwork), so that first address must be IPv4.
    ''' </summary>
    Public Sub ConnectToServer()


        ServerStatuses.LoggedIN = False
        Rest = ""

        Select Case ServerStatuses.ConnectionMode
            Case ConnectionModeEnums.Asynch

                Try

                    ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)


                    Dim EndPoint As New System.Net.IPEndPoint(System.Net.Dns.GetHostEntry(Me.RemoteHost).AddressList(0), Me.RemotePort)

                    sEvents.RemoteEndPoint = EndPoint

                    ' ConnectAsync returns False when it finished at once and Completed will not
                    ' fire, so the greeting and login run here; otherwise FTPServer_Completed runs
                    ' them.
                    Dim pending As Boolean = ServerSocket.ConnectAsync(sEvents)



                    If Not pending Then
                        RaiseEvent Connection(ConnectionEnums.Connected, 0)
                        ReadServerReply()
                        ConnectionEstablished()
                    End If

                Catch ex As Exception
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", ex.Message)
                End Try

            Case ConnectionModeEnums.Synch


                Try
                    ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Dim EndPoint As New System.Net.IPEndPoint(System.Net.Dns.GetHostEntry(Me.RemoteHost).AddressList(0), Me.RemotePort)

                    sEvents.RemoteEndPoint = EndPoint
                    ServerSocket.Connect(EndPoint)
                    RaiseEvent Connection(ConnectionEnums.Connected, 0)
                Catch ex As Exception
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", "")
                    ' Exit Select skips the greeting read below, and the method then ends.
                    Exit Select
                End Try


                ReadServerReply()
                ' 220 is the server's ready greeting; any other first reply closes the link with
                ' QUIT.
                If retValue <> 220 Then
                    close()
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
                    Exit Sub
                End If

                ConnectionEstablished()


        End Select

    End Sub

    ''' <summary>
    ''' Sends one command and reads one reply, so commands with a data transfer (LIST, RETR, STOR)
    ''' need a second ReadServerReply after the data ends. "CWD /pub" goes out as the bytes of "CWD
    ''' /pub\r\n".
    ''' </summary>
    Private Sub SendCommand(ByVal command As String)
        On Error Resume Next
        Dim commandBytes As [Byte]() = System.Text.Encoding.ASCII.GetBytes((command & vbCr + vbLf).ToCharArray)

        Select Case ServerStatuses.ConnectionMode
            Case ConnectionModeEnums.Asynch

                ' Each asynchronous send has its own event args, so a send still finishing never
                ' stops the next one. The reply is then read as in synchronous mode.
                Dim sendEvents As New SocketAsyncEventArgs
                AddHandler sendEvents.Completed, AddressOf FTPServer_Completed
                sendEvents.SetBuffer(commandBytes, 0, commandBytes.Length)
                ServerSocket.SendAsync(sendEvents)
                ReadServerReply()

            Case ConnectionModeEnums.Synch
                ServerSocket.Send(commandBytes, commandBytes.Length, 0)
                ReadServerReply()

        End Select


    End Sub


    ''' <summary>
    ''' The result is reported only in synchronous mode; in asynchronous mode the reply is read but
    ''' no message is raised.
    ''' </summary>
    Public Sub Abort()
        On Error Resume Next
        If Not CheckConnection() Then Exit Sub
        SendCommand("ABOR")

        If ServerStatuses.ConnectionMode = ConnectionModeEnums.Synch Then
            If retValue = 200 Then
                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 23, 0, 0, "", "", "", Reply.Substring(4))

            Else
                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 0, 0, 0, "", "", "", Reply.Substring(4))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Switches to binary type, opens the local file, sends REST when resuming, then RETR, writes
    ''' the data stream to the file and waits for 226 or 250. Progress goes out as Downloading
    ''' events with each chunk's size, at most 512 bytes.
    ''' </summary>
    Public Sub DownloadFiles(ByVal remFileName As String, ByVal locFileName As String, ByVal ResumeTransfer As Boolean, ByVal CurrentFile As String)
        Try
            If Not CheckConnection() Then Exit Sub


            SetBinaryMode(True)

            'create file if not exists
            'so windows file stream can open it
            If (IO.File.Exists(locFileName) = False) Then
                Dim streamWrite As System.IO.Stream = System.IO.File.Create(locFileName)
                streamWrite.Close()
            End If

            ' FileMode.Open keeps existing contents, so a resumed transfer can take its offset
            ' from the file's length.
            Dim fs As New IO.FileStream(locFileName, IO.FileMode.Open)
            ' The data socket is opened before REST and RETR, as in ServerDir.
            Dim dt As Socket = createDataSocket()
            Dim offset As Long
            'if file transfer is resumed then get
            'the length of local file, use the REST
            'in order to tell the server to resume
            'the transfer
            offset = 0
            If (ResumeTransfer) Then
                ' A 4096-byte local file sends "REST 4096"; on 350 writing continues at byte 4096,
                ' otherwise the offset falls back to 0.
                offset = fs.Length
                If (offset > 0) Then
                    SendCommand("REST " & offset)
                    If retValue <> 350 Then
                        RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 25, 0, 0, "", "", "", Reply.Substring(4))

                        'Resume not supported on server so reset to 0
                        offset = 0
                    End If
                End If
                If (offset > 0) Then
                    fs.Seek(offset, IO.SeekOrigin.Begin)
                End If
            End If


            SendCommand("RETR " & remFileName)

            'if the operation is not succesfull, 
            'then it is an error,
            'the reply should start with 125 or 150
            If retValue <> 150 AndAlso retValue <> 125 Then
                fs.Close()
                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)


                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 25, 0, 0, "", "", "", Reply.Substring(4))
                Exit Sub
            End If
            ' The local file is cut to the resume offset (0 for a fresh download) only now that the
            ' server sends the file, so a refused RETR leaves it as it was.
            fs.SetLength(offset)

            RaiseEvent Connection(ConnectionEnums.TransferStart, CurrentFile)

            Try
                Do
                    ' Receive returns 0 once the server closes the data connection after the last
                    ' byte; writing 0 bytes changes nothing.
                    bytes = dt.Receive(buffer, buffer.Length, 0)
                    fs.Write(buffer, 0, bytes)

                    If bytes <= 0 Then
                        Exit Do
                    Else
                        RaiseEvent Connection(ConnectionEnums.Downloading, bytes)
                    End If
                Loop

            Catch ex As SocketException

                fs.Close()
                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)


                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 25, 0, 0, "", "", "", ex.Message)
                Exit Sub
            End Try

            fs.Close()

            If (dt.Connected) Then
                dt.Close()
            End If
            ' The transfer-complete reply comes on the control socket after the data connection
            ' ends.
            ReadServerReply()
            If retValue <> 226 AndAlso retValue <> 250 Then


                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 25, 0, 0, "", "", "", Reply.Substring(4))


                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, CurrentFile)
                Exit Sub
            End If
            RaiseEvent Connection(ConnectionEnums.TransferComplete, CurrentFile)

        Catch ex As Exception
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 25, 0, 0, "", "", "", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends SIZE in binary type and returns the number after the code; "213 1024" gives 1024. Any
    ''' other reply returns -1.
    ''' </summary>
    Public Function GetFileSize(ByVal vFileName As String) As Long
        On Error Resume Next
        SetBinaryMode(True)
        SendCommand("SIZE " & vFileName)

        Dim vFileSize As Long = 0
        If retValue = 213 Then
            vFileSize = Long.Parse(Reply.Substring(4))
            Return vFileSize
        Else
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 13, 0, 0, "", "", "", Reply.Substring(4))
            Return -1
        End If
    End Function

    Public Sub SetBinaryMode(ByVal mode As Boolean)
        If mode Then
            SendCommand("TYPE I")
        Else
            SendCommand("TYPE A")
        End If
        If retValue <> 200 Then
        End If
    End Sub

    ''' <summary>
    ''' Upload from the start of the file, with no resume.
    ''' </summary>
    Public Overloads Sub upload(ByVal fileName As String)
        upload(fileName, False)
    End Sub

    ''' <summary>
    ''' Stores the file under its name alone in the current remote directory. With resume, the
    ''' remote size is the offset: a 10000-byte local file whose remote copy has 4096 bytes sends
    ''' REST 4096, seeks to 4096 and sends the last 5904 bytes. When SIZE fails GetFileSize returns
    ''' -1, so no REST is sent.
    ''' </summary>
    Public Overloads Sub upload(ByVal fileName As String, ByVal [resume] As Boolean)
        If Not ServerStatuses.LoggedIN Then ConnectToServer()


        SetBinaryMode(True)
        Dim dt As Socket = createDataSocket()
        Dim offset As Long = 0

        If [resume] Then
            Try
                offset = GetFileSize(IO.Path.GetFileName(fileName))
            Catch
                offset = 0
            End Try
        End If

        If offset > 0 Then
            SendCommand("REST " & offset)
            If retValue <> 350 Then
                offset = 0
            End If
        End If

        SendCommand("STOR " & IO.Path.GetFileName(fileName))
        If retValue <> 125 AndAlso retValue <> 150 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
            dt.Close()
            Exit Sub
        End If
        Dim input As New IO.FileStream(fileName, IO.FileMode.Open)

        If offset > 0 Then
            input.Seek(offset, IO.SeekOrigin.Begin)
        End If

        Console.WriteLine("Uploading file " & fileName & " to " & RemotePath)
        ' InlineAssignHelper stores the read count in bytes and returns it, so the loop ends when
        ' Read returns 0 at end of file.
        While (InlineAssignHelper(bytes, input.Read(buffer, 0, buffer.Length)) > 0)
            dt.Send(buffer, bytes, 0)
        End While

        input.Close()
        Console.WriteLine("")
        ' Closing the data socket marks the end of the file for the server, which then sends its
        ' final reply on the control socket.
        If (dt.Connected) Then
            dt.Close()
        End If
        ReadServerReply()
        If retValue <> 226 AndAlso retValue <> 250 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))

        End If
    End Sub

    ''' <summary>
    ''' Connects first when not logged in; only 250 counts as deleted.
    ''' </summary>
    Public Sub deleteRemoteFile(ByVal fileName As String)
        If Not (ServerStatuses.LoggedIN) Then
            ConnectToServer()
        End If
        SendCommand("DELE " & fileName)
        If retValue <> 250 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))


        End If
    End Sub

    ''' <summary>
    ''' Two-step rename: RNFR expects 350 and RNTO expects 250, and each reply is reported on its
    ''' own.
    ''' </summary>
    Public Sub renameRemoteFile(ByVal oldFileName As String, ByVal newFileName As String)
        If Not (ServerStatuses.LoggedIN) Then
            ConnectToServer()
        End If
        SendCommand("RNFR " & oldFileName)
        If retValue <> 350 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))

        End If
        SendCommand("RNTO " & newFileName)
        If retValue <> 250 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))

        End If
    End Sub

    ''' <summary>
    ''' Only codes above 400 are reported, so 257 (created) passes silently.
    ''' </summary>
    Public Sub mkdir(ByVal dirName As String)
        If Not (ServerStatuses.LoggedIN) Then
            ConnectToServer()
        End If
        SendCommand("MKD " & dirName)
        If retValue > 400 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))

        End If
    End Sub

    ''' <summary>
    ''' Connects first when not logged in; only 250 counts as removed.
    ''' </summary>
    Public Sub rmdir(ByVal dirName As String)
        If Not (ServerStatuses.LoggedIN) Then
            ConnectToServer()
        End If
        SendCommand("RMD " & dirName)
        If retValue <> 250 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
        End If

    End Sub


    ''' <summary>
    ''' QUIT is sent only while a control socket exists; cleanup then closes it and sets it to
    ''' Nothing, so a second call sends nothing.
    ''' </summary>
    Public Sub close()

        If Not ServerSocket Is Nothing Then
            SendCommand("QUIT")
        End If
        cleanup()
        Console.WriteLine("Closing...")
    End Sub


    ''' <summary>
    ''' "226 Transfer complete" gives Reply with that text and retValue 226.
    ''' </summary>
    Private Sub ReadServerReply()
        On Error Resume Next
        mes = ""
        Reply = ReadReplyLine()
        retValue = Val(Left(Reply, 3))
    End Sub

    ''' <summary>
    ''' Setting ServerSocket to Nothing makes close skip QUIT afterwards, and LoggedIN False makes
    ''' the commands that check it reconnect.
    ''' </summary>
    Private Sub cleanup()
        On Error Resume Next
        If Not ServerSocket Is Nothing Then
            ServerSocket.Close()
            ServerSocket = Nothing
        End If
        ServerStatuses.LoggedIN = False
    End Sub

    ''' <summary>
    ''' Receives until the text holds an LF, splits off the first line and keeps the remainder in
    ''' Rest. For "230-Welcome\r\n230 Logged in\r\n" the first line "230-Welcome\r" fails the
    ''' pattern, so the call repeats from Rest and returns "230 Logged in\r".
    ''' </summary>
    Private Function ReadReplyLine() As String
        On Error Resume Next
        mes = Rest
        While Not mes.Contains(vbLf)
            ' A receive of 0 bytes means the server closed the connection; the loop stops, and the
            ' check at the end skips the recursion.
            bytes = ServerSocket.Receive(buffer, buffer.Length, 0)
            mes += ASCII.GetString(buffer, 0, bytes)
            If bytes <= 0 Then
                Exit While
            End If
        End While
        Dim Separator = New Char() {ControlChars.Lf}
        Dim lines() As String = mes.Split(Separator, 2)
        Rest = If(lines.Length > 1, lines(1), "")

        If mes.Length > 2 Then
            ' Only the first line is taken; the text after it is kept in Rest for the next reply.
            ' Example: "150 Here\r\n226 Done\r\n" gives "150 Here\r", which still carries the CR.
            mes = lines(lines.Length - 2)
        Else
            mes = lines(0)
        End If
        ' Any line other than three digits and a space, such as "220-" or a line of text, continues a
        ' multi-line reply. In that case the next line is read, until a line like "220 Ready".
        If bytes > 0 AndAlso Not mes Like "### *" Then Return ReadReplyLine()
        Return mes
    End Function


    ''' <summary>
    ''' Sends PASV and connects to the port from the reply. For a reply ending "(…,19,137)" the port
    ''' is 19 * 256 + 137 = 5001. The four host numbers are read but not used; the connection goes
    ''' to the control socket's remote address.
    ''' </summary>
    Private Function createDataSocket() As Socket
        SendCommand("PASV")

        If retValue <> 227 Then
            RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", Reply.Substring(4))
        End If

        Dim index1 As Integer = Reply.IndexOf("("c)
        Dim index2 As Integer = Reply.IndexOf(")"c)

        Dim ipData As String = Reply.Substring(index1 + 1, index2 - index1 - 1)

        Dim parts(5) As Integer

        Dim len As Integer = ipData.Length
        Dim partCount As Integer = -1
        Dim buf As String = ""

        Dim i As Integer
        ' Digits are gathered into buf and stored at each comma and at the last character; any
        ' other character, space included, raises IOException.
        For i = 0 To (len) - 1 And partCount <= 6
            Dim ch As Char = Char.Parse(ipData.Substring(i, 1))
            If [Char].IsDigit(ch) Then
                buf += ch
            ElseIf ch <> "," Then
                Throw (New IO.IOException("Malformed PASV reply: " & Reply))
            End If
            If ch = "," OrElse i + 1 = len Then
                Try
                    ' Interlocked.Increment returns the value after incrementing, and Max picks it
                    ' over partCount - 1, so the numbers go to indices 0 to 5 in order.
                    parts(Math.Max(System.Threading.Interlocked.Increment(partCount), partCount - 1)) = Integer.Parse(buf)
                    buf = ""
                Catch
                    Throw (New IO.IOException("Malformed PASV reply: " & Reply))
                End Try
            End If
        Next
        Dim port As Integer = (parts(4) << 8) + parts(5)
        Dim s As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Dim EndPoint As New System.Net.IPEndPoint(CType(ServerSocket.RemoteEndPoint, System.Net.IPEndPoint).Address, port)
        Try
            s.Connect(EndPoint)
        Catch
            ' A failed connect leaves the method as an IOException, not a SocketException.
            Throw (New IO.IOException("Can't connect to remote server"))
        End Try
        Return s
    End Function
	
#End Region
    ''' <summary>
    ''' Assigns value to target and returns it, so a loop can assign and test in one expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    ''' <summary>
    ''' Completion callbacks run on a thread picked by the socket layer, not the caller's, so
    ''' Connection events raised here reach handlers on that thread.
    ''' </summary>
    Private Sub FTPServer_Completed(ByVal sender As Object, ByVal e As SocketAsyncEventArgs) Handles Me.Completed
        On Error Resume Next
        Select Case e.LastOperation

            Case SocketAsyncOperation.Disconnect
                RaiseEvent Connection(ConnectionEnums.Disconected, 0)
                ServerStatuses.LoggedIN = False

            Case SocketAsyncOperation.Connect
                ' A failed connect ends as in the synchronous branch, with no login.
                If e.SocketError <> SocketError.Success Then
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    RaiseMyEvent(Messkeys.FTP, ConnectionTypes.Errors, 1, 0, 0, "", "", "", "")
                    Exit Sub
                End If
                RaiseEvent Connection(ConnectionEnums.Connected, 0)
                ' The greeting is read before login, in the same order as the synchronous branch.
                ReadServerReply()
                ConnectionEstablished()

            Case SocketAsyncOperation.Send
                RaiseMyEvent(Messkeys.FTP, ConnectionTypes.DataTransfer, 24, 0, 0, "", "", "", "")

        End Select

    End Sub
    ''' <summary>
    ''' LoggedIN becomes True only after a successful login and False after disconnect or cleanup;
    ''' upload, delete, rename, mkdir and rmdir reconnect when it is False.
    ''' </summary>
    Structure ServerStatusesStruct
        Dim LoggedIN As Boolean
        Dim ConnectionMode As ConnectionModeEnums
    End Structure

End Class
