' Stands in for the Windows Script Host object model's shortcuts (IWshRuntimeLibrary:
' WshShell, WshShellClass, IWshShortcut). A shortcut is kept as a plain text file of
' "Name=Value" lines; CreateShortcut of an existing shortcut file reads them back.
Namespace IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut
            Return New IWshShortcut(PathLink)
        End Function
    End Class

    Public Class WshShellClass
        Inherits WshShell
    End Class

    Public Class IWshShortcut
        Private Shared ReadOnly Names As String() = {"TargetPath", "Arguments", "Description", "Hotkey", "IconLocation", "WorkingDirectory", "WindowStyle"}
        Private ReadOnly _file As String
        Public Property TargetPath As String = ""
        Public Property Arguments As String = ""
        Public Property Description As String = ""
        Public Property Hotkey As String = ""
        Public Property IconLocation As String = ",0"
        Public Property WorkingDirectory As String = ""
        ''' <summary>1 normal, 3 maximized, 7 minimized.</summary>
        Public Property WindowStyle As Integer = 1

        Friend Sub New(ByVal file As String)
            _file = IO.Path.GetFullPath(file)
            If Not IO.File.Exists(_file) Then Exit Sub
            For Each l As String In IO.File.ReadAllLines(_file)
                Dim i As Integer = l.IndexOf("=")
                If i > 0 AndAlso Array.IndexOf(Names, l.Substring(0, i)) >= 0 Then CallByName(Me, l.Substring(0, i), CallType.Let, l.Substring(i + 1))
            Next
        End Sub

        Public Sub Save()
            IO.File.WriteAllLines(_file, Array.ConvertAll(Names, Function(n) n & "=" & CStr(CallByName(Me, n, CallType.Get))))
        End Sub
    End Class

End Namespace
