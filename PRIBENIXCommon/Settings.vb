Imports Microsoft.Win32

''' <summary>
''' The program's options in use.
''' </summary>
Public NotInheritable Class Options
    ''' <summary>Font of the program's windows and prints.</summary>
    Public Shared SoftFont As Font = Control.DefaultFont
    ''' <summary>Extensions (".psd.svg", searched with InStr) whose thumbnails are drawn square.</summary>
    Public Shared RenderedThumbnails As String = ""
End Class

Public NotInheritable Class DataRoutines

    ''' <summary>
    ''' The text between the first StartMark and the next EndMark after it; "" when either is
    ''' missing.
    ''' </summary>
    Public Shared Function BetweenChars(ByVal Text As String, ByVal StartMark As String, ByVal EndMark As String) As String
        Dim First As Integer = Text.IndexOf(StartMark, StringComparison.Ordinal)
        If First < 0 Then Return ""
        First += StartMark.Length
        Dim Last As Integer = Text.IndexOf(EndMark, First, StringComparison.Ordinal)
        If Last < 0 Then Return ""
        Return Text.Substring(First, Last - First)
    End Function

    ''' <summary>
    ''' Orders strings ignoring case, as OrderOfSort says; SortOrder.None leaves them as equal.
    ''' </summary>
    Public Class ArrayStringSorter
        Implements IComparer
        Public OrderOfSort As SortOrder
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Select Case OrderOfSort
                Case SortOrder.Ascending : Return String.Compare(CStr(x), CStr(y), True)
                Case SortOrder.Descending : Return String.Compare(CStr(y), CStr(x), True)
            End Select
            Return 0
        End Function
    End Class

End Class

''' <summary>
''' The program's settings in the registry, under Software\(program name)\Section.
''' </summary>
Public NotInheritable Class Reg

    ''' <summary>
    ''' Value Name of Section, of the current user (CurrentUser True) or of the machine;
    ''' DefaultValue where none is stored.
    ''' </summary>
    Public Shared Function GetValue(ByVal CurrentUser As Boolean, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
        Dim Root As RegistryKey = If(CurrentUser, Registry.CurrentUser, Registry.LocalMachine)
        Using Key As RegistryKey = Root.OpenSubKey("Software\" & Application.ProductName & "\" & Section)
            If Key Is Nothing Then Return DefaultValue
            Return Key.GetValue(Name, DefaultValue)
        End Using
    End Function

End Class

''' <summary>
''' The program's settings file, Settings.ini in the user's application data folder.
''' </summary>
Public NotInheritable Class Ini

    ''' <summary>
    ''' Writes Key=Value into [Section], replacing the key's line or adding the key and section
    ''' where missing. Names match ignoring case.
    ''' </summary>
    Public Shared Sub SaveStrVal(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim FilePath As String = IO.Path.Combine(Application.UserAppDataPath, "Settings.ini")
        Dim Lines As New List(Of String)
        If IO.File.Exists(FilePath) Then Lines.AddRange(IO.File.ReadAllLines(FilePath))
        Dim At As Integer = Lines.FindIndex(Function(L) L.Trim().Equals("[" & Section & "]", StringComparison.OrdinalIgnoreCase)) + 1
        If At = 0 Then Lines.Add("[" & Section & "]") : At = Lines.Count
        Do While At < Lines.Count AndAlso Not Lines(At).TrimStart().StartsWith("[")
            If Lines(At).Split("="c)(0).Trim().Equals(Key, StringComparison.OrdinalIgnoreCase) Then Lines.RemoveAt(At) : Exit Do
            At += 1
        Loop
        Lines.Insert(At, Key & "=" & Value)
        IO.File.WriteAllLines(FilePath, Lines)
    End Sub

End Class

Public NotInheritable Class Drives

    Public Structure DriveData
        Public DriveType As IO.DriveType
        ''' <summary>Bytes free to the current user.</summary>
        Public FreeSizeB As Long
        Public TotalSizeB As Long
        ''' <summary>Why the sizes could not be read.</summary>
        Public Erroro As String
    End Structure

    ''' <summary>The drive OneDriveInfo read last.</summary>
    Public Shared DRW As DriveData

    ''' <summary>
    ''' Fills DRW for the drive that holds DrivePath. False, with the reason in DRW.Erroro, when
    ''' the sizes cannot be read (DRW.DriveType is still set when the drive is known).
    ''' </summary>
    Public Shared Function OneDriveInfo(ByVal DrivePath As String) As Boolean
        DRW = New DriveData
        Try
            Dim Drive As New IO.DriveInfo(IO.Path.GetPathRoot(DrivePath))
            DRW.DriveType = Drive.DriveType
            DRW.FreeSizeB = Drive.AvailableFreeSpace
            DRW.TotalSizeB = Drive.TotalSize
            Return True
        Catch Ex As Exception
            DRW.Erroro = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The picture of a drive of DriveType; the program's drive pictures are not at hand, so it
    ''' is a blank one.
    ''' </summary>
    Public Shared Function GetDiskDefaultIcon(ByVal DriveType As IO.DriveType, ByVal DrivePath As String) As Bitmap
        Return New Bitmap(32, 32)
    End Function

End Class
