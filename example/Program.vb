' The example host: a form with the Explorer control on the folder given on the command line
' (the current folder if none), printing the control's events and Helper.Connection to the console.
Imports GaltaRel

Module Program
    Sub Main(ByVal Args As String())
        Dim Ex As New Explorer With {.Dock = DockStyle.Fill, .ShowDriveStat = True, .LetsGo = True}
        AddHandler Ex.Informacja, Sub(One, Two, Three) Console.WriteLine("Informacja {0}: {1} {2}", One, Two, Three)
        AddHandler Ex.Connection, Sub(ID, Data1, Data2) Console.WriteLine("Connection {0}: {1} {2}", ID, Data1, Data2)
        AddHandler Ex.NowSource, Sub(MainParentDir, She) Console.WriteLine("NowSource: {0}", She.Path)
        AddHandler Ex.GetGui, Sub() Console.WriteLine("GetGui")
        AddHandler Ex.ListFiles, Sub(FileName, IsFolder) Console.WriteLine("ListFiles: {0} {1}", FileName, IsFolder)
        ' Helper here is GaltaRel's, through Imports GaltaRel. Its event hands over
        ' PRIBENIXCommon's enums, which OnConnection names in full because both Helper modules are
        ' in scope.
        AddHandler Helper.Connection, AddressOf OnConnection
        Dim F As New Form With {.Text = "GaltaRel Explorer", .Width = 900, .Height = 600}
        F.Controls.Add(Ex)
        ' Init and the loading run only once the form has been shown, so the control already has
        ' its window handle and its size.
        AddHandler F.Shown, Sub()
                                Ex.Init(True)
                                Ex.SetViewStyle(Helper.ListViewStyle.Details)
                                Ex.LoadingFilesContents(If(Args.Length > 0, Args(0), CurDir()))
                            End Sub
        Application.Run(F)
    End Sub

    ''' <summary>
    ''' AddData and AddData2 are ByRef so that a handler can send values back; this handler leaves
    ''' them as they came.
    ''' </summary>
    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Console.WriteLine("Helper.Connection {0} {1}: {2} {3} {4}", HpId, ID, SIData1, SIData2, PlainText)
    End Sub
End Module
