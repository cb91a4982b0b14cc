Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports GaltaRel.Files
Imports GaltaRel.Files.MiscFileRoutines
Imports PRIBENIXCommon.Helper
Imports System.Collections.Specialized

Namespace Cryptography

''' <summary>
''' Symmetric cipher engine: each cipher routine derives its key and IV from a password through
''' CreateKey and pushes data through a CBC CryptoStream. Most routines add or read a header holding
''' a marker, the cipher parameters and an encrypted check block that CheckOriginal verifies;
''' CryptographyTextToText works without one. State lives in fields not declared here: V4 (IV set by
''' CreateKey), SaltStr, ScanResponse (reset at start, polled for abort, set to Aborted on failure),
''' FileByte (in-memory input and output) and ReturnString. Two runs on one instance at the same
''' time would share all of these.
''' </summary>
Friend Class Executors
    Inherits CryptographyHelper


#Region "StringValue Crypto"

    ''' <summary>
    ''' Derives the cipher key with PBKDF2 and, as a side effect, sets the IV V4 from the same
    ''' derivation. Returns Nothing when a CryptographicException occurs, and every caller treats
    ''' Nothing as a reason to cancel. Callers build their encryptor or decryptor only after this
    ''' call, because they pass V4, which this call overwrites.
    ''' </summary>
    Private Function CreateKey(ByVal Algorithm As AlgorithmEnums, ByVal strPassword As String, ByVal Hashe As HASHEnums, ByVal KeySize As Integer) As Byte()
        Dim bytDerivedKey As Security.Cryptography.Rfc2898DeriveBytes
        Dim bytValue As Byte()
        Dim bytSalt As Byte()
        Dim bytResult As Byte() = Nothing
        Try
            ' The password is encoded as UTF-16 (Encoding.Unicode), two bytes per character, so
            ' "abc" becomes 6 bytes; encryption and decryption must use this same encoding to
            ' reach the same key.
            bytValue = System.Text.Encoding.Unicode.GetBytes(strPassword)
            ' Raised before SaltStr is read, so any change a handler of this event makes to
            ' SaltStr is already in place when the salt is built.
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Security, 0, 0, 0, "", "", strPassword, "salt")
            ' Only the first 16 characters of SaltStr are kept, so the salt is at most 32 bytes
            ' after UTF-16 encoding; a 20-character SaltStr and its 16-character prefix derive the
            ' same key.
            SaltStr = Left(SaltStr, 16)
            bytSalt = System.Text.Encoding.Unicode.GetBytes(SaltStr)
            ' PBKDF2 with 1000 iterations: the same password and salt always reproduce the same
            ' byte sequence, which is what lets decryption rebuild the key that encryption used.
            bytDerivedKey = New Rfc2898DeriveBytes(bytValue, bytSalt, 1000)
            ' KeySize is in bits, so 256 asks for 32 bytes and 192 for 24; the resulting length
            ' must be one the chosen cipher accepts, or building the encryptor or decryptor later
            ' throws.
            bytResult = bytDerivedKey.GetBytes(CInt(KeySize / 8))
            ' The 16 bytes that follow the key in the same derivation stream become V4, so key and
            ' IV both follow from password and salt alone; with a 32-byte key, V4 is output bytes
            ' 33 to 48.
            V4 = bytDerivedKey.GetBytes(16)
        Catch cEx As Security.Cryptography.CryptographicException
            ' Only CryptographicException is caught here; bytResult then stays Nothing. Other
            ' exception types propagate to the caller.
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        End Try
        Return bytResult

    End Function


#End Region

#Region "ChunkData"


    ''' <summary>
    ''' Encrypts a whole in-memory byte array with the header's algorithm and returns the
    ''' ciphertext, or Nothing on failure or abort. The header writers use it to turn the marker
    ''' text into the check block that CheckOriginal later decrypts to test a password. The input is
    ''' fed to a CryptoStream writing into a MemoryStream in slices of up to 4096 bytes, with the
    ''' same abort and progress handling as the larger routines.
    ''' </summary>
    Private Function EncryptChunkData(ByVal vHeader As HeaderInfo, ByVal Pass As String, ByVal Dane As Byte()) As Byte()

        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim msFile As System.IO.MemoryStream = New MemoryStream()
        Dim bCancel As Boolean = False
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing

        ' ScanResponse is shared: it is reset so an earlier abort does not stop this run, and the
        ' loop polls it so an abort set while the loop runs ends the work.
        ScanResponse = ScanFilesResponse.Accepted

        ' The one-byte start value never reaches the caller: success replaces it with the
        ' ciphertext and every cancel path sets it to Nothing.
        Dim retArray As Byte() = New Byte(0) {}
        Dim bytBuffer As Integer = 4096
        Dim longFileSize As Long
        Try

            msTemp = New System.IO.MemoryStream(Dane)
            longFileSize = msTemp.Length
            Dim byteTemp As Integer
            ' Caps the slice at the input length, so a 31-byte input is read in one 31-byte slice
            ' and an empty input gives a zero-length buffer.
            If bytBuffer > longFileSize Then bytBuffer = CInt(longFileSize)

            ' VB bounds are inclusive, so bytBuffer - 1 gives exactly bytBuffer elements; with an
            ' empty input the array is empty, the loop is skipped and the final flush still emits
            ' one padding block.
            Dim bytArray(bytBuffer - 1) As Byte
            Dim bytArrayKey As Byte()

            ' Pre-fills the output with bytBuffer zero bytes and rewinds, so the ciphertext
            ' overwrites them from offset 0. ToArray returns the larger of this fill and what was
            ' written; padded ciphertext is always longer than its plaintext, so none of the fill
            ' survives encryption.
            msFile.Write(bytArray, 0, bytArray.Length)
            msFile.Position = 0

            Dim longPosition As Long = 0

            ' The progress view is opened only for inputs over 1 MiB (1,048,576 bytes); the
            ' percentage events and the close in Finally use the same threshold, so open and close
            ' stay paired.
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If
            ' Each branch derives key and V4 through CreateKey before building the CBC encryptor,
            ' which takes V4. An Alg outside these four cases leaves csCrypto Nothing; its first
            ' use below throws into the general Catch and the result becomes Nothing.
            Select Case vHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    ' A Nothing key means derivation failed; Exit Try jumps straight to Finally,
                    ' where bCancel turns the result into Nothing.
                    If bytArrayKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    ' CBC with the library's default PKCS7 padding rounds ciphertext up to whole
                    ' blocks: a 31-byte input gives 32 bytes under AES's 16-byte blocks and also
                    ' 32 bytes under DES's 8-byte blocks.
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateEncryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select

            ' longPosition counts input bytes consumed, so the loop ends once the whole input has
            ' passed through the CryptoStream.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, bytBuffer)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                ' Abort is checked after each slice, so at most one more slice is processed once
                ' ScanResponse turns to Aborted.
                If ScanResponse = ScanFilesResponse.Aborted Then
                    bCancel = True
                    Exit While
                End If
                If longFileSize > 1024 * 1024 Then
                    ' Percentage of input consumed: 4096 of 2,097,152 bytes gives 0.195, which
                    ' CInt rounds to 0; the last slice always reports 100.
                    RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
                End If
            End While
            ' Writes the padded last block; reading msFile before this would miss it. An aborted
            ' run also reaches this line after Exit While, but Finally discards the result.
            csCrypto.FlushFinalBlock()
            msFile.Position = 0

            ' ToArray copies the whole stream content regardless of Position.
            retArray = msFile.ToArray

            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
        Catch cEx As Security.Cryptography.CryptographicException
            ' Every failure, cryptographic or not, is reported as message 75 with the exception
            ' text and leads to a Nothing result.
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        Catch ex As Exception
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally

            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            End If
            ' On cancel the streams may still be open if the failure came before the normal close,
            ' so they are closed here; ScanResponse is left Aborted.
            If bCancel Then
                ScanResponse = ScanFilesResponse.Aborted
                If msTemp IsNot Nothing Then
                    msTemp.Close()
                    msTemp.Dispose()
                End If
                If msFile IsNot Nothing Then
                    msFile.Close()
                    msFile.Dispose()
                End If
                If csCrypto IsNot Nothing Then
                    csCrypto.Close()
                    csCrypto.Dispose()
                End If

                retArray = Nothing
            End If

        End Try
        Return retArray
    End Function


    ''' <summary>
    ''' Counterpart of EncryptChunkData: decrypts an in-memory ciphertext with the key and V4
    ''' derived from Pass and returns the plaintext bytes. It returns Nothing when derivation fails,
    ''' when the data is rejected (a wrong password typically shows up as a padding
    ''' CryptographicException on the final block) or when the run is aborted. CheckOriginal relies
    ''' on that Nothing to reject a password.
    ''' </summary>
    Private Function DecryptChunkData(ByVal vHeader As HeaderInfo, ByVal Pass As String, ByVal Dane As Byte(), Optional ByVal ThrottleSize As Integer = 0) As Byte()

        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim msFile As System.IO.MemoryStream = New MemoryStream()
        Dim bCancel As Boolean = False

        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing

        ' Reset so an abort left over from an earlier run does not stop this one.
        ScanResponse = ScanFilesResponse.Accepted
        Dim retArray As Byte() = New Byte(0) {}
        Dim bytBuffer As Integer = 4096
        Dim longFileSize As Long
        Try

            msTemp = New System.IO.MemoryStream(Dane)
            longFileSize = msTemp.Length
            Dim byteTemp As Integer
            If bytBuffer > longFileSize Then bytBuffer = CInt(longFileSize)

            Dim bytArray(bytBuffer - 1) As Byte
            Dim bytArrayKey As Byte()

            ' The output is pre-filled with min(4096, input length) zero bytes. Plaintext is
            ' shorter than its ciphertext, so for inputs up to 4096 bytes the result keeps the
            ' ciphertext's length with zeros after the plaintext: a 32-byte AES ciphertext of 31
            ' bytes returns those 31 bytes and one zero.
            msFile.Write(bytArray, 0, bytArray.Length)
            msFile.Position = 0

            Dim longPosition As Long = 0

            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If
            ' Same branch layout as encryption but with CreateDecryptor; key and V4 match the
            ' encrypting side only when password and salt are the same.
            Select Case vHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytArrayKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateDecryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select

            ' Feeds the ciphertext through the decrypting CryptoStream slice by slice; decrypted
            ' bytes land in msFile from offset 0.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, bytBuffer)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    bCancel = True
                    Exit While
                End If
                If longFileSize > 1024 * 1024 Then
                    RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
                End If
            End While
            ' Validates the padding of the last block; with a wrong key this typically raises the
            ' CryptographicException handled below.
            csCrypto.FlushFinalBlock()
            msFile.Position = 0


            ' ToArray includes any zero fill left beyond the decrypted bytes, as described at the
            ' pre-fill.
            retArray = msFile.ToArray

            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
        Catch cEx As Security.Cryptography.CryptographicException
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        Catch ex As Exception
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            End If
            ' Closes whatever is still open and returns Nothing, leaving ScanResponse Aborted.
            If bCancel Then
                ScanResponse = ScanFilesResponse.Aborted
                If msTemp IsNot Nothing Then
                    msTemp.Close()
                    msTemp.Dispose()
                End If
                If msFile IsNot Nothing Then
                    msFile.Close()
                    msFile.Dispose()
                End If
                If csCrypto IsNot Nothing Then
                    csCrypto.Close()
                    csCrypto.Dispose()
                End If

                retArray = Nothing

            End If

        End Try

        Return retArray

    End Function
#End Region

#Region "CryptoText"


    ''' <summary>
    ''' Gate for the decryption paths: returns True only when the header's expiry rules pass and
    ''' Pass decrypts the stored check block back to text containing the start of the header marker.
    ''' Each failure raises its own validation or warning message and returns False, and callers
    ''' stop before opening any output.
    ''' </summary>
    Private Function CheckOriginal(ByVal vHeader As HeaderInfo, ByVal Pass As String) As Boolean
        Try
            ' Expiry is enforced only when the header's Expire flag is set.
            If vHeader.Expire Then
                ' ExpireDate must parse as a date; a value such as "Never", the default the
                ' writers store when none is given, throws here and the Catch returns False.
                Dim b As DateTime = DateTime.Parse(vHeader.ExpireDate)
                ' DateDiff(Day, today, ExpireDate) turns negative once the expiry day has passed:
                ' an ExpireDate one day before today gives -1 and fails, while today itself gives
                ' 0 and passes.
                If DateDiff(DateInterval.Day, Today(), b) < 0 Then
                    RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Validation, 96)
                    Return False
                End If

                ' Tag is read as a date and must not lie after today: a Tag one day ahead gives -1
                ' and fails. A Tag that is not a date, such as the SoftName default, makes CDate
                ' throw and the check fail.
                If DateDiff(DateInterval.Day, CDate(vHeader.Tag), Today()) < 0 Then
                    RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Validation, 97)
                    Return False
                End If
            End If
            ' Decrypts the check block stored in the header with the supplied password; Nothing
            ' means the key was rejected or could not be derived.
            Dim arrayIn As Byte() = DecryptChunkData(vHeader, Pass, vHeader.Original)
            If arrayIn Is Nothing Then
                RaiseMyEvent(Messkeys.Warnings, ConnectionTypes.General, 92)
                Return False
            End If
            Dim strIn As String = System.Text.Encoding.UTF8.GetString(arrayIn)
            ' The decrypted block must contain the first ten characters of the header's Header
            ' text. The match is case-insensitive and a search rather than an equality test, so
            ' the zero bytes DecryptChunkData may leave at the end do not matter.
            If InStr(strIn, Left(vHeader.Header, 10), CompareMethod.Text) = 0 Then
                RaiseMyEvent(Messkeys.Warnings, ConnectionTypes.General, 92)
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Any other exception, date conversion errors included, is reported with its text and
            ' counts as a failed check.
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Text entry point: in Read mode TextToProcess must be Base64 of the encrypted data, header
    ''' included; in Write mode it is plaintext taken as UTF-8. The byte overload leaves the output
    ''' in the shared FileByte.
    ''' </summary>
    Friend Function CryptographyArrayToArray(ByVal TextToProcess As String, ByRef TargetArray As Byte(), ByVal Pass As String, ByVal Tryb As CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' On Error Resume Next keeps errors from escaping: a Base64 error leaves InByte Nothing
        ' and the byte overload still runs with it, and an error in the call itself ends the
        ' function with its default False.
        On Error Resume Next
        Dim InByte As Byte() = If(Tryb = CryptoStreamMode.Read, System.Convert.FromBase64String(TextToProcess), System.Text.Encoding.UTF8.GetBytes(TextToProcess))
        Return CryptographyArrayToArray(InByte, Pass, Tryb, DoCheckHeader, vHeader, RedirectPath)
    End Function

    ''' <summary>
    ''' Processes the bytes already held in the shared FileByte; on success the byte overload
    ''' overwrites FileByte with its output, so FileByte must be loaded before the call and holds
    ''' the result after it.
    ''' </summary>
    Friend Function CryptographyArrayToArray(ByVal UseSharedFileByte As Boolean, ByVal TextToProcess As String, ByVal Pass As String, ByVal Tryb As CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        On Error Resume Next
        Dim InByte As Byte() = FileByte
        Return CryptographyArrayToArray(InByte, Pass, Tryb, DoCheckHeader, vHeader, RedirectPath)
    End Function

    ''' <summary>
    ''' Main in-memory routine. Write mode builds a header with the marker ending in 5 (marker,
    ''' algorithm and hash names, key size, source length, expiry flag and date, tag, encrypted
    ''' check block), writes it at the start of the output and appends the ciphertext of the whole
    ''' source. Read mode takes the header, verifies password and expiry with CheckOriginal,
    ''' decrypts from AfterHeaderPosition and cuts the plaintext to the stored source length. The
    ''' output goes to FileByte; the result is True unless the run was cancelled.
    ''' </summary>
    Friend Function CryptographyArrayToArray(ByVal SourceArray As Byte(), ByVal Pass As String, ByVal Tryb As CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean

        Dim NewVHeader As HeaderInfo

        ' With DoCheckHeader the header is parsed from SourceArray itself; otherwise the caller's
        ' vHeader is used as is. Either way a header whose Proceed is False stops the call before
        ' any state changes.
        If DoCheckHeader Then
            NewVHeader = ReadHeader(SourceArray, Tryb, False, True)
            If Not NewVHeader.Proceed Then Return False
        Else
            NewVHeader = vHeader
            If Not NewVHeader.Proceed Then Return False
        End If
        ' Decryption starts only after CheckOriginal accepts expiry and password, so a wrong
        ' password returns False with FileByte untouched.
        If Tryb = CryptoStreamMode.Read Then If Not CheckOriginal(NewVHeader, Pass) Then Return False
        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim msFile As System.IO.MemoryStream = New MemoryStream()
        Dim bCancel As Boolean = False
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing
        ' Reset before the run; EncryptChunkData below resets it again, and an abort seen in the
        ' loop makes the whole call fail.
        ScanResponse = ScanFilesResponse.Accepted
        Try
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, IIf(Tryb = CryptoStreamMode.Write, 73, 74), SourceArray)
            msTemp = New System.IO.MemoryStream(SourceArray)
            ' Slices are OPT.BufferSize bytes, capped at the source length so a small array is
            ' handled in a single read.
            Dim bytBuffer As Integer = OPT.BufferSize

            If bytBuffer > SourceArray.Length Then bytBuffer = SourceArray.Length

            Dim byteTemp As Integer
            ' VB bounds are inclusive, so the buffer holds bytBuffer + 1 elements while each read
            ' asks for at most bytBuffer bytes.
            Dim bytArray(bytBuffer) As Byte

            Dim longPosition As Long = 0
            Dim longFileSize As Long = msTemp.Length
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If

            If Tryb = CryptoStreamMode.Write Then
                ' Missing ExpireDate and Tag get defaults before being written, because
                ' BinaryWriter.Write does not accept a Nothing string.
                If NewVHeader.ExpireDate Is Nothing Then NewVHeader.ExpireDate = "Never"
                If NewVHeader.Tag Is Nothing Then NewVHeader.Tag = SoftName
                ' The header is first built in its own MemoryStream so its length is known before
                ' the output is sized.
                Dim msh As New System.IO.MemoryStream(500)
                Dim bwh As New System.IO.BinaryWriter(msh)
                Dim byteResult As Byte()
                Dim byteResultLenght As Integer
                ' Field order: marker, Alg name, Hashe name (length-prefixed UTF-8 strings, as
                ' BinaryWriter writes them), KeySize and source length as 4-byte UInt32, Expire as
                ' one byte, ExpireDate and Tag as strings, then the check block's length as UInt32
                ' and its bytes. Reading the header back depends on exactly this order.
                bwh.Write("IxvonixFileManagerCryptography5")
                bwh.Write(NewVHeader.Alg.ToString())
                bwh.Write(NewVHeader.Hashe.ToString())
                ' Sizes for AES with ExpireDate "Never": the marker takes 32 bytes (one length
                ' byte plus 31 characters), "AES" 4, KeySize 4, source length 4, Expire 1 and
                ' "Never" 6, before the tag and the check block.
                bwh.Write(CUInt(NewVHeader.KeySize))
                ' The stored source length lets Read mode cut the decrypted data back to exactly
                ' this many bytes.
                bwh.Write(CUInt(SourceArray.Length))
                bwh.Write(NewVHeader.Expire)
                bwh.Write(NewVHeader.ExpireDate)
                bwh.Write(NewVHeader.Tag)
                ' The check block is the marker text encrypted with the same password, algorithm
                ' and key size; under AES its 31 bytes become 32. CheckOriginal decrypts it to
                ' test a password before any bulk decryption.
                byteResult = EncryptChunkData(NewVHeader, Pass, Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography5"))
                If byteResult Is Nothing Then
                    bCancel = True
                    Exit Try
                End If
                bwh.Write(CUInt(byteResult.Length))
                bwh.Write(byteResult)
                bwh = Nothing
                ' msh.Position equals the total header length, since the writer only appended; it
                ' sizes the output and the header copy.
                byteResultLenght = CInt(msh.Position)
                msh.Position = 0
                ' The inclusive bound gives SourceArray.Length + byteResultLenght zero bytes; the
                ' header then overwrites the start and the ciphertext follows it.
                Dim byteArrayHDR(SourceArray.Length - 1 + byteResultLenght) As Byte

                msFile.Write(byteArrayHDR, 0, byteArrayHDR.Length)
                msFile.Position = 0
                Dim byteArrayTMP(byteResultLenght - 1) As Byte
                msh.Read(byteArrayTMP, 0, byteResultLenght)
                ' After this copy msFile stands right behind the header, which is where the
                ' CryptoStream begins writing ciphertext.
                msFile.Write(byteArrayTMP, 0, byteArrayTMP.Length)
                byteArrayHDR = Nothing
                msh.Close()
                msh.Dispose()
                ' Each branch derives key and V4 before building the encryptor, as in
                ' EncryptChunkData; an Alg outside the four cases leaves csCrypto Nothing and the
                ' loop's first Write fails into the general Catch.
                Select Case NewVHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        ' PKCS7 is set explicitly for AES; the other ciphers keep the library
                        ' default, which is also PKCS7.
                        RijndaelAlg.Padding = PaddingMode.PKCS7
                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, desalg.CreateEncryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)
                End Select
            Else
                ' Read mode skips the header: stream and loop counter both start at
                ' AfterHeaderPosition, so the loop still ends at the array's full length.
                msTemp.Position = NewVHeader.AfterHeaderPosition
                longPosition = NewVHeader.AfterHeaderPosition
                ' The output is pre-filled with as many zero bytes as there are ciphertext bytes
                ' (array length minus AfterHeaderPosition); the plaintext is shorter, and
                ' SetLength after the loop removes the remainder.
                Dim byteArray(((SourceArray.Length - 1) - NewVHeader.AfterHeaderPosition)) As Byte
                msFile.Write(byteArray, 0, byteArray.Length)
                msFile.Position = 0
                byteArray = Nothing

                ' Same key and V4 derivation as in Write mode; only the same password and salt
                ' reproduce the values the data was encrypted with.
                Select Case NewVHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        RijndaelAlg.Padding = PaddingMode.PKCS7

                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New Security.Cryptography. _
                                                CryptoStream(msFile, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, desalg.CreateDecryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)
                End Select
            End If


            ' Streams the rest of the source through the CryptoStream; longPosition reaches
            ' longFileSize once every byte has been consumed.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, bytBuffer)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    bCancel = True
                    Exit While
                End If
                ' A percentage is raised for every slice whatever the size, while the progress
                ' view itself is opened only above 1 MiB.
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While
            ' Writes or validates the last padded block; corrupt ciphertext can still fail here
            ' even after CheckOriginal accepted the password.
            csCrypto.FlushFinalBlock()

            ' Position after the final block marks the end of real output; SetLength drops the
            ' pre-filled zeros beyond it before ToArray copies the data into FileByte.
            msFile.SetLength(msFile.Position) : msFile.Position = 0
            FileByte = msFile.ToArray
            ' For data carrying the marker that ends in 5, the plaintext is cut to the stored
            ' source length; ReDim Preserve to SourceLenght - 1 keeps exactly SourceLenght bytes.
            ' Data with any other marker keeps the full decrypted length.
            If Tryb = CryptoStreamMode.Read AndAlso NewVHeader.Header = "IxvonixFileManagerCryptography5" Then
                ReDim Preserve FileByte(NewVHeader.SourceLenght - 1)
            End If
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
        Catch cEx As Security.Cryptography.CryptographicException
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        Catch ex As Exception
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally
            ' closeprogress is raised on every exit of the Try, even when the view was never
            ' opened for a small input.
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            If Not bCancel Then

                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, IIf(Tryb = CryptoStreamMode.Write, 92, 93), "")
            Else

                ' FileByte is assigned only after the final flush, so a failure before that point
                ' leaves its earlier content in place.
                ScanResponse = ScanFilesResponse.Aborted
                If msTemp IsNot Nothing Then
                    msTemp.Close()
                    msTemp.Dispose()
                End If
                If msFile IsNot Nothing Then
                    msFile.Close()
                    msFile.Dispose()
                End If
                If csCrypto IsNot Nothing Then
                    csCrypto.Close()
                    csCrypto.Dispose()
                End If
            End If

        End Try
        Return Not bCancel
    End Function
    ''' <summary>
    ''' String encryption without a header. Write mode encrypts the UTF-8 text and stores it
    ''' Base64-encoded in ReturnString; Read mode decodes Base64 ciphertext and stores the UTF-8
    ''' plaintext. vHeader supplies the algorithm and key parameters, so both sides must agree on
    ''' them and on password and salt. Any failure leaves ReturnString empty and returns False.
    ''' </summary>
    Public Function CryptographyTextToText(ByVal TekstToProcess As String, ByVal Pass As String, ByVal Tryb As CryptoStreamMode, ByVal vHeader As HeaderInfo) As Boolean

        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing
        Dim bCancel As Boolean = False
        Try
            ' Start message 78 for encryption, 79 for decryption.
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, IIf(Tryb = CryptoStreamMode.Write, 78, 79))
            If Tryb = CryptoStreamMode.Write Then

                Dim byteArr As Byte() = System.Text.Encoding.UTF8.GetBytes(TekstToProcess)

                ' An expandable MemoryStream with the plaintext length as initial capacity; the
                ' ciphertext grows it as needed.
                msTemp = New System.IO.MemoryStream(byteArr.Length)

                ' Each branch derives key and V4 first and then wraps msTemp in a write-mode
                ' encrypting CryptoStream.
                Select Case vHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, desalg.CreateEncryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)
                End Select
                ' The whole plaintext is written in one call; FlushFinalBlock must precede ToArray
                ' so the padded last block is included: 5 bytes of text give one 16-byte AES
                ' block, which is 24 Base64 characters.
                csCrypto.Write(byteArr, 0, byteArr.Length)
                csCrypto.FlushFinalBlock()
                Dim Encrypted As Byte() = msTemp.ToArray
                csCrypto.Close()
                csCrypto.Dispose()
                msTemp.Close()
                msTemp.Dispose()
                ReturnString = System.Convert.ToBase64String(Encrypted)

            Else

                ' Invalid Base64 makes FromBase64String throw a FormatException, which the general
                ' Catch handles.
                Dim byteArray As Byte() = Convert.FromBase64String(TekstToProcess)
                msTemp = New System.IO.MemoryStream(byteArray)

                ' Unlike the rest of the class, these CryptoStreams run in Read mode: they pull
                ' ciphertext from msTemp and hand back plaintext.
                Select Case vHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Read)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, desalg.CreateDecryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Read)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Read)

                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                        If bytKey Is Nothing Then
                            bCancel = True
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msTemp, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Read)
                End Select
                Dim numBytesRead As Integer
                ' Reads the plaintext back into byteArray, which is long enough because plaintext
                ' is never longer than its padded ciphertext; numBytesRead bounds the UTF-8 decode
                ' below, so leftover bytes after it are ignored.
                numBytesRead = csCrypto.Read(byteArray, 0, byteArray.Length)
                csCrypto.Close()
                csCrypto.Dispose()
                msTemp.Close()
                msTemp.Dispose()


                ReturnString = System.Text.Encoding.UTF8.GetString(byteArray, 0, numBytesRead)

            End If

        Catch cEx As Security.Cryptography.CryptographicException
            ' A wrong key typically surfaces here as a padding error; the streams are closed
            ' before the message is raised.
            bCancel = True
            If csCrypto IsNot Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            If msTemp IsNot Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        Catch ex As Exception
            bCancel = True
            If csCrypto IsNot Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            If msTemp IsNot Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally
            ' Success raises message 80 or 81 by mode; any failure clears ReturnString so no
            ' partial text is returned.
            If Not bCancel Then
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, IIf(Tryb = CryptoStreamMode.Write, 80, 81))
            Else
                ReturnString = ""
            End If

        End Try
        Return Not bCancel

    End Function

#End Region

#Region "MessageBox"

    ''' <summary>
    ''' Text front end for the byte EncryptArrayToFile: the string is converted to UTF-8 bytes and
    ''' everything else is passed through unchanged.
    ''' </summary>
    Public Function EncryptArrayToFile(ByVal TeksToEncrypt As String, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As CryptographyHelper.HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean


        ' An error in either line does not propagate; a failing call ends the function with its
        ' default False.
        On Error Resume Next

        Dim NewTeksToEncrypt As Byte() = System.Text.Encoding.UTF8.GetBytes(TeksToEncrypt)

        Return EncryptArrayToFile(NewTeksToEncrypt, FileToWrite, Pass, DoCheckHeader, vHeader, RedirectPath)


    End Function

    ''' <summary>
    ''' Text front end for the byte DecryptArrayToFile: the string must be Base64 of the encrypted
    ''' data, header included.
    ''' </summary>
    Public Function DecryptArrayToFile(ByVal TeksToDncrypt As String, ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As CryptographyHelper.HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean


        On Error Resume Next

        ' A Base64 error leaves NewTeksToDncrypt Nothing and the byte overload still runs with it,
        ' because On Error Resume Next continues with the next line.
        Dim NewTeksToDncrypt As Byte() = System.Convert.FromBase64String(TeksToDncrypt)
        Return DecryptArrayToFile(NewTeksToDncrypt, FileToWrite, Pass, DoCheckHeader, vHeader, RedirectPath)


    End Function

#End Region

#Region "CryptoFile"

    ''' <summary>
    ''' File-to-file encryption or decryption through FileStreams, so the whole file never has to
    ''' sit in memory. It picks the output path (redirect, _ENCRYPTED or _DECRYPTED suffix,
    ''' IncFileName when the target exists and may not be overwritten) and writes the same header as
    ''' CryptographyArrayToArray in Write mode. In Read mode it checks the password with
    ''' CheckOriginal and decrypts from AfterHeaderPosition. On success it can replace the source;
    ''' on failure it deletes the partial output. ReturnString carries the final output path.
    ''' </summary>
    Friend Function CryptographyFileToFile(ByVal FileToEncrypt As String, ByVal Pass As String, ByVal Tryb As CryptoStreamMode, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, ByVal RedirectPath As String, ByVal OnlyForViewing As Boolean) As Helper.ActionResults
        Dim ar As New Helper.ActionResults
        Dim NewVHeader As HeaderInfo
        If DoCheckHeader Then
            NewVHeader = ReadHeader(FileToEncrypt, Tryb, False, True)
            ' Early returns hand back ar before Succes is set to True and before ReturnString is
            ' filled.
            If Not NewVHeader.Proceed Then Return ar
        Else
            NewVHeader = vHeader
            If Not NewVHeader.Proceed Then Return ar
        End If
        ' Password and expiry are checked before the source is opened or any output path is
        ' chosen.
        If Tryb = CryptoStreamMode.Read Then If Not CheckOriginal(NewVHeader, Pass) Then Return ar
        Dim msTemp As System.IO.FileStream = Nothing
        Dim msFile As System.IO.FileStream = Nothing
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing
        Dim temp As String = ""
        ScanResponse = ScanFilesResponse.Accepted

        ' Succes starts True and each failure path clears it; Finally uses it to choose between
        ' finishing (source replacement and notifications) and cleanup.
        ar.Succes = True

        Try
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, IIf(Tryb = CryptoStreamMode.Write, 73, 74), FileToEncrypt)
            ' A missing or locked source throws into the general Catch while temp is still empty,
            ' so Finally has no output to delete.
            msTemp = New System.IO.FileStream(FileToEncrypt, FileMode.Open, FileAccess.Read)
            Dim fpa2 As StringCollection = ParsePath(FileToEncrypt, True)

            ' temp starts as fpa2(0) & fpa2(1) joined with the source's file name; a non-empty
            ' RedirectPath replaces it outright.
            temp = fpa2(0) & fpa2(1) & System.IO.Path.GetFileName(FileToEncrypt)
            If RedirectPath > "" Then : temp = RedirectPath : End If
            ' Suffix and collision handling are skipped only when the call is for viewing and a
            ' RedirectPath was given.
            If Not OnlyForViewing Or RedirectPath = "" Then
                If Tryb = CryptoStreamMode.Write Then
                    ' When temp names an existing file the new name is built from the source's
                    ' folder and name, not from RedirectPath: encrypting report_DECRYPTED.txt
                    ' gives report_DECRYPTED_ENCRYPTED.txt, and removing the _DECRYPTED tag leaves
                    ' report_ENCRYPTED.txt.
                    If My.Computer.FileSystem.FileExists(temp) Then temp = fpa2(0) & fpa2(1) & System.IO.Path.GetFileNameWithoutExtension(FileToEncrypt) & "_ENCRYPTED" & System.IO.Path.GetExtension(FileToEncrypt)
                    If InStr(temp, "_DECRYPTED", CompareMethod.Text) > 0 Then temp = temp.Replace("_DECRYPTED", "")
                Else
                    ' Mirror for decryption: report_ENCRYPTED.txt gives
                    ' report_ENCRYPTED_DECRYPTED.txt, and removing the _ENCRYPTED tag leaves
                    ' report_DECRYPTED.txt.
                    If My.Computer.FileSystem.FileExists(temp) Then temp = fpa2(0) & fpa2(1) & System.IO.Path.GetFileNameWithoutExtension(FileToEncrypt) & "_DECRYPTED" & System.IO.Path.GetExtension(FileToEncrypt)
                    If InStr(temp, "_ENCRYPTED", CompareMethod.Text) > 0 Then temp = temp.Replace("_ENCRYPTED", "")
                End If
                ' A name that still exists is handed to IncFileName unless overwriting is allowed;
                ' data with an expiry never overwrites an existing target, whatever
                ' OPT.OverwriteTarget says.
                If My.Computer.FileSystem.FileExists(temp) AndAlso (Not OPT.OverwriteTarget Or NewVHeader.Expire) Then
                    temp = IncFileName(temp)
                End If
            End If
            ' OpenOrCreate followed by SetLength(0) empties any file already at temp, so an
            ' allowed overwrite happens here.
            msFile = New System.IO.FileStream(temp, FileMode.OpenOrCreate, FileAccess.Write)
            msFile.SetLength(0)

            Dim byteTemp As Integer
            ' Inclusive bound: OPT.BufferSize + 1 elements, while each read asks for
            ' OPT.BufferSize bytes.
            Dim bytArray(OPT.BufferSize) As Byte

            Dim longPosition As Long = 0
            Dim longFileSize As Long = msTemp.Length
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If

            ' Same header layout as CryptographyArrayToArray, written straight into the output
            ' file ahead of the ciphertext.
            If Tryb = CryptoStreamMode.Write Then
                If NewVHeader.ExpireDate Is Nothing Then NewVHeader.ExpireDate = "Never"
                If NewVHeader.Tag Is Nothing Then NewVHeader.Tag = SoftName
                Dim bwh As New System.IO.BinaryWriter(msFile)
                Dim byteResult As Byte()
                bwh.Write("IxvonixFileManagerCryptography5")
                bwh.Write(NewVHeader.Alg.ToString())
                bwh.Write(NewVHeader.Hashe.ToString())
                bwh.Write(CUInt(NewVHeader.KeySize))
                ' Stored as UInt32; a source of 4 GiB or more makes CUInt throw OverflowException,
                ' which the general Catch turns into a failure and a deleted output.
                bwh.Write(CUInt(longFileSize))
                bwh.Write(NewVHeader.Expire)
                bwh.Write(NewVHeader.ExpireDate)
                bwh.Write(NewVHeader.Tag)
                byteResult = EncryptChunkData(NewVHeader, Pass, Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography5"))
                If byteResult Is Nothing Then
                    ar.Succes = False
                    Exit Try
                End If
                bwh.Write(CUInt(byteResult.Length))
                bwh.Write(byteResult)
                ' The BinaryWriter is dropped without being closed, so the FileStream stays open
                ' and the CryptoStream below appends the ciphertext right after the header.
                bwh = Nothing
                Select Case NewVHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, desalg.CreateEncryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)
                End Select
            Else
                ' Read mode skips the header in the source; the loop counter starts at the same
                ' offset and still ends at the full file length.
                msTemp.Position = NewVHeader.AfterHeaderPosition
                longPosition = NewVHeader.AfterHeaderPosition
                Select Case NewVHeader.Alg
                    Case AlgorithmEnums.AES
                        Dim RijndaelAlg As New RijndaelManaged
                        Dim bytArrayKey As Byte()
                        bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytArrayKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        RijndaelAlg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.DES
                        Dim desalg As New DESCryptoServiceProvider
                        Dim bytDESKey As Byte()
                        bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytDESKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        desalg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, desalg.CreateDecryptor(bytDESKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)


                    Case AlgorithmEnums.TripleDES
                        Dim alg As New TripleDESCryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)

                    Case AlgorithmEnums.RC2
                        Dim alg As New RC2CryptoServiceProvider
                        Dim bytKey As Byte()
                        bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                        If bytKey Is Nothing Then
                            ar.Succes = False
                            Exit Try
                        End If
                        alg.Mode = CipherMode.CBC
                        csCrypto = New System.Security.Cryptography. _
                                                CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                                System.Security.Cryptography.CryptoStreamMode.Write)
                End Select
            End If


            ' Streams the source through the CryptoStream into the output file; an abort clears
            ' Succes, and the flush below still runs before Finally deletes the output.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, OPT.BufferSize)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    ar.Succes = False
                    Exit While
                End If
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While
            csCrypto.FlushFinalBlock()
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
            ' Cleared so Finally does not close the streams a second time.
            msTemp = Nothing
            msFile = Nothing
            csCrypto = Nothing

            If Tryb = CryptoStreamMode.Write Then
                ' Only encryption output gets FileAttributes.Encrypted here; the assignment
                ' replaces any other attributes the file had.
                My.Computer.FileSystem.GetFileInfo(temp).Attributes = IO.FileAttributes.Encrypted
            End If
        Catch cEx As Security.Cryptography.CryptographicException
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
        Catch ex As Exception
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally
            ' closeprogress is raised on every exit, even when the view was never opened for a
            ' small file.
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")

            If Not msTemp Is Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If Not msFile Is Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
            If Not csCrypto Is Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If

            If ar.Succes Then
                ' Source replacement needs success, a run not just for viewing,
                ' OPT.OverwriteSource set and no expiry on the data.
                If Not OnlyForViewing AndAlso (OPT.OverwriteSource And Not NewVHeader.Expire) Then
                    Dim fl As String
                    ' A plaintext source (encryption) goes through Files.Action.Shred; an
                    ' encrypted source (decryption) is simply deleted.
                    If Tryb = CryptoStreamMode.Write Then
                        Dim s As New Files.Action
                        s.Shred(FileToEncrypt, True, False)
                        s = Nothing
                    Else
                        Dim fic As New System.IO.FileInfo(FileToEncrypt)
                        fic.Delete()
                    End If
                    fl = FileToEncrypt
                    ' fl is the source path with both tags removed: decrypting
                    ' report_ENCRYPTED.txt writes report_DECRYPTED.txt, deletes the source, and
                    ' the rename below turns the output into report.txt.
                    fl = Replace(fl, "_ENCRYPTED", "") : fl = Replace(fl, "_DECRYPTED", "")
                    Files.Action.PribenixShellRename(temp, fl)

                    ' temp follows the rename so the events and ReturnString report the final
                    ' path.
                    temp = fl
                End If
                ' Notifies with the final output path and its file name, then raises message 76 or
                ' 77 by mode with the source path.
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Explorer, 0, 0, 0, "", "", "", "filecryptography", CObj(temp), System.IO.Path.GetFileName(temp))
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, IIf(Tryb = CryptoStreamMode.Write, 76, 77), FileToEncrypt)

            Else
                ' On failure the partial output at temp is deleted; temp is still empty when the
                ' failure came before an output name was chosen.
                ScanResponse = ScanFilesResponse.Aborted
                If temp > "" Then
                    Dim fica As New System.IO.FileInfo(temp)
                    fica.Delete()
                End If
            End If

        End Try
        ' The chosen output path, after any rename; this line is skipped by the early returns
        ' above.
        ar.ReturnString = temp
        Return ar

    End Function


    ''' <summary>
    ''' Encrypts a file into memory: the header with the marker ending in 5 and the ciphertext of
    ''' the whole file are built in one MemoryStream and copied into the shared FileByte. No output
    ''' path is involved. vHeader is ByRef, so the ExpireDate and Tag defaults filled in here remain
    ''' visible to the caller.
    ''' </summary>
    Friend Function EncryptFileToArray(ByVal FileToEncrypt As String, ByVal Pass As String, ByRef vHeader As HeaderInfo) As Helper.ActionResults
        Dim ar As New Helper.ActionResults
        Dim msTemp As System.IO.FileStream = Nothing
        Dim msFile As System.IO.MemoryStream = Nothing
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing

        Try
            ' Both resets sit inside the Try, so Finally always sees a defined Succes.
            ScanResponse = ScanFilesResponse.Accepted
            ar.Succes = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, 74, FileToEncrypt)
            msTemp = New System.IO.FileStream(FileToEncrypt, FileMode.Open, FileAccess.Read)
            Dim longFileSize As Long = msTemp.Length
            Dim bytBuffer As Integer = OPT.BufferSize
            Dim byteTemp As Integer
            ' Inclusive bound: OPT.BufferSize + 1 elements, while each read asks for
            ' OPT.BufferSize bytes.
            Dim bytArray(bytBuffer) As Byte

            Dim longPosition As Long = 0
            msTemp.Position = longPosition
            msFile = New System.IO.MemoryStream()
            ' Defaults are needed because BinaryWriter.Write does not accept a Nothing string.
            If vHeader.ExpireDate Is Nothing Then vHeader.ExpireDate = "Never"
            If vHeader.Tag Is Nothing Then vHeader.Tag = SoftName
            Dim bwh As New System.IO.BinaryWriter(msFile)
            Dim byteResult As Byte()
            ' Same field order as the other writers of this header; the CryptoStream opened below
            ' appends the ciphertext to the same MemoryStream right after it.
            bwh.Write("IxvonixFileManagerCryptography5")
            bwh.Write(vHeader.Alg.ToString())
            bwh.Write(vHeader.Hashe.ToString())
            bwh.Write(CUInt(vHeader.KeySize))
            ' CUInt throws OverflowException for a file of 4 GiB or more, which fails the call.
            bwh.Write(CUInt(longFileSize))
            bwh.Write(vHeader.Expire)
            bwh.Write(vHeader.ExpireDate)
            bwh.Write(vHeader.Tag)
            ' The check block encrypts the marker text with the same password and parameters, for
            ' CheckOriginal to verify later.
            byteResult = EncryptChunkData(vHeader, Pass, Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography5"))
            If byteResult Is Nothing Then
                ar.Succes = False
                Exit Try
            End If
            bwh.Write(CUInt(byteResult.Length))
            bwh.Write(byteResult)
            bwh = Nothing
            ' The view opens only above 1 MiB, yet percentages are raised on every slice and
            ' closeprogress always in Finally.
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If

            ' Each branch derives key and V4 first, then wraps msFile in an encrypting
            ' CryptoStream.
            Select Case vHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    Dim bytArrayKey As Byte()
                    bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytArrayKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateEncryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select

            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, OPT.BufferSize)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    ar.Succes = False
                    Exit While
                End If
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While


            ' FlushFinalBlock must precede ToArray so the padded last block reaches FileByte. An
            ' exception earlier leaves FileByte as it was, while an abort still reaches this line
            ' and stores the partial ciphertext with Succes False.
            csCrypto.FlushFinalBlock() : FileByte = msFile.ToArray
            msTemp.Close()
            msFile.Close()
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Dispose()
            msFile.Dispose()


        Catch cEx As Security.Cryptography.CryptographicException
            ' Streams still open after a failure are closed here, since Finally only raises
            ' events.
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)
            If Not msTemp Is Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If Not csCrypto Is Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            If Not msFile Is Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
        Catch ex As Exception
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
            If Not msTemp Is Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If Not csCrypto Is Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            If Not msFile Is Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
        Finally
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")

            ' Success raises message 77 with the file path; failure leaves ScanResponse Aborted.
            If ar.Succes Then
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, 77, FileToEncrypt)
            Else
                ScanResponse = ScanFilesResponse.Aborted
            End If

        End Try

        Return ar

    End Function

    ''' <summary>
    ''' Decrypts an encrypted file into the shared FileByte. No header is read here: vHeader must
    ''' already describe this file, including the check block and AfterHeaderPosition, and
    ''' CheckOriginal uses it to test expiry and password before the file is opened. The plaintext
    ''' goes straight into a pre-sized FileByte, which is trimmed to its real length afterwards.
    ''' </summary>
    Friend Function DecryptFileToArray(ByVal FileToDecrypt As String, ByVal Pass As String, ByRef vHeader As HeaderInfo) As Helper.ActionResults
        Dim ar As New Helper.ActionResults
        ' A rejected password or expired data returns ar before Succes is set, with FileByte
        ' untouched.
        If Not CheckOriginal(vHeader, Pass) Then Return ar
        Dim msTemp As System.IO.FileStream = Nothing
        Dim msFile As System.IO.MemoryStream = Nothing
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing
        Try
            ScanResponse = ScanFilesResponse.Accepted
            ar.Succes = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, 74, FileToDecrypt)
            msTemp = New System.IO.FileStream(FileToDecrypt, FileMode.Open, FileAccess.Read)
            Dim longFileSize As Long = msTemp.Length
            Dim bytBuffer As Integer = OPT.BufferSize
            Dim byteTemp As Integer
            Dim bytArray(bytBuffer) As Byte

            ' Reading starts behind the header, and the loop counter uses the same offset, so it
            ' ends at the full file length.
            Dim longPosition As Long = vHeader.AfterHeaderPosition
            msTemp.Position = longPosition
            ' The inclusive bound makes FileByte the ciphertext length plus one, which is always
            ' enough because decryption only removes padding.
            ReDim FileByte((CInt(longFileSize - longPosition)))
            ' A MemoryStream over an existing array cannot grow, so all decrypted bytes must fit
            ' in FileByte; that is why it is sized first.
            msFile = New System.IO.MemoryStream(FileByte)
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If
            ' Each branch derives key and V4, then wraps the fixed-size msFile in a decrypting
            ' CryptoStream.
            Select Case vHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    Dim bytArrayKey As Byte()
                    bytArrayKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytArrayKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateDecryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)

                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(vHeader.Alg, Pass, vHeader.Hashe, vHeader.KeySize)
                    If bytKey Is Nothing Then
                        ar.Succes = False
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select

            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, OPT.BufferSize)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    ar.Succes = False
                    Exit While
                End If
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While

            ' Position after the final flush is the number of plaintext bytes written into
            ' FileByte; it is read before the streams are closed.
            csCrypto.FlushFinalBlock() : Dim DecryptedLength As Long = msFile.Position
            msTemp.Close()
            msFile.Close()
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Dispose()
            msFile.Dispose()
            msTemp = Nothing
            msFile = Nothing
            csCrypto = Nothing
            ' Trims the zero tail: a 32-byte AES ciphertext of 31 bytes gives a 33-byte FileByte,
            ' Position 31, and after this ReDim exactly 31 bytes.
            ReDim Preserve FileByte(CInt(DecryptedLength) - 1)

        Catch cEx As Security.Cryptography.CryptographicException
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)

        Catch ex As Exception
            ar.Succes = False
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)
        Finally
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            If Not msTemp Is Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If Not csCrypto Is Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            If Not msFile Is Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
            ' Success raises message 77 with the file path; failure leaves ScanResponse Aborted.
            If ar.Succes Then
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, 77, FileToDecrypt)
            Else
                ScanResponse = ScanFilesResponse.Aborted
            End If

        End Try

        Return ar
    End Function


    ''' <summary>
    ''' Encrypts an in-memory array into a file named after FileToWrite with an _ENCRYPTED tag. It
    ''' writes the shorter header with the marker ending in 4 (marker, Alg, Hashe, KeySize and check
    ''' block; no source length, expiry or tag), so the array decryption path does not cut such data
    ''' to a stored length. With DoCheckHeader the header is read from the array and only the bytes
    ''' after AfterHeaderPosition are encrypted.
    ''' </summary>
    Friend Function EncryptArrayToFile(ByVal ArrayToEncrypt As Byte(), ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' A header read of the target path in Write mode must allow proceeding before anything
        ' else happens.
        If Not ReadHeader(FileToWrite, CryptoStreamMode.Write, False, True).Proceed Then Return False
        Dim NewVHeader As HeaderInfo
        ' With DoCheckHeader the array's own header supplies the algorithm, key size and start
        ' offset.
        If DoCheckHeader Then
            NewVHeader = ReadHeader(ArrayToEncrypt, CryptoStreamMode.Read, False, False)
        Else
            NewVHeader = vHeader
            If Not NewVHeader.Proceed Then Return False
        End If
        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim msFile As System.IO.FileStream = Nothing
        Dim temp As String = ""
        Dim bCancel As Boolean = False
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing
        ScanResponse = ScanFilesResponse.Accepted


        Try
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, 90, FileToWrite)
            ' msTemp keeps using the array; clearing the ByVal parameter only drops this local
            ' reference and leaves the caller's variable alone.
            msTemp = New System.IO.MemoryStream(ArrayToEncrypt)
            ArrayToEncrypt = Nothing
            msTemp.Position = NewVHeader.AfterHeaderPosition
            ' fpa2 is parsed before the _ENCRYPTED tag is removed, while the file name part below
            ' comes from the cleaned FileToWrite.
            Dim fpa2 As StringCollection = ParsePath(FileToWrite, True)
            If InStr(FileToWrite, "_ENCRYPTED", CompareMethod.Text) > 0 Then FileToWrite = FileToWrite.Replace("_ENCRYPTED", "")
            ' note_DECRYPTED.txt becomes note_DECRYPTED_ENCRYPTED.txt and then loses the
            ' _DECRYPTED tag, giving note_ENCRYPTED.txt; note_ENCRYPTED.txt keeps its name because
            ' its tag is removed before being added again.
            temp = fpa2(0) & fpa2(1) & System.IO.Path.GetFileNameWithoutExtension(FileToWrite) & "_ENCRYPTED" & System.IO.Path.GetExtension(FileToWrite)
            If InStr(temp, "_DECRYPTED", CompareMethod.Text) > 0 Then temp = temp.Replace("_DECRYPTED", "")
            ' No collision handling here: an existing file with this name is opened and emptied by
            ' SetLength(0).
            msFile = New System.IO.FileStream(temp, FileMode.OpenOrCreate, FileAccess.Write)
            msFile.SetLength(0)
            Dim byteTemp As Integer
            Dim bytArray(OPT.BufferSize) As Byte

            ' The counter starts at the same offset as msTemp.Position, so the loop stops at the
            ' array's full length.
            Dim longPosition As Long = NewVHeader.AfterHeaderPosition
            Dim longFileSize As Long = msTemp.Length
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If

            Dim bwh As New System.IO.BinaryWriter(msFile)
            Dim byteResult As Byte()
            ' Shorter header: marker, algorithm and hash names and key size, then the check block
            ' length and bytes.
            bwh.Write("IxvonixFileManagerCryptography4")
            bwh.Write(NewVHeader.Alg.ToString())
            bwh.Write(NewVHeader.Hashe.ToString())
            bwh.Write(CUInt(NewVHeader.KeySize))
            ' The check block encrypts this shorter marker, which is what CheckOriginal later
            ' looks for when this file is decrypted.
            byteResult = EncryptChunkData(NewVHeader, Pass, Encoding.UTF8.GetBytes("IxvonixFileManagerCryptography4"))
            If byteResult Is Nothing Then
                bCancel = True
                Exit Try
            End If
            bwh.Write(CUInt(byteResult.Length))
            bwh.Write(byteResult)
            bwh = Nothing
            ' Each branch derives key and V4 first; the encrypting CryptoStream then appends to
            ' the file right after the header.
            Select Case NewVHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    Dim bytArrayKey As Byte()
                    bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytArrayKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateEncryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateEncryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateEncryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select


            ' Streams the array from AfterHeaderPosition through the encryptor; an abort sets
            ' bCancel, and the flush below still runs.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, OPT.BufferSize)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then

                    bCancel = True
                    Exit While
                End If
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While
            csCrypto.FlushFinalBlock()
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
            msFile = Nothing
            msTemp = Nothing
            csCrypto = Nothing

            ' The output gets FileAttributes.Encrypted, replacing its other attributes.
            My.Computer.FileSystem.GetFileInfo(temp).Attributes = IO.FileAttributes.Encrypted
        Catch cEx As Security.Cryptography.CryptographicException
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)

        Catch ex As Exception
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)

        Finally
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            If msTemp IsNot Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If msFile IsNot Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
            If csCrypto IsNot Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            ' The success message names FileToWrite, not the tagged path actually written.
            If Not bCancel Then

                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, 92, FileToWrite)
            Else
                ScanResponse = ScanFilesResponse.Aborted


            End If


        End Try

        Return Not bCancel
    End Function
    ''' <summary>
    ''' Decrypts an in-memory encrypted array into a file named after FileToWrite with a _DECRYPTED
    ''' tag. The header comes from the array or from vHeader, CheckOriginal must accept password and
    ''' expiry, and decryption starts at AfterHeaderPosition. The file receives the decryptor's full
    ''' output, without cutting it to a stored source length.
    ''' </summary>
    Friend Function DecryptArrayToFile(ByVal ArrayToDecrypt As Byte(), ByVal FileToWrite As String, ByVal Pass As String, ByVal DoCheckHeader As Boolean, ByRef vHeader As CryptographyHelper.HeaderInfo, Optional ByVal RedirectPath As String = "") As Boolean
        ' A header read of the target path in Write mode must allow proceeding before anything
        ' else happens.
        If Not ReadHeader(FileToWrite, CryptoStreamMode.Write, False, True).Proceed Then Return False
        Dim NewVHeader As HeaderInfo
        If DoCheckHeader Then
            NewVHeader = ReadHeader(ArrayToDecrypt, CryptoStreamMode.Read, False, False)
        Else
            NewVHeader = vHeader
            If Not NewVHeader.Proceed Then Return False
        End If
        ' Checked before any file is created, so a rejected password leaves nothing on disk.
        If Not CheckOriginal(NewVHeader, Pass) Then Return False
        Dim msTemp As System.IO.MemoryStream = Nothing
        Dim msFile As System.IO.FileStream = Nothing
        Dim temp As String = ""
        Dim bCancel As Boolean = False
        Dim csCrypto As System.Security.Cryptography.CryptoStream = Nothing

        ScanResponse = ScanFilesResponse.Accepted

        Try

            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Cryptography, 91, FileToWrite)
            msTemp = New System.IO.MemoryStream(ArrayToDecrypt)
            ArrayToDecrypt = Nothing
            Dim fpa2 As StringCollection = ParsePath(FileToWrite, True)
            If InStr(FileToWrite, "_DECRYPTED", CompareMethod.Text) > 0 Then FileToWrite = FileToWrite.Replace("_DECRYPTED", "")
            ' note_ENCRYPTED.txt becomes note_ENCRYPTED_DECRYPTED.txt and then, with the
            ' _ENCRYPTED tag removed, note_DECRYPTED.txt.
            temp = fpa2(0) & fpa2(1) & System.IO.Path.GetFileNameWithoutExtension(FileToWrite) & "_DECRYPTED" & System.IO.Path.GetExtension(FileToWrite)
            If InStr(temp, "_ENCRYPTED", CompareMethod.Text) > 0 Then temp = temp.Replace("_ENCRYPTED", "")

            ' An existing file with this name is opened and emptied by SetLength(0); no collision
            ' handling takes place.
            msFile = New System.IO.FileStream(temp, FileMode.OpenOrCreate, FileAccess.Write)
            msFile.SetLength(0)

            Dim byteTemp As Integer
            Dim bytArray(OPT.BufferSize) As Byte

            Dim longPosition As Long = 0
            Dim longFileSize As Long = msTemp.Length
            If longFileSize > 1024 * 1024 Then
                RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "openprogress")
            End If
            ' Skips the header; the loop counter starts at the same offset so it ends at the
            ' array's full length.
            msTemp.Position = NewVHeader.AfterHeaderPosition
            longPosition = NewVHeader.AfterHeaderPosition
            Select Case NewVHeader.Alg
                Case AlgorithmEnums.AES
                    Dim RijndaelAlg As New RijndaelManaged
                    Dim bytArrayKey As Byte()
                    bytArrayKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytArrayKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    RijndaelAlg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, RijndaelAlg.CreateDecryptor(bytArrayKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.DES
                    Dim desalg As New DESCryptoServiceProvider
                    Dim bytDESKey As Byte()
                    bytDESKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytDESKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    desalg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, desalg.CreateDecryptor(bytDESKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.TripleDES
                    Dim alg As New TripleDESCryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)


                Case AlgorithmEnums.RC2
                    Dim alg As New RC2CryptoServiceProvider
                    Dim bytKey As Byte()
                    bytKey = CreateKey(NewVHeader.Alg, Pass, NewVHeader.Hashe, NewVHeader.KeySize)
                    If bytKey Is Nothing Then
                        bCancel = True
                        Exit Try
                    End If
                    alg.Mode = CipherMode.CBC
                    csCrypto = New System.Security.Cryptography. _
                                            CryptoStream(msFile, alg.CreateDecryptor(bytKey, V4), _
                                            System.Security.Cryptography.CryptoStreamMode.Write)
            End Select


            ' Streams the ciphertext through the decryptor into the file; an abort sets bCancel,
            ' and the flush below still runs.
            While longPosition < longFileSize
                byteTemp = msTemp.Read(bytArray, 0, OPT.BufferSize)
                csCrypto.Write(bytArray, 0, byteTemp)
                longPosition += CLng(byteTemp)
                If ScanResponse = ScanFilesResponse.Aborted Then
                    bCancel = True
                    Exit While
                End If
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.ProgressValue, CInt((CDbl(longPosition) / CDbl(longFileSize)) * 100))
            End While


            ' Validates the last padded block; corrupt ciphertext can still fail here after
            ' CheckOriginal accepted the password.
            csCrypto.FlushFinalBlock()
            csCrypto.Close()
            csCrypto.Dispose()
            msTemp.Close()
            msTemp.Dispose()
            msFile.Close()
            msFile.Dispose()
            msFile = Nothing
            msTemp = Nothing
            csCrypto = Nothing

            ' The decrypted output is also given FileAttributes.Encrypted, replacing its other
            ' attributes, as the encrypting paths do.
            My.Computer.FileSystem.GetFileInfo(temp).Attributes = IO.FileAttributes.Encrypted
        Catch cEx As Security.Cryptography.CryptographicException
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, cEx.Message)

        Catch ex As Exception
            bCancel = True
            RaiseMyEvent(Messkeys.Functions, ConnectionTypes.General, 75, ex.Message)

        Finally
            RaiseMyEvent(Messkeys.Progress, ConnectionTypes.Security, 0, 0, 0, "", "", "", "closeprogress")
            If msTemp IsNot Nothing Then
                msTemp.Close()
                msTemp.Dispose()
            End If
            If msFile IsNot Nothing Then
                msFile.Close()
                msFile.Dispose()
            End If
            If csCrypto IsNot Nothing Then
                csCrypto.Close()
                csCrypto.Dispose()
            End If
            ' Success raises message 93 with FileToWrite; failure leaves ScanResponse Aborted and
            ' the file as far as it was written.
            If Not bCancel Then
                RaiseMyEvent(Messkeys.Functions, ConnectionTypes.Information, 93, FileToWrite)
            Else
                ScanResponse = ScanFilesResponse.Aborted


            End If

        End Try

        Return Not bCancel
    End Function

#End Region

End Class
End Namespace
