Imports GaltaRel.Cryptography
Imports GaltaRel.Cryptography.CryptographyHelper
Imports Crypto = GaltaRel.Cryptography.Cryptography
Imports Fn = GaltaRel.Cryptography.Functions

''' <summary>
''' The cryptography functions as a host calls them: it answers the "pass" and "salt" requests of
''' Helper.Connection and learns output paths from its "filecryptography" notice.
''' </summary>
Public Class CryptographyTests
    Implements IDisposable
    Private Const Pass As String = "password123"
    Private Const Plain As String = "Plain text, zażółć gęślą jaźń, to encrypt and decrypt."
    Private Answer As String = Pass
    Private Seen As New List(Of String)
    Private OutFile As String
    Private T As New TempFolder
    Private Src As String = T.File("plain.txt", Plain)

    Public Sub New()
        Helper.SoftName = "GaltaRel"
        AddHandler Helper.Connection, AddressOf OnConnection
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Helper.Connection, AddressOf OnConnection
        T.Dispose()
    End Sub

    Private Sub OnConnection(ByVal HpId As PRIBENIXCommon.Helper.Messkeys, ByVal ID As PRIBENIXCommon.Helper.ConnectionTypes, ByVal SIData1 As Object, ByVal SIData2 As Object, ByVal SIData3 As Object, ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        If PlainText = "pass" Then CryptographyHelper.SaltStr = Answer
        If PlainText = "salt" Then CryptographyHelper.SaltStr = "salt of the host"
        If PlainText = "filecryptography" Then OutFile = CStr(AddData)
        Seen.Add(HpId.ToString & ID.ToString & Convert.ToString(SIData1))
    End Sub

    Private Shared Function Hdr(ByVal Alg As AlgorithmEnums, ByVal Size As Short, Optional ByVal ExpireDate As String = Nothing, Optional ByVal Tag As String = Nothing) As HeaderInfo
        Return New HeaderInfo With {.Alg = Alg, .Hashe = HASHEnums.SHA1, .KeySize = Size, .Proceed = True, .Expire = ExpireDate IsNot Nothing, .ExpireDate = ExpireDate, .Tag = Tag}
    End Function

    ''' <summary>Encrypts the plain file to T\Name with the given header; returns the path.</summary>
    Private Function Encrypt(ByVal H As HeaderInfo, Optional ByVal Name As String = "plain.enc") As String
        Assert.True(Crypto.FileEncrypting(Src, Pass, False, FileProcessingMethod.FileToFile, T.File(Name), H, True).Succes)
        Return T.File(Name)
    End Function

    Private Function DecryptToText(ByVal vFile As String) As Helper.ActionResults
        Return Crypto.FileDecrypting(vFile, Pass, FileProcessingMethod.FileToText, True, Nothing, False, False, "", True, False)
    End Function

    ' A file encrypted to a file with each algorithm at every key size GetKeySizes offers; the header records the choice.
    <Theory>
    <InlineData(AlgorithmEnums.AES, "128 192 256")>
    <InlineData(AlgorithmEnums.DES, "64")>
    <InlineData(AlgorithmEnums.TripleDES, "128 192")>
    <InlineData(AlgorithmEnums.RC2, "40 64 96 128")>
    Public Sub FileEncryptingEachAlgorithmAndKeySize(ByVal Alg As AlgorithmEnums, ByVal Sizes As String)
        Assert.Equal(Sizes, String.Join(" ", Fn.GetKeySizes(Alg)))
        Assert.Equal(Alg, Fn.ConvertToAlgoritm(Alg.ToString))
        For Each Size In Fn.GetKeySizes(Alg)
            Dim Enc As String = Encrypt(Hdr(Alg, CShort(Size)), Size & ".enc")
            Dim H As HeaderInfo = ReadHeader(Enc, Security.Cryptography.CryptoStreamMode.Read, False, False)
            Assert.Equal({Alg, Size}, {H.Alg, H.KeySize.ToString})
            Assert.Equal(Plain, DecryptToText(Enc).ReturnString)
        Next
    End Sub

    ' A file encrypted to an array and to text (Base64); both carry a header, so DataDecrypting takes them back.
    <Fact>
    Public Sub FileEncryptingToArrayAndText()
        Assert.True(Crypto.FileEncrypting(Src, Pass, True, FileProcessingMethod.FileToArray, "", Nothing, True).Succes)
        Dim Enc As Byte() = FileByte
        Dim R = Crypto.FileEncrypting(Src, Pass, True, FileProcessingMethod.FileToText, "", Nothing, True)
        Assert.True(Crypto.DataDecrypting(Convert.FromBase64String(R.ReturnString), Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(Plain, Text.Encoding.UTF8.GetString(FileByte))
        Assert.True(Crypto.DataDecrypting(Enc, Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(Plain, Text.Encoding.UTF8.GetString(FileByte))
    End Sub

    ' The text FileToText gives: ReadHeader's text form finds its header, TextDecrypting to an array gives the file back.
    <Fact>
    Public Sub FileEncryptingToTextReadsBackAsText()
        Dim R = Crypto.FileEncrypting(Src, Pass, False, FileProcessingMethod.FileToText, "", Hdr(AlgorithmEnums.DES, 64), True)
        Dim H As HeaderInfo = ReadHeader(True, R.ReturnString, Security.Cryptography.CryptoStreamMode.Read, False, False)
        Assert.Equal({AlgorithmEnums.DES, 64S}, {CType(H.Alg, Object), H.KeySize})
        Assert.True(Crypto.TextDecrypting(R.ReturnString, Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(File.ReadAllBytes(Src), FileByte)
    End Sub

    ' One encrypted file decrypted to a file, an array and text.
    <Fact>
    Public Sub FileDecryptingToFileArrayAndText()
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.AES, 256))
        Dim R = Crypto.FileDecrypting(Enc, Pass, FileProcessingMethod.FileToFile, True, Nothing, False, False, T.File("out.txt"), True, False)
        Assert.Equal(Plain, File.ReadAllText(R.ReturnString))
        Assert.True(Crypto.FileDecrypting(Enc, Pass, FileProcessingMethod.FileToArray, True, Nothing, False, False, "", True, False).Succes)
        Assert.Equal(Text.Encoding.UTF8.GetBytes(Plain), FileByte)
        Assert.Equal(Plain, DecryptToText(Enc).ReturnString)
    End Sub

    ' Opening an encrypted file: the decrypted copy goes to RedirectPath or, without one, beside the encrypted file, which stays.
    <Theory>
    <InlineData("view.txt")>
    <InlineData("")>
    Public Sub CheckEncryptedToOpenDecryptsForViewing(ByVal Redirect As String)
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.AES, 128))
        Dim Before As Byte() = File.ReadAllBytes(Enc)
        If Redirect > "" Then Redirect = T.File(Redirect)
        Dim S = Crypto.CheckEncryptedToOpen(Enc, FileProcessingMethod.FileToFile, Redirect)
        Assert.True(S.IsEncrypted And S.ProceedToOpen)
        Assert.Equal(Before, File.ReadAllBytes(Enc))
        Assert.Equal(If(Redirect > "", Redirect, T.File("plain_DECRYPTED.enc")), OutFile)
        Assert.Equal(Plain, File.ReadAllText(OutFile))
    End Sub

    <Fact>
    Public Sub CheckEncryptedToOpenPassesPlainFile()
        Dim S = Crypto.CheckEncryptedToOpen(Src, FileProcessingMethod.FileToArray)
        Assert.False(S.IsEncrypted)
        Assert.True(S.ProceedToOpen)
    End Sub

    ' Text encrypted and decrypted with the default options and with a caller's header.
    <Fact>
    Public Sub TextRoundTrip()
        Assert.True(Crypto.TextEncrypting(Plain, Pass, True, FileProcessingMethod.DataToText))
        Assert.NotEqual(Plain, ReturnString)
        Assert.True(Crypto.TextDecrypting(ReturnString, Pass, FileProcessingMethod.DataToText))
        Assert.Equal(Plain, ReturnString)
        Dim H As HeaderInfo = Hdr(AlgorithmEnums.TripleDES, 128)
        Assert.True(Crypto.TextEncrypting(Plain, Pass, False, FileProcessingMethod.DataToText, , , H))
        Assert.True(Crypto.TextDecrypting(ReturnString, Pass, FileProcessingMethod.DataToText, , , H))
        Assert.Equal(Plain, ReturnString)
    End Sub

    ' Bytes encrypted to an array and back; to a file (named *_ENCRYPTED), back to a file (*_DECRYPTED) and to an array.
    <Fact>
    Public Sub DataRoundTrip()
        Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(Plain)
        Assert.True(Crypto.DataEncrypting(Data, Pass, True, FileProcessingMethod.DataToArray, ""))
        Assert.True(Crypto.DataDecrypting(FileByte, Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(Data, FileByte)
        Assert.True(Crypto.DataEncrypting(Data, Pass, True, FileProcessingMethod.DataToFile, T.File("data.bin")))
        Dim Enc As Byte() = File.ReadAllBytes(T.File("data_ENCRYPTED.bin"))
        Assert.True(Crypto.DataDecrypting(Enc, Pass, FileProcessingMethod.DataToFile, T.File("data.bin")))
        Assert.Equal(Data, File.ReadAllBytes(T.File("data_DECRYPTED.bin")))
        Assert.True(Crypto.DataDecrypting(Enc, Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(Data, FileByte)
    End Sub

    ' The header read from the encrypted file and its bytes (from its text in FileEncryptingToTextReadsBackAsText).
    <Theory>
    <InlineData("file")>
    <InlineData("array")>
    Public Sub ReadHeaderFromFileOrArray(ByVal Source As String)
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.DES, 64))
        Dim Mode = Security.Cryptography.CryptoStreamMode.Read, H As HeaderInfo
        If Source = "file" Then H = ReadHeader(Enc, Mode, False, False) Else H = ReadHeader(File.ReadAllBytes(Enc), Mode, False, False)
        Assert.True(H.Existing And H.Proceed)
        Assert.Equal({AlgorithmEnums.DES, HASHEnums.SHA1, 64S}, {CType(H.Alg, Object), H.Hashe, H.KeySize})
    End Sub

    ' File and text hashes of "abc" (CRC32 also of "c", whose CRC32 starts with a zero); ConvertToHash on the same names.
    <Theory>
    <InlineData(HASHEnums.MD5, "900150983cd24fb0d6963f7d28e17f72")>
    <InlineData(HASHEnums.SHA1, "a9993e364706816aba3e25717850c26c9cd0d89d")>
    <InlineData(HASHEnums.SHA256, "ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad")>
    <InlineData(HASHEnums.SHA384, "cb00753f45a35e8bb5a03d699ac65007272c32ab0eded1631a8b605a43ff5bed8086072ba1e7cc2358baeca134c825a7")>
    <InlineData(HASHEnums.SHA512, "ddaf35a193617abacc417349ae20413112e6fa4e89a97ea20a9eeee64b55d39a2192992a274fc1a836ba3c23a3feebbd454d4423643ce80e2a9ac94fa54ca49f")>
    <InlineData(HASHEnums.CRC32, "352441c2")>
    <InlineData(HASHEnums.CRC32, "06b9df6f", "c")>
    Public Sub HashesMatchKnownDigests(ByVal Hash As HASHEnums, ByVal Digest As String, Optional ByVal Content As String = "abc")
        Dim F As String = T.File("abc.txt", Content)
        Assert.Equal(Hash, Fn.ConvertToHash(Hash.ToString))
        Assert.Equal(Digest, Fn.GetFileHash(F, AlgorithmEnums.AES, Hash))
        ' Text has no CRC32: it answers "" and tells the host.
        Assert.Equal(If(Hash = HASHEnums.CRC32, "", Digest), Fn.GetTextHash(Content, AlgorithmEnums.AES, Hash))
    End Sub

    ' Rule: the password (here the answer to the "pass" request) needs 8 characters, blanks alone do not count.
    <Theory>
    <InlineData("", False)>
    <InlineData("        ", False)>
    <InlineData("1234567", False)>
    <InlineData(" 1234567", True)>
    Public Sub PasswordLength(ByVal Answered As String, ByVal Accepted As Boolean)
        Answer = Answered
        Assert.Equal(Accepted, Crypto.TextEncrypting(Plain, "", True, FileProcessingMethod.DataToText))
        Assert.NotEqual(Accepted, Seen.Exists(Function(S) S.StartsWith("lowPass")))
    End Sub

    ' Rule: an encrypted file is not encrypted again, a plain one is not decrypted; no output either way.
    <Fact>
    Public Sub HeaderCheck()
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.AES, 256))
        Assert.False(Crypto.FileEncrypting(Enc, Pass, True, FileProcessingMethod.FileToFile, "", Nothing, True).Succes)
        Assert.False(DecryptToText(Src).Succes)
        Assert.False(Crypto.DataDecrypting(File.ReadAllBytes(Src), Pass, FileProcessingMethod.DataToArray))
        Assert.Equal(2, Directory.GetFiles(T.Path).Length)
        Assert.Contains("CryptographyInfo84", Seen)
        Assert.Contains("CryptographyMessageBox85", Seen)
    End Sub

    ' Rule: a wrong password gives Succes False and no output.
    <Theory>
    <InlineData(FileProcessingMethod.FileToFile)>
    <InlineData(FileProcessingMethod.FileToArray)>
    Public Sub WrongPasswordGivesNothing(ByVal Method As FileProcessingMethod)
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.RC2, 128))
        FileByte = Nothing
        Assert.False(Crypto.FileDecrypting(Enc, "wrong password", Method, True, Nothing, False, False, "", True, False).Succes)
        Assert.Null(FileByte)
        Assert.Equal(2, Directory.GetFiles(T.Path).Length)
    End Sub

    <Fact>
    Public Sub WrongPasswordForTextAndData()
        Assert.True(Crypto.TextEncrypting(Plain, Pass, True, FileProcessingMethod.DataToText))
        Assert.False(Crypto.TextDecrypting(ReturnString, "wrong password", FileProcessingMethod.DataToText))
        Assert.True(Crypto.DataEncrypting({1, 2, 3}, Pass, True, FileProcessingMethod.DataToArray, ""))
        Assert.False(Crypto.DataDecrypting(FileByte, "wrong password", FileProcessingMethod.DataToArray))
        Assert.True(Crypto.DataEncrypting({1, 2, 3}, Pass, True, FileProcessingMethod.DataToFile, T.File("d.bin")))
        Assert.False(Crypto.DataDecrypting(File.ReadAllBytes(T.File("d_ENCRYPTED.bin")), "wrong password", FileProcessingMethod.DataToFile, T.File("d.bin")))
        Assert.False(File.Exists(T.File("d_DECRYPTED.bin")))
    End Sub

    ' Rule: a key size the algorithm does not take fails and leaves no file; a source that cannot be
    ' opened fails with no output path.
    <Fact>
    Public Sub KeySizeNotTakenFails()
        Assert.False(Crypto.FileEncrypting(Src, Pass, False, FileProcessingMethod.FileToFile, T.File("x.enc"), Hdr(AlgorithmEnums.DES, 128), True).Succes)
        Assert.False(File.Exists(T.File("x.enc")))
        Dim R = Crypto.FileEncrypting(T.File("missing.txt"), Pass, True, FileProcessingMethod.FileToFile, "", Nothing, True)
        Assert.Equal({"False", ""}, {R.Succes.ToString, R.ReturnString})
    End Sub

    ' Expiry (Validation 96/97) stays in force: the caller's header gives the dates.
    <Theory>
    <InlineData("2000-01-01", "2000-01-01", 96)>
    <InlineData("2999-01-01", "2999-01-01", 97)>
    <InlineData("2999-01-01", "2000-01-01", 0)>
    Public Sub ExpiryIsChecked(ByVal ExpireDate As String, ByVal Tag As String, ByVal Validation As Integer)
        Dim Enc As String = Encrypt(Hdr(AlgorithmEnums.AES, 256, ExpireDate, Tag))
        Assert.Equal(Validation = 0, DecryptToText(Enc).Succes)
        Assert.Equal(Validation <> 0, Seen.Contains("FunctionsValidation" & Validation))
    End Sub
End Class
