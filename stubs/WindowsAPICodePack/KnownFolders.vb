' Stands in for the Windows API Code Pack's known folders (Microsoft.WindowsAPICodePack.Shell:
' KnownFolders, IKnownFolder, KnownFolderHelper). Each known folder is mapped to a real folder
' of this machine: the XDG user folders under the home folder, "/" for Computer, "/mnt" for
' Network, the XDG trash for the Recycle Bin, and a "Libraries" folder under the application
' data folder that holds the ShellLibrary files. FolderId is the Windows KNOWNFOLDERID.
Namespace Microsoft.WindowsAPICodePack.Shell

    Public Interface IKnownFolder
        ReadOnly Property Path As String
        ReadOnly Property PathExists As Boolean
        ReadOnly Property LocalizedName As String
        ReadOnly Property FolderId As Guid
        ReadOnly Property CanonicalName As String
    End Interface

    Public Class FileSystemKnownFolder
        Inherits ShellObject
        Implements IKnownFolder

        Friend Sub New(ByVal p As String, ByVal id As Guid, ByVal canonical As String, ByVal localized As String)
            MyBase.New(p)
            FolderId = id
            CanonicalName = canonical
            LocalizedName = localized
        End Sub
        Public ReadOnly Property FolderId As Guid Implements IKnownFolder.FolderId
        Public ReadOnly Property CanonicalName As String Implements IKnownFolder.CanonicalName
        Public ReadOnly Property LocalizedName As String Implements IKnownFolder.LocalizedName
        Public ReadOnly Property Path As String Implements IKnownFolder.Path
            Get
                Return ParsingName
            End Get
        End Property
        Public ReadOnly Property PathExists As Boolean Implements IKnownFolder.PathExists
            Get
                Return Directory.Exists(ParsingName) OrElse File.Exists(ParsingName)
            End Get
        End Property
    End Class

    Public NotInheritable Class KnownFolders
        Private Shared Function Home(ByVal ParamArray parts As String()) As String
            Return IO.Path.Combine({Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)}.Concat(parts).ToArray)
        End Function
        Private Shared Function Data(ByVal name As String) As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), name)
        End Function
        ''' <summary>An XDG user folder as set in ~/.config/user-dirs.dirs, else ~/<paramref name="dflt"/>.</summary>
        Private Shared Function Xdg(ByVal key As String, ByVal dflt As String) As String
            Dim f As String = Home(".config", "user-dirs.dirs")
            If File.Exists(f) Then
                For Each l As String In File.ReadAllLines(f)
                    If l.StartsWith("XDG_" & key & "_DIR=") Then Return l.Substring(l.IndexOf("=") + 1).Trim(""""c).Replace("$HOME", Home())
                Next
            End If
            Return Home(dflt)
        End Function
        Private Shared Function KF(ByVal id As String, ByVal canonical As String, ByVal localized As String, ByVal p As String, Optional ByVal create As Boolean = False) As IKnownFolder
            If create Then Directory.CreateDirectory(p)
            Return New FileSystemKnownFolder(p, New Guid(id), canonical, localized)
        End Function
        Private Shared Function Library(ByVal id As String, ByVal name As String) As IKnownFolder
            Return KF(id, name & "Library", name, IO.Path.Combine(Libraries.Path, name & ".library-ms"))
        End Function

        Public Shared Function Desktop() As IKnownFolder
            Return KF("B4BFCC3A-DB2C-424C-B029-7FE99A87C641", "Desktop", "Desktop", Xdg("DESKTOP", "Desktop"), True)
        End Function
        Public Shared Function Computer() As IKnownFolder
            ' In the Windows shell, Computer, Network and the Recycle Bin are virtual folders, and
            ' the Code Pack returns them as non-file-system known folders. This stub gives each
            ' one a real directory and a FileSystemKnownFolder.
            Return KF("0AC0837C-BBF8-452A-850D-79D08E667CA7", "MyComputerFolder", "Computer", "/")
        End Function
        Public Shared Function Network() As IKnownFolder
            Return KF("D20BEEC4-5CA8-4905-AE3B-BF251EA09B53", "NetworkPlacesFolder", "Network", "/mnt")
        End Function
        Public Shared Function Documents() As IKnownFolder
            Return KF("FDD39AD0-238F-46AF-ADB4-6C85480369C7", "Personal", "Documents", Xdg("DOCUMENTS", "Documents"), True)
        End Function
        Public Shared Function Downloads() As IKnownFolder
            Return KF("374DE290-123F-4565-9164-39C4925E467B", "Downloads", "Downloads", Xdg("DOWNLOAD", "Downloads"), True)
        End Function
        Public Shared Function Pictures() As IKnownFolder
            Return KF("33E28130-4E1E-4676-835A-98395C3BC3BB", "My Pictures", "Pictures", Xdg("PICTURES", "Pictures"), True)
        End Function
        Public Shared Function Music() As IKnownFolder
            Return KF("4BD8D571-6D19-48D3-BE97-422220080E43", "My Music", "Music", Xdg("MUSIC", "Music"), True)
        End Function
        Public Shared Function Videos() As IKnownFolder
            Return KF("18989B1D-99B5-455B-841C-AB7C74E4DDFC", "My Video", "Videos", Xdg("VIDEOS", "Videos"), True)
        End Function
        Public Shared Function Templates() As IKnownFolder
            Return KF("A63293E8-664E-48DB-A079-DF759E0509F7", "Templates", "Templates", Xdg("TEMPLATES", "Templates"), True)
        End Function
        Public Shared Function PublicPictures() As IKnownFolder
            Return KF("B6EBFB86-6907-413C-9AF7-4FC2ABF07CC5", "CommonPictures", "Public Pictures", IO.Path.Combine(Xdg("PUBLICSHARE", "Public"), "Pictures"))
        End Function
        Public Shared Function PublicMusic() As IKnownFolder
            Return KF("3214FAB5-9757-4298-BB61-92A9DEAA44FF", "CommonMusic", "Public Music", IO.Path.Combine(Xdg("PUBLICSHARE", "Public"), "Music"))
        End Function
        Public Shared Function PublicVideos() As IKnownFolder
            Return KF("2400183A-6185-49FB-A2D8-4A392A602BA3", "CommonVideo", "Public Videos", IO.Path.Combine(Xdg("PUBLICSHARE", "Public"), "Videos"))
        End Function
        Public Shared Function RecordedTV() As IKnownFolder
            Return KF("BD85E001-112E-431E-983B-7B15AC09FFF1", "RecordedTV", "Recorded TV", IO.Path.Combine(Xdg("PUBLICSHARE", "Public"), "Recorded TV"))
        End Function
        Public Shared Function Playlists() As IKnownFolder
            Return KF("DE92C1C7-837F-4F69-A3BB-86E631204A23", "Playlists", "Playlists", IO.Path.Combine(Music.Path, "Playlists"))
        End Function
        Public Shared Function Ringtones() As IKnownFolder
            Return KF("C870044B-F49E-4126-A9C3-B52A1FF411E8", "Ringtones", "Ringtones", Data("Ringtones"))
        End Function
        Public Shared Function Games() As IKnownFolder
            Return KF("CAC52C1A-B53D-4EDC-92D7-6B2E8AC19434", "Games", "Games", Home("Games"))
        End Function
        Public Shared Function Favorites() As IKnownFolder
            Return KF("1777F761-68AD-4D8A-87BD-30B759FA33DD", "Favorites", "Favorites", Home("Favorites"))
        End Function
        Public Shared Function Contacts() As IKnownFolder
            Return KF("56784854-C6CB-462B-8169-88E350ACB882", "Contacts", "Contacts", Home("Contacts"))
        End Function
        Public Shared Function RecycleBin() As IKnownFolder
            Return KF("B7534046-3ECB-4C18-BE4E-64CD4CB7D6AC", "RecycleBinFolder", "Recycle Bin", Data(IO.Path.Combine("Trash", "files")), True)
        End Function
        Public Shared Function ProgramFiles() As IKnownFolder
            Return KF("905E63B6-C1BF-494E-B29C-65B732D3D21A", "ProgramFiles", "Program Files", "/opt")
        End Function
        Public Shared Function ProgramFilesX64() As IKnownFolder
            Return KF("6D809377-6AF0-444B-8957-A3773F02200E", "ProgramFilesX64", "Program Files", "/opt")
        End Function
        Public Shared Function ProgramFilesX86() As IKnownFolder
            Return KF("7C5A40EF-A0FB-4BFC-874A-C0F2E0B9FA8E", "ProgramFilesX86", "Program Files (x86)", "/opt/x86")
        End Function
        Public Shared Function Cookies() As IKnownFolder
            Return KF("2B0F765D-C0E9-4171-908E-08A611B84FF6", "Cookies", "Cookies", Data("Cookies"))
        End Function
        Public Shared Function History() As IKnownFolder
            Return KF("D9DC8A3B-B784-432E-A781-5A1130A75963", "History", "History", Data("History"))
        End Function
        Public Shared Function CDBurning() As IKnownFolder
            Return KF("9E52AB10-F80D-49DF-ACB8-4330F5687855", "CD Burning", "Temporary Burn Folder", Data("CD Burning"))
        End Function
        Public Shared Function DocumentsLibrary() As IKnownFolder
            Return Library("7B0DB17D-9CD2-4A93-9733-46CC89022E7C", "Documents")
        End Function
        Public Shared Function PicturesLibrary() As IKnownFolder
            Return Library("A990AE9F-A03B-4E80-94BC-9912D7504104", "Pictures")
        End Function
        Public Shared Function MusicLibrary() As IKnownFolder
            Return Library("2112AB0A-C86A-4FFE-A368-0DE96E47012E", "Music")
        End Function
        Public Shared Function VideosLibrary() As IKnownFolder
            Return Library("491E922F-5643-4AF4-A7EB-4E7A138D8174", "Videos")
        End Function
        Public Shared Function RecordedTVLibrary() As IKnownFolder
            Return Library("1A6FDBA2-F42D-4358-A798-B74D745926C5", "RecordedTV")
        End Function

        ''' <summary>
        ''' The folder holding the library files. Made on first use with the Documents, Music,
        ''' Pictures and Videos libraries, each holding the matching user folder.
        ''' </summary>
        Public Shared Function Libraries() As IKnownFolder
            ' On the first call this stub creates a Libraries directory and four library files
            ' under the application data folder. Library() reads Libraries.Path, so any library
            ' request triggers this. In the Code Pack, KnownFolders.Libraries only looks up the
            ' shell's virtual Libraries folder and writes nothing.
            Dim p As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Libraries")
            If Not Directory.Exists(p) Then
                Directory.CreateDirectory(p)
                For Each k As IKnownFolder In {Documents(), Music(), Pictures(), Videos()}
                    Dim l As New ShellLibrary(k.LocalizedName, True)
                    l.Add(k.Path)
                Next
            End If
            Return KF("1B3EA5DC-B587-4786-B4EF-BD1DC332AEAE", "Libraries", "Libraries", p)
        End Function

        Friend Shared Function All() As IKnownFolder()
            Return {Desktop(), Computer(), Network(), Documents(), Downloads(), Pictures(), Music(), Videos(), Templates(), PublicPictures(),
                PublicMusic(), PublicVideos(), RecordedTV(), Playlists(), Ringtones(), Games(), Favorites(), Contacts(), RecycleBin(), ProgramFiles(),
                ProgramFilesX64(), ProgramFilesX86(), Cookies(), History(), CDBurning(), Libraries(), DocumentsLibrary(), PicturesLibrary(),
                MusicLibrary(), VideosLibrary(), RecordedTVLibrary()}
        End Function
    End Class

    Public NotInheritable Class KnownFolderHelper
        ''' <summary>The known folder at this path, or Nothing when the path is none.</summary>
        Public Shared Function FromParsingName(ByVal parsingName As String) As IKnownFolder
            Dim p As String = ShellObject.Norm(parsingName)
            Return KnownFolders.All.FirstOrDefault(Function(k) k.Path = p)
        End Function
    End Class

End Namespace
