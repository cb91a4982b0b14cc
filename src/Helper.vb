' Holds application-wide shared state and small utilities: a byte-count formatter that scales by
' powers of 1024, two culture lookups that fall back to the application culture, the enums and
' structures other code uses to describe browser actions, action results, shell entries and scan
' outcomes, and a shared Connection event. Every field here is Shared, so all callers read and
' write the same values. Code raises the event through RaiseMyEvent, and every handler attached to
' the shared event gets the same arguments, with two by-reference slots through which handlers can
' pass values back.
Option Compare Text

Imports PRIBENIXCommon.Options

Imports System.Globalization
Imports System.IO
Imports System.Collections.ObjectModel
Imports Microsoft.VisualBasic.FileIO.FileSystem


Imports System.Diagnostics.FileVersionInfo

Public Class Helper

    Public Shared MyLang As String
    Public Shared SoftName As String
    Public Shared SoftPath As String

    Public Shared ProcessorHwnd As IntPtr

    Public Shared ActionState As ActionResults

    ''' <summary>
    ''' Auto lets CurrencyToString pick the unit itself; the other members force a fixed divisor.
    ''' </summary>
    Public Enum CurrencyMethoda
        bytes
        KB
        MB
        GB
        Auto
    End Enum

    ''' <summary>
    ''' Divides the byte count by 1024 once per unit step, then formats it: with two decimals and a
    ''' trailing ".00" stripped when DrobneOut is False, or with no fractional digits when it is
    ''' True.
    ''' </summary>
    Public Shared Function CurrencyToString(ByVal DrobneOut As Boolean, _
                                            ByVal Numer As Decimal, _
                                            ByVal Metoda As CurrencyMethoda, _
                                            Optional ByVal AddName As Boolean = False) As String

        On Error Resume Next

        Dim Liczba As Decimal

        Select Case Metoda

            Case CurrencyMethoda.Auto

                ' Auto picks the largest unit that keeps the value at or above 1, e.g. 1536 lands
                ' in the KB branch as 1536 / 1024 = 1.5; a negative count is below 1024 and stays
                ' in bytes.
                If Numer < 1024 Then : Liczba = Numer : Metoda = CurrencyMethoda.bytes
                ElseIf Numer >= 1024 And Numer < 1024 * 1024 Then : Liczba = Numer / 1024 : Metoda = CurrencyMethoda.KB
                ElseIf Numer >= 1024 * 1024 And Numer < 1024 * 1024 * 1024 Then : Liczba = Numer / 1024 / 1024 : Metoda = CurrencyMethoda.MB
                ElseIf Numer >= 1024 * 1024 * 1024 Then : Liczba = Numer / 1024 / 1024 / 1024 : Metoda = CurrencyMethoda.GB
                End If

            ' Fixed units divide regardless of size, so 512 bytes asked for in MB becomes about
            ' 0.000488, which formats as "0.00" and is then cut to "0".
            Case CurrencyMethoda.bytes : Liczba = Numer
            Case CurrencyMethoda.KB : Liczba = Numer / 1024
            Case CurrencyMethoda.MB : Liczba = Numer / 1024 / 1024
            Case CurrencyMethoda.GB : Liczba = Numer / 1024 / 1024 / 1024

        End Select


        If Not DrobneOut Then
            Tempstring = FormatNumber(Liczba, 2)
            ' The suffix test expects "." as the decimal separator, e.g. 2048 bytes in KB gives
            ' "2.00" and then "2"; under a culture that writes ",00" the digits stay.
            If Right(Tempstring, 3) = ".00" Then Tempstring = Tempstring.Replace(".00", "")
            CurrencyToString = Tempstring
        Else
            CurrencyToString = FormatNumber(Liczba, 0)
        End If

        ' The Auto branch has already replaced Metoda with the unit it chose, so the appended name
        ' is a real unit such as "1.50 KB", never "Auto".
        If AddName Then CurrencyToString &= " " & Metoda.ToString()

    End Function

    ''' <summary>
    ''' These instances are created once for the class, so every part of the program that touches
    ''' them shares the same collections and table.
    ''' </summary>
    Public Shared cFilesCol As New Collection
    Public Shared cFoldersCol As New Collection
    Public Shared JustFilesTable As New HelperTables.JustFilesDataTable


    ''' <summary>
    ''' Scans every culture the framework knows and returns the first whose native name matches,
    ''' case-insensitively through LCase; with no match it returns the application's current
    ''' culture.
    ''' </summary>
    Public Shared Function FindCultureInfo(ByVal UseNativeName As Boolean, ByVal CultureNativeName As String) As System.Globalization.CultureInfo

        On Error Resume Next

        Dim DCInfo As CultureInfo = My.Application.Culture
        ' AllCultures includes neutral, specific and invariant cultures, so the order of this
        ' array decides which culture wins when several match.
        Dim cCultures() As CultureInfo = CultureInfo.GetCultures(CultureTypes.AllCultures)
        For Each c As CultureInfo In cCultures
            If LCase(c.NativeName) = LCase(CultureNativeName) Then
                Return c
            End If
        Next
        Return DCInfo

    End Function


    Public Shared Function FindCultureInfo(ByVal CultureSymbol As String) As System.Globalization.CultureInfo

        On Error Resume Next

        Dim DCInfo As CultureInfo = My.Application.Culture
        Dim cCultures() As CultureInfo = CultureInfo.GetCultures(CultureTypes.AllCultures)
        For Each c As CultureInfo In cCultures
            ' The invariant culture's Name is "", so an empty or Nothing symbol matches it here
            ' instead of reaching the fallback.
            If LCase(c.Name) = LCase(CultureSymbol) Then
                Return c
            End If
        Next
        ' Any symbol that no culture carries, such as a misspelling, returns the application
        ' culture rather than Nothing.
        Return DCInfo

    End Function


    ''' <summary>
    ''' The key image is read from the project resources once, when the shared fields are
    ''' initialized, and is then shared by all users.
    ''' </summary>
    Public Shared KeyImage As Image = My.Resources.Key

    Public Enum BrowserActions
        CutSelected
        CopySelected
        PasteSelected
        CopyTo
        MoveTo
        Refresh
        Redraw
        Rename
        Delete
        Recycle
        NewFolder
        Shortcut
        FilInfoDialog
        ToggleView
        Deselect
        SelectAll
        DeselectChecked
        SelectAllChecked
        SelectExtensions
        SelectFile
        SelectFiles
        SelectFolders
        SelectArchives
        SelectWord
        RenameDisk
        GoUp
        Run
        Dir
        EraseFolder
        FiltrBy
    End Enum

    Public Structure ActionResults
        Dim InitCount As Integer
        Dim OutCount As Integer
        Dim Succes As Boolean
        Dim Proceed As Boolean
        Dim ReturnString As String
    End Structure

    ''' <summary>
    ''' Thumb and ThumbIcon are reference types, so copying this structure copies the references and
    ''' both copies point at the same image objects.
    ''' </summary>
    Public Structure ShellFileInfo
        Dim Path As String
        Dim SystemFile As Boolean
        Dim IsFolder As Boolean
        Dim IsDisk As Boolean
        Dim IsHidden As Boolean
        Dim IsArchiveFile As Boolean
        Dim IsZip As Boolean
        Dim Pidl As IntPtr
        Dim Data1 As Long
        Dim Data2 As Object
        Dim Data3 As String
        Dim DisplayName As String
        Dim Attribute As IO.FileAttributes
        Dim Thumb As Bitmap
        Dim ThumbIcon As Icon
    End Structure

    ''' <summary>
    ''' Until something assigns it, the shared field holds 0, which is Accepted.
    ''' </summary>
    Public Shared ScanResponse As ScanFilesResponse
    Public Enum ScanFilesResponse As Integer
        Accepted
        Unsupported
        FileError
        Aborted
        DatabaseError
    End Enum


    Public Enum ListViewStyle As Integer
        Details
        SmallIcon
        LargeIcon
        List
        Tile
        Thumbnail
    End Enum


