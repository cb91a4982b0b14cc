' Encrypts and decrypts files, strings and byte arrays. Each entry point loads options, reads or
' builds a HeaderInfo, gets and checks a password, and hands the work to a new Executors chosen by
' FileProcessingMethod. A header read from the input acts as a gate through its Proceed flag; when
' encrypting, the header actually used comes from options or from the caller. An empty password
' raises a ShowSaltForm event whose answer is read back from the shared SaltStr, and byte results
' pass through the shared FileByte. Every method runs under On Error Resume Next, so a failing
' statement is skipped and failure shows only in the returned values.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports GaltaRel.Cryptography.CryptographyHelper
Imports PRIBENIXCommon
Imports PRIBENIXCommon.Helper

Namespace Cryptography
    Public Class Cryptography
        Inherits CryptographyHelper


#Region "File"

        ''' <summary>
        ''' Decides whether a file may be opened: files without a header open at once, and headed
        ''' files open only if decryption succeeds. OutPath always holds the given path.
        ''' </summary>
        Public Shared Function CheckEncryptedToOpen(ByVal vFile As String, FileMehod As FileProcessingMethod, Optional RedirectPath As String = "") As FileCryptStatus
            On Error Resume Next
            Dim Header As HeaderInfo
            Dim ExitResults As New FileCryptStatus

            ExitResults.OutPath = vFile

            ' Reads the header in Read mode with both flags False.
            Header = ReadHeader(vFile, CryptoStreamMode.Read, False, False)

            If Header.Existing Then
                ExitResults.IsEncrypted = True
                ' The empty password forces the password prompt. The header just read is passed
                ' with CheckHeader False, so FileDecrypting uses it instead of reading the file
                ' again. The final True is FileDecrypting's OnlyForViewing argument.
                Dim Result As Helper.ActionResults = FileDecrypting(vFile, "", FileMehod, False, Header, True, False, RedirectPath, False, True)
                ExitResults.ProceedToOpen = Result.Succes
            Else
                ' Clears the shared FileByte, so bytes left by an earlier call are not taken for
                ' this plain file.
                FileByte = Nothing
                ExitResults.IsEncrypted = False
                ExitResults.ProceedToOpen = True
            End If

            Return ExitResults
        End Function


        ''' <summary>
        ''' Encrypts a file either into the shared FileByte, into another file, or into a Base64
        ''' string, as chosen by FileMehod. It returns a fresh ActionResults unchanged when any
        ''' check fails or when FileMehod names a Data value.
        ''' </summary>
        Public Shared Function FileEncrypting(ByVal vFile As String, ByVal vPass As String, ByVal UseDefaultOptions As Boolean, ByVal FileMehod As FileProcessingMethod, ByVal RedirectPath As String, ByRef vHeader As HeaderInfo, ByVal QuiteAction As Boolean) As Helper.ActionResults
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors

            Dim Header As HeaderInfo
            Dim ExitRezults As New Helper.ActionResults


            ' This header serves only as a gate through its Proceed flag. It is replaced below, so
            ' encryption never keeps settings read from the file.
            Header = ReadHeader(vFile, CryptoStreamMode.Write, Not QuiteAction, QuiteAction)

            If Not Header.Proceed Then
                Return ExitRezults
            End If

            ' File encryption with defaults builds a version 4 header from options; otherwise the
            ' caller's vHeader is used as given.
            If UseDefaultOptions Then
                Header = GetHeaderFromOptions(4)
            Else
                Header = vHeader
            End If


            If vPass = "" Then
                ' Resetting SaltStr first means a value left by an earlier prompt cannot be
                ' reused. If no handler writes SaltStr, the empty password then fails CheckPass.
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty,
                                    ConnectionTypes.ShowSaltForm,
                                    Nothing, Nothing, Nothing, "",
                                    "", "", "pass")

                ' Under Option Compare Text this test ignores case, so "Cancel" or a typed
                ' password "CANCEL" also ends the call.
                If SaltStr = "cancel" Then
                    Return ExitRezults
                Else
                    vPass = SaltStr
                End If
            End If

            ' The check applies to prompted passwords as well as to passed ones.
            If Not CheckPass(vPass) Then
                Return ExitRezults
            End If

            Exec = New Executors

            Select Case FileMehod
                Case FileProcessingMethod.FileToArray
                    ExitRezults = Exec.EncryptFileToArray(vFile, vPass, Header)
                Case FileProcessingMethod.FileToFile
                    ExitRezults = Exec.CryptographyFileToFile(vFile, vPass, CryptoStreamMode.Write, False, Header, RedirectPath, False)
                Case FileProcessingMethod.FileToText
                    Dim Result As Helper.ActionResults = Exec.EncryptFileToArray(vFile, vPass, Header)
                    If Result.Succes Then
                        ' EncryptFileToArray leaves its output in the shared FileByte. It is given
                        ' as Base64, which keeps every byte (DataDecrypting takes the decoded bytes
                        ' back), and cleared so a later call cannot pick it up.
                        ExitRezults.Succes = True : ExitRezults.ReturnString = System.Convert.ToBase64String(FileByte)
                        FileByte = Nothing
                        Return ExitRezults
                    Else
                        Return ExitRezults
                    End If

            End Select

            Exec = Nothing

            Return ExitRezults
        End Function

        ''' <summary>
        ''' Mirrors FileEncrypting for decryption. The header is read from the file only when
        ''' CheckHeader is set; otherwise the caller's vHeader is trusted as is, and its Proceed
        ''' flag still gates the call.
        ''' </summary>
        Public Shared Function FileDecrypting(ByVal vFile As String, ByVal vPass As String, ByVal FileMehod As FileProcessingMethod, ByVal CheckHeader As Boolean, ByVal vHeader As HeaderInfo, ByVal GiveMess As Boolean, ByVal GiveInfo As Boolean, ByVal RedirectPath As String, ByVal QuiteAction As Boolean, ByVal OnlyForViewing As Boolean) As Helper.ActionResults
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors

            Dim Header As HeaderInfo
            Dim ExitRezults As New Helper.ActionResults


            If CheckHeader Then
                Header = ReadHeader(vFile, CryptoStreamMode.Read, True, False)
            Else
                Header = vHeader
            End If
            If Not Header.Proceed Then
                Return ExitRezults
            End If


            If vPass = "" Then
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty, ConnectionTypes.ShowSaltForm, Nothing, Nothing, Nothing, "", "", "", "pass")
                If SaltStr = "cancel" Then Return ExitRezults Else vPass = SaltStr
            End If

            If Not CheckPass(vPass) Then
                Return ExitRezults
            End If

            Exec = New Executors

            Select Case FileMehod
                Case FileProcessingMethod.FileToArray
                    ExitRezults = Exec.DecryptFileToArray(vFile, vPass, Header)
                Case FileProcessingMethod.FileToFile
                    ExitRezults = Exec.CryptographyFileToFile(vFile, vPass, CryptoStreamMode.Read, False, Header, RedirectPath, OnlyForViewing)

                Case FileProcessingMethod.FileToText
                    Dim Result As Helper.ActionResults = Exec.DecryptFileToArray(vFile, vPass, Header)
                    If Result.Succes Then
                        ' The decrypted bytes are read as UTF-8 text, so this mode suits only text
                        ' content. Invalid sequences become replacement characters rather than
                        ' failing.
                        ExitRezults.Succes = True : ExitRezults.ReturnString = System.Text.Encoding.UTF8.GetString(FileByte)
                        FileByte = Nothing
                        Return ExitRezults
                    Else
                        Return ExitRezults
                    End If

            End Select

            Exec = Nothing

            Return ExitRezults
        End Function

        ''' <summary>
        ''' Builds an encryption header from the loaded OPT settings. Version 4 sets only the marker
        ''' string; version 5 also sets expiry fields and a tag. Any other version leaves
        ''' Header.Header unset. Proceed is always True, so callers' gate checks pass.
        ''' </summary>
        Private Shared Function GetHeaderFromOptions(ByVal hederVersion As Byte) As HeaderInfo
            On Error Resume Next
            Dim Header As New HeaderInfo

            Header.Alg = Functions.ConvertToAlgoritm(OPT.Algorithm)
            Header.Hashe = Functions.ConvertToHash(OPT.Hashe)
            Header.KeySize = OPT.KeySize

            Select Case hederVersion
                Case 4
                    Header.Header = "IxvonixFileManagerCryptography4"
                Case 5
                    Header.Header = "IxvonixFileManagerCryptography5"
                    Header.Expire = False
                    Header.ExpireDate = "Never"
                    ' ToLongDateString follows the current culture, so the tag's wording depends
                    ' on the machine's locale.
                    Header.Tag = Today.Date.ToLongDateString
            End Select

            Header.Proceed = True
            Return Header
        End Function

        ''' <summary>
        ''' Rejects a password that is Nothing, blank or shorter than 8 characters. It raises the
        ''' matching message events, sets ScanResponse to Aborted and returns False. Length is
        ''' counted before trimming: " abc " (length 5) is rejected, while "abcdefgh" passes.
        ''' </summary>
        Protected Friend Shared Function CheckPass(ByVal pass As String) As Boolean
            On Error Resume Next
            Dim Mess As String
            Dim Message, Message2 As Object
            If pass Is Nothing Or Trim(pass) = "" Then
                Helper.RaiseMyEvent(Messkeys.lowPass, ConnectionTypes.ShowIcon, 126, 88, Nothing, "", "", "", "", Nothing, Nothing)
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                Return False
            End If
            If pass.Length < 8 Then
                Mess = SoftFunctions.SI(Messkeys.lowPass, 130)
                ' The message text carries a "*" placeholder that is filled with the minimum
                ' length, 8.
                Mess = Mess.Replace("*", "8")
                Helper.RaiseMyEvent(Messkeys.lowPass, ConnectionTypes.ShowConsoleWithMessages, Mess, Nothing, Nothing, "", "", "", "", "", Message)
                Helper.RaiseMyEvent(Messkeys.lowPass, ConnectionTypes.ShowMessageForm, 88, Nothing, Nothing, "", "", "", "", "", Message2)
                Helper.ScanResponse = Helper.ScanFilesResponse.Aborted
                Return False
            End If
            Return True
        End Function
