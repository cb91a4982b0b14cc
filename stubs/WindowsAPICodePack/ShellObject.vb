' Stands in for the Windows API Code Pack's ShellObject (Microsoft.WindowsAPICodePack.Shell):
' a shell item over a real file or folder of this machine, with the properties and thumbnails
' GaltaRel reads. Two objects naming the same path are equal.
Namespace Microsoft.WindowsAPICodePack.Shell

    ''' <summary>
    ''' Equal paths after Norm give equal objects, so a folder reached through Parent equals one
    ''' from FromParsingName for the same path.
    ''' </summary>
    Public Class ShellObject
        Implements IDisposable
        Private ReadOnly _path As String

        Friend Sub New(ByVal p As String)
            _path = Norm(p)
        End Sub

        ''' <summary>A full path without a trailing separator ("/" stays as it is).</summary>
        Friend Shared Function Norm(ByVal p As String) As String
            Dim f As String = IO.Path.GetFullPath(p)
            If f.Length > 1 Then f = f.TrimEnd(IO.Path.DirectorySeparatorChar)
            Return f
        End Function

        Public Shared Function FromParsingName(ByVal parsingName As String) As ShellObject
            If Not (File.Exists(parsingName) OrElse Directory.Exists(parsingName)) Then Throw New FileNotFoundException("No such item", parsingName)
            Return New ShellObject(parsingName)
        End Function

        Public ReadOnly Property ParsingName As String
            Get
                Return _path
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Dim n As String = IO.Path.GetFileName(_path)
                Return If(n = "", _path, n)
            End Get
        End Property

        ''' <summary>The containing folder, or Nothing at the root.</summary>
        Public ReadOnly Property Parent As ShellObject
            Get
                Dim d As String = IO.Path.GetDirectoryName(_path)
                Return If(d Is Nothing, Nothing, New ShellObject(d))
            End Get
        End Property

        Public ReadOnly Property Properties As ShellProperties
            Get
                Return New ShellProperties(_path)
            End Get
        End Property

        Public ReadOnly Property Thumbnail As ShellThumbnail
            Get
                Return New ShellThumbnail(_path)
            End Get
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim o As ShellObject = TryCast(obj, ShellObject)
            Return o IsNot Nothing AndAlso o._path = _path
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _path.GetHashCode()
        End Function

        ' Nothing is held open, so there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ShellProperties
        Private ReadOnly _path As String
        Friend Sub New(ByVal p As String)
            _path = p
        End Sub
        Public ReadOnly Property System As PropertySystem
            Get
                Return New PropertySystem(_path)
            End Get
        End Property
    End Class

    ''' <summary>System.FileExtension, System.FileAttributes and System.ItemTypeText, read from the item.</summary>
    Public Class PropertySystem
        Private ReadOnly _path As String
        Friend Sub New(ByVal p As String)
            _path = p
        End Sub
        Public ReadOnly Property FileExtension As ShellProperty(Of String)
            Get
                Return New ShellProperty(Of String)(IO.Path.GetExtension(_path))
            End Get
        End Property
        Public ReadOnly Property FileAttributes As ShellProperty(Of UInteger)
            Get
                Return New ShellProperty(Of UInteger)(CUInt(File.GetAttributes(_path)))
            End Get
        End Property
        ''' <summary>"File folder" for a folder, else "EXT File" (or "File" without an extension).</summary>
        Public ReadOnly Property ItemTypeText As ShellProperty(Of String)
            Get
                Dim ext As String = IO.Path.GetExtension(_path)
                If Directory.Exists(_path) Then Return New ShellProperty(Of String)("File folder")
                ' The type text is built from the extension here, for example "TXT File" for
                ' a.txt, whereas the shell reports the type name registered for that extension, as
                ' Explorer shows it.
                Return New ShellProperty(Of String)(If(ext = "", "File", ext.Substring(1).ToUpper & " File"))
            End Get
        End Property
    End Class

    Public Class ShellProperty(Of T)
        Public ReadOnly Property Value As T
        Friend Sub New(ByVal v As T)
            Value = v
        End Sub
    End Class

    ''' <summary>An image file's own picture scaled to fit the size, else a blank (transparent) bitmap.</summary>
    Public Class ShellThumbnail
        Private ReadOnly _path As String
        Friend Sub New(ByVal p As String)
            _path = p
        End Sub
        Public ReadOnly Property MediumBitmap As Bitmap
            Get
                Return Make(96)
            End Get
        End Property
        Public ReadOnly Property LargeBitmap As Bitmap
            Get
                Return Make(256)
            End Get
        End Property
        Public ReadOnly Property ExtraLargeBitmap As Bitmap
            Get
                Return Make(1024)
            End Get
        End Property
        Private Function Make(ByVal s As Integer) As Bitmap
            Dim ext As String = IO.Path.GetExtension(_path).ToLower
            ' Missing paths and files that are not of these image types get a blank bitmap of s by
            ' s pixels here, where the shell would give the file type's icon or a rendered
            ' preview.
            If Not File.Exists(_path) OrElse Array.IndexOf({".bmp", ".gif", ".jpg", ".jpeg", ".png", ".tif", ".tiff", ".ico"}, ext) < 0 Then Return New Bitmap(s, s)
            Using img As Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(_path)))
                Dim k As Double = Math.Min(s / img.Width, s / img.Height)
                Return New Bitmap(img, Math.Max(1, CInt(img.Width * k)), Math.Max(1, CInt(img.Height * k)))
            End Using
        End Function
    End Class

End Namespace
