' Stands in for the Windows API Code Pack's ShellLibrary (Microsoft.WindowsAPICodePack.Shell):
' a library is a plain text file "<name>.library-ms" in the KnownFolders.Libraries folder,
' with lines "pinned=", "save=" (the default save folder) and one "folder=" per folder.
' Every change is written to the file at once.
Namespace Microsoft.WindowsAPICodePack.Shell

    Public Class ShellLibrary
        Private _file As String, _readOnly As Boolean, _save As String = "", _pinned As Boolean
        Private ReadOnly _folders As New List(Of String)

        Private Sub New()
        End Sub

        ''' <summary>Makes a new, empty library; an existing one is replaced only with overwrite.</summary>
        Public Sub New(ByVal libraryName As String, ByVal overwrite As Boolean)
            _file = FileOf(libraryName)
            If File.Exists(_file) AndAlso Not overwrite Then Throw New IOException("The library already exists: " & libraryName)
            Write()
        End Sub

        Private Shared Function FileOf(ByVal libraryName As String) As String
            Return IO.Path.Combine(KnownFolders.Libraries.Path, libraryName & ".library-ms")
        End Function

        Public Shared Function Load(ByVal libraryName As String, ByVal isReadOnly As Boolean) As ShellLibrary
            Return Open(FileOf(libraryName), isReadOnly)
        End Function

        Friend Shared Function Open(ByVal libraryFile As String, ByVal isReadOnly As Boolean) As ShellLibrary
            Dim l As New ShellLibrary With {._file = libraryFile, ._readOnly = isReadOnly}
            For Each s As String In File.ReadAllLines(libraryFile)
                Dim v As String = s.Substring(s.IndexOf("=") + 1)
                Select Case s.Substring(0, Math.Max(0, s.IndexOf("=")))
                    Case "pinned" : l._pinned = CBool(v)
                    Case "save" : l._save = v
                    Case "folder" : l._folders.Add(v)
                End Select
            Next
            Return l
        End Function

        Private Sub Write()
            If _readOnly Then Throw New InvalidOperationException("The library was loaded read-only.")
            File.WriteAllLines(_file, {"pinned=" & _pinned, "save=" & _save}.Concat(_folders.Select(Function(f) "folder=" & f)))
        End Sub

        Friend ReadOnly Property Folders As String()
            Get
                Return _folders.ToArray
            End Get
        End Property

        ''' <summary>"" while the library has no folder.</summary>
        Public Property DefaultSaveFolder As String
            Get
                Return _save
            End Get
            Set(ByVal value As String)
                _save = ShellObject.Norm(value)
                Write()
            End Set
        End Property

        Public Property IsPinnedToNavigationPane As Boolean
            Get
                Return _pinned
            End Get
            Set(ByVal value As Boolean)
                _pinned = value
                Write()
            End Set
        End Property

        Public Function Contains(ByVal fullPath As String) As Boolean
            Return _folders.Contains(ShellObject.Norm(fullPath))
        End Function

        ''' <summary>Adds an existing folder; the first folder added becomes the default save folder.</summary>
        Public Sub Add(ByVal folderPath As String)
            If Not Directory.Exists(folderPath) Then Throw New DirectoryNotFoundException("No such folder: " & folderPath)
            _folders.Add(ShellObject.Norm(folderPath))
            If _save = "" Then _save = _folders(0)
            Write()
        End Sub

        ''' <summary>False when the library does not hold the folder. Removing the default save folder moves it to the next folder.</summary>
        Public Function Remove(ByVal folderPath As String) As Boolean
            Dim p As String = ShellObject.Norm(folderPath)
            If Not _folders.Remove(p) Then Return False
            If _save = p Then _save = If(_folders.Count > 0, _folders(0), "")
            Write()
            Return True
        End Function

        ' Changes are already written, so there is nothing left to release.
        Public Sub Close()
        End Sub

        ''' <summary>A plain modal dialog listing the library's folders.</summary>
        Public Shared Sub ShowManageLibraryUI(ByVal libraryName As String, ByVal windowHandle As IntPtr, ByVal title As String, ByVal instruction As String, ByVal allowAllLocations As Boolean)
            Using f As New Form With {.Text = title, .StartPosition = FormStartPosition.CenterScreen},
                  lb As New ListBox With {.Dock = DockStyle.Fill},
                  ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                lb.Items.AddRange(Load(libraryName, True).Folders)
                f.Controls.AddRange({lb, New Label With {.Text = instruction, .Dock = DockStyle.Top}, ok})
                f.AcceptButton = ok
                f.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