#End Region

#Region "Text"

        ''' <summary>
        ''' Encrypts a string into an array, a file or text, chosen by FileMehod. The string is
        ''' first passed through ReadHeader as a gate, and the real header comes from version 5
        ''' options or from vHeader.
        ''' </summary>
        Public Shared Function TextEncrypting(ByVal TextToEncrypt As String, ByVal vPass As String, ByVal UseDefaultOptions As Boolean, ByVal FileMehod As FileProcessingMethod, Optional ByVal vOutFile As String = "", Optional ByVal RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors
            Dim Header As HeaderInfo
            Dim ExitRezults As Boolean

            Header = ReadHeader(True, TextToEncrypt, CryptoStreamMode.Write, True, False)

            If Header.Proceed = False Then
                Return False
            End If

            If UseDefaultOptions Then
                Header = GetHeaderFromOptions(5)
            Else
                Header = vHeader
            End If

            If vPass = "" Then
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty, ConnectionTypes.ShowSaltForm, Nothing, Nothing, Nothing, "", "", "", "pass")
                If SaltStr = "cancel" Then Return False Else vPass = SaltStr
            End If

            If Not CheckPass(vPass) Then
                Return False
            End If

            Exec = New Executors

            ' Presetting False means that a FileMehod matching no case, or an executor call that
            ' throws (its assignment is then skipped), returns False.
            ExitRezults = False

            Select Case FileMehod
                Case FileProcessingMethod.DataToArray
                    ' The shared FileByte is passed alongside the text, unlike the byte-array
                    ' overload used by DataEncrypting.
                    ExitRezults = Exec.CryptographyArrayToArray(TextToEncrypt, FileByte, vPass, CryptoStreamMode.Write, False, Header, RedirectPath)
                Case FileProcessingMethod.DataToFile
                    ExitRezults = Exec.EncryptArrayToFile(TextToEncrypt, vOutFile, vPass, False, Header, RedirectPath)
                Case FileProcessingMethod.DataToText
                    ExitRezults = Exec.CryptographyTextToText(TextToEncrypt, vPass, CryptoStreamMode.Write, Header)
            End Select

            Exec = Nothing
            Return ExitRezults
        End Function

        ''' <summary>
        ''' Decrypts a string into an array, a file or text, using the same password prompt and
        ''' checks as TextEncrypting.
        ''' </summary>
        Public Shared Function TextDecrypting(ByVal TextToDecrypt As String, ByVal vPass As String, ByVal FileMehod As FileProcessingMethod, Optional ByVal vOutFile As String = "", Optional ByVal RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors
            Dim Header As HeaderInfo
            Dim ExitRezults As Boolean

            ' In DataToText mode nothing is read from the input. The caller's vHeader is used when
            ' its Proceed is set, otherwise version 5 defaults are, so decryption then depends on
            ' supplied or current option settings rather than on data in the text.
            If FileMehod = FileProcessingMethod.DataToText Then Header = If(vHeader.Proceed, vHeader, GetHeaderFromOptions(5)) Else Header = ReadHeader(True, TextToDecrypt, CryptoStreamMode.Read, True, False)

            If Not Header.Proceed Then
                Return False
            End If


            If vPass = "" Then
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty, ConnectionTypes.ShowSaltForm, Nothing, Nothing, Nothing, "", "", "", "pass")
                If SaltStr = "cancel" Then Return False Else vPass = SaltStr
            End If


            If Not CheckPass(vPass) Then
                Return False
            End If

            Exec = New Executors

            ' As in TextEncrypting, an unmatched mode or a skipped failing call leaves this False.
            ExitRezults = False

            Select Case FileMehod
                Case FileProcessingMethod.DataToArray
                    ExitRezults = Exec.CryptographyArrayToArray(TextToDecrypt, FileByte, vPass, CryptoStreamMode.Read, False, Header, RedirectPath)
                Case FileProcessingMethod.DataToFile
                    ExitRezults = Exec.DecryptArrayToFile(TextToDecrypt, vOutFile, vPass, False, Header, RedirectPath)
                Case FileProcessingMethod.DataToText
                    ExitRezults = Exec.CryptographyTextToText(TextToDecrypt, vPass, CryptoStreamMode.Read, Header)
            End Select

            Exec = Nothing
            Return ExitRezults
        End Function
#End Region
#Region "Array"

        ''' <summary>
        ''' Encrypts a byte array into an array or a file. The array passes ReadHeader as a gate,
        ''' and the header then comes from version 5 options or from vHeader.
        ''' </summary>
        Public Shared Function DataEncrypting(ByVal InputArray As Byte(), ByVal vPass As String, ByVal UseDefaultOptions As Boolean, ByVal FileMehod As FileProcessingMethod, ByVal vOutFile As String, Optional ByRef vHeader As HeaderInfo = Nothing, Optional ByVal RedirectPath As String = "") As Boolean
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors
            Dim Header As HeaderInfo


            Dim ExitRezults As Boolean


            Header = ReadHeader(InputArray, CryptoStreamMode.Write, True, False)
            If Not Header.Proceed Then
                Return False
            End If

            If UseDefaultOptions Then
                Header = GetHeaderFromOptions(5)
            Else
                Header = vHeader
            End If

            If vPass = "" Then
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty, ConnectionTypes.ShowSaltForm, Nothing, Nothing, Nothing, "", "", "", "pass")
                If SaltStr = "cancel" Then Return False Else vPass = SaltStr
            End If


            If Not CheckPass(vPass) Then
                Return False
            End If

            Exec = New Executors

            ExitRezults = False

            Select Case FileMehod
                Case FileProcessingMethod.DataToArray
                    ' The array case passes an empty redirect path whatever RedirectPath holds;
                    ' only the file case forwards it.
                    ExitRezults = Exec.CryptographyArrayToArray(InputArray, vPass, CryptoStreamMode.Write, False, Header, "")
                Case FileProcessingMethod.DataToFile
                    ExitRezults = Exec.EncryptArrayToFile(InputArray, vOutFile, vPass, False, Header, RedirectPath)
            End Select

            Exec = Nothing
            Return ExitRezults
        End Function

        ''' <summary>
        ''' Decrypts a byte array into an array or a file. Unlike TextDecrypting, the header is
        ''' always read from the input array.
        ''' </summary>
        Public Shared Function DataDecrypting(ByVal InputArray As Byte(), ByVal vPass As String, ByVal FileMehod As FileProcessingMethod, Optional ByVal vOutFile As String = "", Optional ByVal RedirectPath As String = "", Optional ByRef vHeader As HeaderInfo = Nothing) As Boolean
            On Error Resume Next
            Call LoadOptions()

            Dim Exec As Executors
            Dim Header As HeaderInfo

            Dim ExitRezults As Boolean

            ' Any Proceed False from this read stops the call before a password is asked for.
            Header = ReadHeader(InputArray, CryptoStreamMode.Read, True, False)

            If Not Header.Proceed Then
                Return False
            End If

            If vPass = "" Then
                SaltStr = ""
                Helper.RaiseMyEvent(Messkeys.empty, ConnectionTypes.ShowSaltForm, Nothing, Nothing, Nothing, "", "", "", "pass")
                If SaltStr = "cancel" Then Return False Else vPass = SaltStr
            End If

            If Not CheckPass(vPass) Then
                Return False
            End If

            Exec = New Executors

            ExitRezults = False

            Select Case FileMehod
                Case FileProcessingMethod.DataToArray
                    ExitRezults = Exec.CryptographyArrayToArray(InputArray, vPass, CryptoStreamMode.Read, False, Header, RedirectPath)
                Case FileProcessingMethod.DataToFile
                    ExitRezults = Exec.DecryptArrayToFile(InputArray, vOutFile, vPass, False, Header, RedirectPath)
            End Select

            Exec = Nothing
            Return ExitRezults
        End Function

#End Region

    End Class
End Namespace
