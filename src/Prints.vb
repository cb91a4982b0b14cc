' Prints plain-text files and images through a PrintDocument whose PrintPage handler draws either
' an image or text, depending on which entry method ran last. PrintTextFile reads a .txt file into
' TekstToPrint and calls PrintText, which prints straight to the default printer, while
' PrintPreviewImage and PrintOptionsImage show a preview or a printer dialog for ImageToPrint.
' Callers set ImageToPrint and DocName first, because PrintPage reads them during the job and they
' are cleared afterwards. Each entry method builds a new zero-margin PrintDocument, and
' PrintByProcess instead hands a file to the shell's print verb on a background thread.
Option Compare Text

Public Class Prints

    Public ImageToPrint As Image
    Public TekstToPrint As String
    Private PrintFont As Font


    Private WithEvents m_PrintDocument As Printing.PrintDocument

    Private PrintPreviewDialog1 As New PrintPreviewDialog

    Private PrintDialog1 As New PrintDialog

    Private WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker

    Private MyProcess As Process

    ''' <summary>
    ''' The reader lives across PrintPage calls, so each page continues from the line where the
    ''' previous page stopped.
    ''' </summary>
    Private TekstReader As IO.StringReader

    Public DocName As String

    ''' <summary>
    ''' Each entry method sets this before printing, and it picks the branch in PrintPage.
    ''' </summary>
    Private WhatPrinting As PrintTypes

    Private Enum PrintTypes
        Obraz
        Tekst
    End Enum


    Public Sub PrintTextFile(ByVal vPathToPrint As String)

        On Error Resume Next

        DocName = IO.Path.GetFileName(vPathToPrint)

        ' Only a .txt extension, in any letter case, is printed; every other file returns without
        ' output.
        Select Case LCase(IO.Path.GetExtension(vPathToPrint))

            Case ".txt"

                TekstToPrint = My.Computer.FileSystem.ReadAllText(vPathToPrint)
                ' A failed read leaves before PrintText, so text kept from an earlier call is not
                ' printed again.
                If Err.Number <> 0 Then Exit Sub

                PrintText()

            Case Else
                Exit Sub
        End Select

    End Sub


#Region "Text"

    Public Sub PrintText()

        On Error Resume Next

        WhatPrinting = PrintTypes.Tekst

        m_PrintDocument = New Printing.PrintDocument
        ' With OriginAtMargins False, drawing at (0,0) starts at the printable area's corner
        ' rather than at the margins.
        m_PrintDocument.OriginAtMargins = False

        m_PrintDocument.DocumentName = DocName

        Dim pgSt As New Printing.PageSettings

        pgSt.Margins.Left = 0
        pgSt.Margins.Top = 0
        pgSt.Margins.Right = 0
        pgSt.Margins.Bottom = 0

        m_PrintDocument.DefaultPageSettings = pgSt

        ' A fresh reader over the whole text makes the first PrintPage start at the first line.
        TekstReader = New IO.StringReader(TekstToPrint)

        PrintFont = PRIBENIXCommon.Options.SoftFont

        m_PrintDocument.Print()

    End Sub

#End Region

#Region "Image"

    Public Sub PrintPreviewImage()

        On Error Resume Next


        WhatPrinting = PrintTypes.Obraz

        m_PrintDocument = New Printing.PrintDocument
        m_PrintDocument.OriginAtMargins = False

        m_PrintDocument.DocumentName = DocName

        Dim pgSt As New Printing.PageSettings

        pgSt.Margins.Left = 0
        pgSt.Margins.Top = 0
        pgSt.Margins.Right = 0
        pgSt.Margins.Bottom = 0

        m_PrintDocument.DefaultPageSettings = pgSt

        PrintPreviewDialog1.Document = m_PrintDocument
        ' The preview renders pages through PrintPage while the dialog is open, so ImageToPrint
        ' must stay set until the dialog closes.
        PrintPreviewDialog1.ShowDialog()

        ImageToPrint = Nothing

    End Sub

    Public Sub PrintOptionsImage(ByVal OwnerForm As Form)

        On Error Resume Next


        WhatPrinting = PrintTypes.Obraz

        m_PrintDocument = New Printing.PrintDocument
        m_PrintDocument.OriginAtMargins = False

        m_PrintDocument.DocumentName = DocName

        Dim pgSt As New Printing.PageSettings

        pgSt.Margins.Left = 0
        pgSt.Margins.Top = 0
        pgSt.Margins.Right = 0
        pgSt.Margins.Bottom = 0

        m_PrintDocument.DefaultPageSettings = pgSt


        PrintDialog1.Document = m_PrintDocument
        PrintDialog1.UseEXDialog = True
        ' Nothing prints unless the user confirms, and ImageToPrint is cleared either way, so a
        ' retry needs the image set again.
        If PrintDialog1.ShowDialog(OwnerForm) = Windows.Forms.DialogResult.OK Then m_PrintDocument.Print()


        ImageToPrint = Nothing

    End Sub

#End Region

    Private Sub m_PrintDocument_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles m_PrintDocument.EndPrint

        On Error Resume Next

        DocName = ""
        ' This runs after image jobs too; if no text job has created a reader yet, the call fails
        ' and the error is ignored.
        TekstReader.Dispose()

    End Sub


    Private Sub m_PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles m_PrintDocument.PrintPage

        On Error Resume Next
        Dim Area As RectangleF = e.PageSettings.PrintableArea ' Mono leaves it empty: the page serves
        If Area.IsEmpty Then Area = e.PageSettings.Bounds


        Select Case WhatPrinting

            Case PrintTypes.Obraz

                ' An image wider or taller than the area is resized to the area's size; e.g.
                ' 3000x2000 on an 800x1100 area is resized, while 600x400 is drawn at full size
                ' from the corner.
                If ImageToPrint.Width > Area.Width Or ImageToPrint.Height > Area.Height Then

                    Dim pe As New Picture.PictureEdit
                    Dim NewImage As Bitmap = pe.ResizeImage(ImageToPrint, Area.Width, Area.Height)
                    e.Graphics.DrawImage(NewImage, 0, 0, NewImage.Width, NewImage.Height)
                    ' Only the resized copy is disposed; the caller's ImageToPrint is left as it
                    ' was.
                    NewImage.Dispose()
                    pe = Nothing

                Else

                    e.Graphics.DrawImage(ImageToPrint, 0, 0)

                End If


            Case PrintTypes.Tekst
                ' Mono draws text in points, so there the page is measured in points.
                If e.PageSettings.PrintableArea.IsEmpty Then Area = New RectangleF(0, 0, Area.Width * 0.72F, Area.Height * 0.72F)

                Dim brush As Brush = New SolidBrush(Color.Black)
                Dim mesurY As Single = e.PageSettings.PrintableArea.Top
                Dim HasMorePages As Boolean = True

                Dim LineNr As Integer = 1

                ' A non-empty DocName adds a header: the name, a rule one line height below it,
                ' and body text starting two line heights down.
                If DocName > "" Then

                    e.Graphics.DrawString(DocName, PrintFont, brush, e.PageSettings.Bounds.Left, mesurY, New StringFormat)

                    mesurY = e.PageSettings.PrintableArea.Top + PrintFont.GetHeight(e.Graphics)
                    e.Graphics.DrawLine(Pens.Black, e.PageSettings.Bounds.Left, mesurY, e.PageSettings.Bounds.Width, mesurY)

                    LineNr += 1

                    mesurY = e.PageSettings.PrintableArea.Top + 2 * PrintFont.GetHeight(e.Graphics)

                End If

                While (1)

                    Dim line As String = TekstReader.ReadLine


                    e.Graphics.DrawString(line, PrintFont, brush, e.PageSettings.Bounds.Left, mesurY, New StringFormat)

                    LineNr += 1

                    mesurY += PrintFont.GetHeight(e.Graphics)

                    If mesurY + PrintFont.GetHeight(e.Graphics) > Area.Height Then

                        Exit While

                    End If

                    ' At the end of the text ReadLine returns Nothing, which draws nothing, and
                    ' HasMorePages False then stops the document from asking for another page.
                    If line Is Nothing Then
                        HasMorePages = False
                        Exit While
                    End If

                End While

                e.HasMorePages = HasMorePages
                brush.Dispose()

        End Select

    End Sub


    Public Sub PrintByProcess(ByVal vFileToPrint As String)

        On Error Resume Next


        BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        ' DoWork runs on a thread-pool thread, so this call returns at once, and the path reaches
        ' it as e.Argument.
        BackgroundWorker1.RunWorkerAsync(vFileToPrint)

    End Sub


    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        On Error Resume Next

        MyProcess = New Process

        With MyProcess
            .StartInfo.CreateNoWindow = False
            ' The shell resolves the print verb from the file type's registered print command.
            .StartInfo.Verb = "print"
            .StartInfo.FileName = e.Argument
            .Start()
            ' The method waits at most 20000 ms for the printing program, then asks its main
            ' window to close and releases the process handle.
            .WaitForExit(20000)
            .CloseMainWindow()
            .Close()
        End With

        MyProcess = Nothing
        BackgroundWorker1 = Nothing

    End Sub

End Class
