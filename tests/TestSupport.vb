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

''' <summary>
''' Answers the modal windows a job opens, as a user would: until disposed (with Once, until it has
''' answered one), a timer presses the button captioned Button in each visible window that has one,
''' typing Text into the window's first box first. Count tells how many windows were answered.
''' </summary>
Public Class Answering
    Implements IDisposable
    Private ReadOnly Tm As New Windows.Forms.Timer With {.Interval = 50}
    Public Count As Integer
    Public Sub New(ByVal Button As String, Optional ByVal Text As String = Nothing, Optional ByVal Once As Boolean = False)
        AddHandler Tm.Tick, Sub()
                                For Each F As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList
                                    If Not F.Visible Then Continue For
                                    Dim All As New List(Of Windows.Forms.Control) From {F}
                                    Dim i As Integer
                                    While i < All.Count
                                        All.AddRange(All(i).Controls.Cast(Of Windows.Forms.Control)) : i += 1
                                    End While
                                    Dim B = All.OfType(Of Windows.Forms.Button).FirstOrDefault(Function(x) x.Text.Replace("&", "") = Button)
                                    If B Is Nothing Then Continue For
                                    If Text IsNot Nothing Then All.OfType(Of Windows.Forms.TextBox).First.Text = Text
                                    Count += 1
                                    If Once Then Tm.Dispose()
                                    B.PerformClick()
                                    Exit Sub
                                Next
                            End Sub
        Tm.Start()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Tm.Dispose()
    End Sub
End Class
