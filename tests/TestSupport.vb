<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh folder for one test, removed afterwards.
''' </summary>
Public Class TempFolder
    Implements IDisposable
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "galtarel-" & Guid.NewGuid.ToString("N"))
    Public Sub New()
        Directory.CreateDirectory(Path)
    End Sub
    Public Function File(ByVal Name As String, Optional ByVal Text As String = Nothing) As String
        Dim P As String = IO.Path.Combine(Path, Name)
        If Text IsNot Nothing Then Directory.CreateDirectory(IO.Path.GetDirectoryName(P)) : IO.File.WriteAllText(P, Text)
        Return P
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Path, True)
        Catch
        End Try
    End Sub
End Class
