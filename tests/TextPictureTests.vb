Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports GaltaRel.DataManipulator
Imports GaltaRel.Picture

''' <summary>
''' Tests for text conversion, text measuring, picture conversion, printing and size and culture
''' formatting; the printing tests read back the PDFs that cups-pdf writes into PdfFolder.
''' </summary>
Public Class TextPictureTests
    ' cups-pdf writes each job the default queue prints into ~/PDF (tests/run.sh sets the queue up).
    Private Shared ReadOnly PdfFolder As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    ''' <summary>
    ''' Polls up to 60 times, half a second apart (about 30 seconds), for a PDF written at or after
    ''' Since, then runs Tool on it and returns its output with CRs removed, or Nothing if no PDF
    ''' appears in time.
    ''' </summary>
    Private Shared Function PrintedText(ByVal Since As Date, Optional ByVal Layout As String = "-raw", Optional ByVal Tool As String = "pdftotext") As String
        For i As Integer = 1 To 60
            ' If several PDFs qualify, the first one GetFiles lists is taken.
            Dim Pdf = If(Directory.Exists(PdfFolder), Directory.GetFiles(PdfFolder, "*.pdf").Where(Function(f) File.GetLastWriteTime(f) >= Since).FirstOrDefault, Nothing)
            If Pdf IsNot Nothing Then
                Threading.Thread.Sleep(500)
                ' For pdftotext the trailing "-" sends the text to standard output, giving for
                ' example: pdftotext -raw "<folder>/x.pdf" -; pdfimages gets no "-" and prints its
                ' listing.
                Dim P = Process.Start(New ProcessStartInfo(Tool, Layout & " """ & Pdf & """" & If(Tool = "pdftotext", " -", "")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Dim Text = P.StandardOutput.ReadToEnd()
                ' Deleting the read PDF lets a later call with the same Since find only newer
                ' jobs.
                File.Delete(Pdf)
                Return Text.Replace(vbCr, "")
            End If
            Threading.Thread.Sleep(500)
        Next
        Return Nothing
    End Function

    ' Answers the modal dialog a print job opens: OK on the print dialog, Close on the preview.
    Private Shared Function Answer(ByVal Shown As List(Of String)) As Timer
        ' A Windows Forms timer ticks on the UI message loop, so it keeps firing while a modal
        ' print dialog runs its own loop; the caller must dispose it to stop it.
        Dim T As New Timer With {.Interval = 300}
        AddHandler T.Tick, Sub()
                               For Each F As Form In Application.OpenForms
                                   ' Hidden forms and forms of type PrintingDialog are left alone
                                   ' and not recorded, so Shown lists only answered forms.
                                   If Not F.Visible OrElse F.GetType.Name = "PrintingDialog" Then Continue For
                                   Shown.Add(F.GetType.Name)
                                   If F.AcceptButton IsNot Nothing Then F.AcceptButton.PerformClick() Else F.Close()
                                   ' Only one form is answered per tick, so Shown keeps the order
                                   ' the dialogs appeared.
                                   Exit For
                               Next
                           End Sub
        T.Start()
        Return T
    End Function

    <Fact>
    Public Sub ConvertTextGivesPlainText()
        Using T As New TempFolder
            ' True means the second argument is a file path; its RTF bold markup is dropped in the
            ' TXT result read from the shared ReturnData.
            Assert.True(TextProcs.ConvertText(True, T.File("a.rtf", "{\rtf1\ansi Hello \b bold\b0  text\par}"), TextProcs.TextTypes.TXT))
            Assert.Equal("Hello bold text", CStr(TextProcs.ReturnData).Trim)
            ' False means the second argument is the text itself, read as HTML: the br tag becomes
            ' CRLF and the other tags are removed.
            Assert.True(TextProcs.ConvertText(False, "<p>Hi<br>there <b>you</b></p>", TextProcs.TextTypes.TXT, TextProcs.TextTypes.HTML))
            Assert.Equal("Hi" & vbCrLf & "there you", TextProcs.ReturnData)
            Assert.False(TextProcs.ConvertText(True, T.File("missing.txt"), TextProcs.TextTypes.TXT))
            ' A failed conversion resets ReturnData to Nothing, so the previous result does not
            ' linger.
            Assert.Null(TextProcs.ReturnData)
            ' Text is cut at the first null char: "ab" & vbNullChar & "c" gives "ab".
            Assert.Equal("ab", TextProcs.TrimToNull("ab" & vbNullChar & "c"))
            Assert.Equal("/tmp/a b.txt", New TextProcs().URLDecode("file:///tmp/a%20b.txt"))
            Assert.Equal(System.Text.Encoding.ASCII.CodePage, TextProcs.FindEncoding("us-ascii").CodePage)
        End Using
    End Sub

    ''' <summary>
    ''' The file always holds the same RTF text. A .rtf or .txt extension overrides the passed type,
    ''' but a .htm file is converted only when a known type is passed.
    ''' </summary>
    <Theory>
    <InlineData("a.rtf", TextProcs.TextTypes.HTML, "<b>Hi</b>")>
    <InlineData("a.txt", TextProcs.TextTypes.RTF, "{\rtf1\ansi <b>Hi</b>\par}")>
    <InlineData("a.htm", TextProcs.TextTypes.HTML, "{\rtf1\ansi Hi\par}")>
    <InlineData("a.htm", TextProcs.TextTypes.UNKNOWN, Nothing)>
    Public Sub ConvertTextTakesTypeFromExtension(ByVal Name As String, ByVal Passed As TextProcs.TextTypes, ByVal Expected As String)
        Using T As New TempFolder
            Assert.Equal(Expected IsNot Nothing, TextProcs.ConvertText(True, T.File(Name, "{\rtf1\ansi <b>Hi</b>\par}"), TextProcs.TextTypes.TXT, Passed))
            ' The ?. keeps Nothing for the failing UNKNOWN row instead of throwing.
            Assert.Equal(Expected, CStr(TextProcs.ReturnData)?.Trim)
        End Using
    End Sub

    <Fact>
    Public Sub MeasuresTextInSoftFont()
        Assert.True(TextProcs.TextHeight("a" & vbLf & "b") > TextProcs.TextHeight("a"))
        ' The second argument acts as a floor: a single "a" measured with 500 reports exactly 500.
        Assert.True(TextProcs.TextLenght("A rather long line of text", 5) > 5)
        Assert.Equal(500, TextProcs.TextLenght("a", 500))
    End Sub

    <Fact>
    Public Sub ConvertsPictures()
        Using T As New TempFolder
            Dim Bmp As New Bitmap(3, 2)
            ' Setting the bottom-right pixel red gives the round trip a pixel to check.
            Bmp.SetPixel(2, 1, Color.Red)
            Dim Bytes = ImageConvert.BmpToBytes(Bmp)
            Assert.Equal(New Byte() {&HAE, &H42, &H60, &H82}, Bytes.Skip(Bytes.Length - 4).ToArray) ' ends with PNG's IEND
            Assert.Equal(Color.Red.ToArgb, CType(ImageConvert.BytesToImg(Bytes), Bitmap).GetPixel(2, 1).ToArgb)
            Assert.True(ImageConvert.ConvertImage(Bytes, T.File("a.bmp"), True))
            Assert.True(ImageConvert.ConvertImage(T.File("a.bmp"), T.File("b.gif"), True))
            ' The Image overload writing again to b.gif, which the previous call created, returns
            ' False.
            Assert.False(ImageConvert.ConvertImage(Image.FromFile(T.File("a.bmp")), T.File("b.gif"), True))
            Assert.True(ImageConvert.ConvertImage(Image.FromFile(T.File("b.gif")), T.File("c.png"), False))
            ' The 3 by 2 size survives the bmp, gif and png conversions.
            Assert.Equal(New Size(3, 2), Image.FromFile(T.File("c.png")).Size)
        End Using
    End Sub

    <Fact>
    Public Sub PrintsTextFileToDefaultPrinter()
        Using T As New TempFolder
            ' The 150 rows are checked after splitting on form feeds too, since pdftotext marks
            ' page breaks with form feeds.
            Dim Lines = Enumerable.Range(1, 150).Select(Function(i) "row " & i).ToArray
            Dim Since = Date.Now.AddSeconds(-1), Pr As New Prints
            Pr.PrintTextFile(T.File("doc.txt", String.Join(vbLf, Lines)))
            Dim Text = PrintedText(Since)
            ' PrintTextFile puts the file name on the first line, before the text.
            Assert.StartsWith("doc.txt" & vbLf, Text)
            Assert.Equal(Lines, Text.Split({vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("row")).ToArray)
            ' A missing file prints nothing (not doc.txt's text again), so the next job is the first to land.
            Pr.PrintTextFile(T.File("gone.txt"))
            Pr.PrintTextFile(T.File("end.txt", "end"))
            ' The same Since works here because PrintedText deleted the first PDF.
            Assert.StartsWith("end.txt" & vbLf & "end" & vbLf, PrintedText(Since))
        End Using
    End Sub

    <Fact>
    Public Sub PrintsTextWithoutHeaderLineAfterLine()
        Dim Since = Date.Now.AddSeconds(-1)
        Call New Prints With {.TekstToPrint = "one" & vbLf & "two"}.PrintText()
        ' TekstToPrint is printed without the file-name header; -layout keeps each line on its own
        ' output line.
        Assert.StartsWith("one" & vbLf & "two" & vbLf, PrintedText(Since, "-layout"))
    End Sub

    <Fact>
    Public Sub PreviewsAndPrintsImage()
        Dim Shown As New List(Of String), Pr As New Prints
        Dim Since = Date.Now.AddSeconds(-1)
        ' The timer must run before the first modal call, or the preview would block the test.
        Dim Answering = Answer(Shown)
        Try
            Pr.ImageToPrint = New Bitmap(200, 100)
            Pr.PrintPreviewImage()
            ' PrintPreviewImage leaves ImageToPrint as Nothing, so a new bitmap is assigned before
            ' printing.
            Assert.Null(Pr.ImageToPrint)
            Pr.ImageToPrint = New Bitmap(2000, 1000)
            Graphics.FromImage(Pr.ImageToPrint).Clear(Color.Black)
            Pr.PrintOptionsImage(Nothing)
        Finally
            ' Disposing in Finally stops the timer from answering dialogs in later tests.
            Answering.Dispose()
        End Try
        Assert.Equal({"PrintPreviewDialog", "DialogForm"}, Shown)
        ' The picture larger than the page fills the page's width (A4 or Letter): its pixels over its ppi, in hundredths of an inch.
        Dim Listed() As String = PrintedText(Since, "-list", "pdfimages").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' pdfimages -list prints two header lines, then one row per image; field 3 is the width in
        ' pixels and field 12 the x-ppi. For example, 2000 px at 240 ppi gives 2000*100\240 = 833.
        Assert.InRange(CInt(Listed(3)) * 100 \ CInt(Listed(12)), 827, 850)
    End Sub

    <Theory>
    <InlineData(1023, Helper.CurrencyMethoda.Auto, "1,023 bytes")>
    <InlineData(1024, Helper.CurrencyMethoda.Auto, "1 KB")>
    <InlineData(1536, Helper.CurrencyMethoda.Auto, "1.50 KB")>
    <InlineData(1048575, Helper.CurrencyMethoda.Auto, "1,024 KB")>
    <InlineData(1048576, Helper.CurrencyMethoda.Auto, "1 MB")>
    <InlineData(1073741824, Helper.CurrencyMethoda.Auto, "1 GB")>
    <InlineData(1536, Helper.CurrencyMethoda.bytes, "1,536 bytes")>
    <InlineData(1536, Helper.CurrencyMethoda.KB, "1.50 KB")>
    <InlineData(3145728, Helper.CurrencyMethoda.MB, "3 MB")>
    <InlineData(1610612736, Helper.CurrencyMethoda.GB, "1.50 GB")>
    Public Sub CurrencyToStringPicksUnit(ByVal Size As Long, ByVal Method As Helper.CurrencyMethoda, ByVal Expected As String)
        Dim Was = Threading.Thread.CurrentThread.CurrentCulture
        ' en-US fixes the "," and "." separators; the thread's culture is restored in Finally so
        ' other tests keep it.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Assert.Equal(Expected, Helper.CurrencyToString(False, Size, Method, True))
            ' Without the last argument only the number is returned, without the unit.
            Assert.Equal(Expected.Split(" "c)(0), Helper.CurrencyToString(False, Size, Method))
            ' True rounds to a whole number: 1792 bytes are 1.75 KB, giving "2".
            Assert.Equal("2", Helper.CurrencyToString(True, 1792, Helper.CurrencyMethoda.KB))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Was
        End Try
    End Sub

    <Fact>
    Public Sub FindCultureInfoByNameOrNativeName()
        ' The name match ignores case.
        Assert.Equal("pl-PL", Helper.FindCultureInfo("PL-pl").Name)
        ' With True, the native name is matched, also ignoring case.
        Assert.Equal("pl-PL", Helper.FindCultureInfo(True, CultureInfo.GetCultureInfo("pl-PL").NativeName.ToUpper).Name)
        ' An unknown name falls back to the current culture.
        Assert.Equal(CultureInfo.CurrentCulture.Name, Helper.FindCultureInfo("xx-nowhere").Name)
    End Sub
End Class