#Region "Events"

    ''' <summary>
    ''' AddData and AddData2 are passed by reference, so a handler can assign them and RaiseMyEvent
    ''' passes the new values back to its own caller.
    ''' </summary>
    Public Shared Event Connection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, _
                                   ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, _
                                   ByVal SIData1 As Object, _
                                   ByVal SIData2 As Object, _
                                   ByVal SIData3 As Object, _
                                   ByVal SIData1Plus As String, _
                                   ByVal SIData2Plus As String, _
                                   ByVal SIData3Plus As String, _
                                   ByVal PlainText As String, _
                                   ByRef AddData As Object, _
                                   ByRef AddData2 As Object)

    ''' <summary>
    ''' Omitted Object arguments arrive at handlers as the Integer 0, not Nothing, and omitted
    ''' strings as "".
    ''' </summary>
    Protected Friend Shared Sub RaiseMyEvent(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, _
                                             ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, _
                                             Optional ByVal SIData1 As Object = 0, _
                                             Optional ByVal SIData2 As Object = 0, _
                                             Optional ByVal SIData3 As Object = 0, _
                                             Optional ByVal SIData1Plus As String = "", _
                                             Optional ByVal SIData2Plus As String = "", _
                                             Optional ByVal SIData3Plus As String = "", _
                                             Optional ByVal PlainText As String = "", _
                                             Optional ByRef AddData As Object = 0, _
                                             Optional ByRef AddData2 As Object = 0)

        ' An exception thrown by one handler is swallowed here, and the handlers after it in the
        ' invocation list are not called.
        On Error Resume Next

        RaiseEvent Connection(HpId, _
                              ID, _
                              SIData1, _
                              SIData2, _
                              SIData3, _
                              SIData1Plus, _
                              SIData2Plus, _
                              SIData3Plus, _
                              PlainText, _
                              AddData, _
                              AddData2)

    End Sub

#End Region


End Class
