Option Compare Text
Option Strict On

Imports System.IO
Imports System.Security.Cryptography
Imports PRIBENIXCommon
Namespace Cryptography
    ''' <summary>
    ''' Inherits CryptographyHelper to reach the Protected Friend OPT and LoadOptions. ReadHeader
    ''' calls the conversion functions here to turn header strings into enums.
    ''' </summary>
    Public Class Functions : Inherits CryptographyHelper

        ''' <summary>
        ''' Pobiera hash pliku (CRC32, SHA1, SHA256, SHA384, SHA512, MD5)
        ''' </summary>
        ''' <param name="FileToGetFrom">Ścieżka ktora zwróci hash</param>
        ''' <param name="Algorithm">Algorytm</param>
        ''' <param name="Hashe">Hash ktory zwróci</param>
        ''' <remarks></remarks>
        Public Shared Function GetFileHash(ByVal FileToGetFrom As String, ByVal Algorithm As CryptographyHelper.AlgorithmEnums, ByVal Hashe As CryptographyHelper.HASHEnums) As String
            ' CRC32 is handled before any stream is opened, because GetCRC32 opens and reads its
            ' own FileStream.
            If Hashe = HASHEnums.CRC32 Then Return GetCRC32(FileToGetFrom)

            ' The stream is opened outside the Try, so a missing or locked file throws to the
            ' caller instead of raising event 75.
            Dim ReturnBytes() As Byte = Nothing, FileStr As New FileStream(FileToGetFrom, FileMode.Open, FileAccess.Read)
            Dim Blad As Boolean = False, ReturnString As String = ""

            Try
                ' Each case hashes the whole stream from its current position.
                Select Case Hashe
                    Case HASHEnums.SHA512
                        Dim Hash As New System.Security.Cryptography.SHA512Managed
                        ReturnBytes = Hash.ComputeHash(FileStr)
                    Case HASHEnums.SHA384
                        Dim Hash As New System.Security.Cryptography.SHA384Managed
                        ReturnBytes = Hash.ComputeHash(FileStr)
                    Case HASHEnums.SHA256
                        Dim Hash As New System.Security.Cryptography.SHA256Managed
                        ReturnBytes = Hash.ComputeHash(FileStr)
                    Case HASHEnums.SHA1
                        Dim Hash As New System.Security.Cryptography.SHA1Managed
                        ReturnBytes = Hash.ComputeHash(FileStr)
                    Case HASHEnums.MD5
                        Dim Hash As New System.Security.Cryptography.MD5CryptoServiceProvider
                        ReturnBytes = Hash.ComputeHash(FileStr)
                End Select

            Catch ex As Exception
                Blad = True
                Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Error, 75, ex.Message, 0, "", "", "", "", 0, 0)
            Finally
                FileStr.Close() : FileStr.Dispose()
                ' The digest is written as lowercase hex with BitConverter's dashes removed. MD5
                ' gives 32 characters and SHA256 gives 64. After an exception, Blad leaves the
                ' result as "".
                If Not Blad Then ReturnString = BitConverter.ToString(ReturnBytes).Replace("-", "").ToLower()
            End Try
            Return ReturnString
        End Function

        ''' <summary>
        ''' Oblicza wartość skrótu CRC32 z podanego przez nas pliku
        ''' </summary>
        ''' <param name="sFileName">Nazwa pliku</param>
        ''' <returns>Wartość skrótu CRC32 pliku</returns>
        ''' <remarks></remarks>
        Public Shared Function GetCRC32(ByVal sFileName As String) As String
            ' This refreshes OPT so that the BufferSize used below is current.
            LoadOptions()
            Try
                ' FileShare.Read lets other readers open the file at the same time. The 8 KB
                ' argument is FileStream's own buffer, separate from the OPT.BufferSize chunk.
                Dim FS As New FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read, 8 * 1024)

                ' This is standard reflected CRC-32 with polynomial EDB88320. The register starts
                ' as all ones (-1 as Integer) and is inverted at the end.
                Dim CRC32Result As Integer = &HFFFFFFFF

                ' The buffer has BufferSize + 1 elements, but each Read asks for at most
                ' BufferSize bytes, so only count bytes are used per pass.
                Dim buffer(OPT.BufferSize) As Byte
                Dim readSize As Integer = OPT.BufferSize
                Dim count As Integer = FS.Read(buffer, 0, readSize)
                Dim i As Integer
                Dim iLookup As Integer

                Dim CRC32Table(256) As Integer
                Dim dwPolynomial As Integer = &HEDB88320
                Dim dwCrc As Integer

                ' This builds a 256-entry lookup table on every call. Each byte value goes through
                ' eight one-bit shifts, and the polynomial is XORed in when the bit shifted out is
                ' 1.
                For i = 0 To 255
                    dwCrc = i
                    For j As Integer = 8 To 1 Step -1
                        If CBool(dwCrc And 1) = True Then
                            ' This emulates an unsigned right shift on a signed Integer. Clearing
                            ' bit 0 makes the division by 2 exact, and the mask drops the sign.
                            ' For example, FFFFFFFF becomes FFFFFFFE, then -1 as a Long, then
                            ' 7FFFFFFF.
                            dwCrc = CInt((dwCrc And &HFFFFFFFE) \ 2L And &H7FFFFFFFL)
                            dwCrc = dwCrc Xor dwPolynomial
                        Else
                            dwCrc = CInt((dwCrc And &HFFFFFFFE) \ 2L And &H7FFFFFFFL)
                        End If
                    Next

                    CRC32Table(i) = dwCrc
                Next

                Do While count > 0
                    For i = 0 To count - 1
                        ' Each byte is folded in: its index is the low byte of the register XOR
                        ' the data byte. The register is then shifted right by 8 using the same
                        ' exact-division trick (low 8 bits cleared, high byte masked) and XORed
                        ' with that table entry.
                        iLookup = (CRC32Result And &HFF) Xor buffer(i)
                        CRC32Result = (((CRC32Result And &HFFFFFF00) \ &H100) And &HFFFFFF)
                        CRC32Result = CRC32Result Xor CRC32Table(iLookup)
                    Next
                    ' Read returns 0 at the end of the file, which ends the loop.
                    count = FS.Read(buffer, 0, readSize)
                Loop

                FS.Close() : FS.Dispose()
                ' The register is inverted and formatted as eight lowercase hex digits with
                ' leading zeros. For an empty file, Not -1 = 0 gives "00000000".
                Return (Not CRC32Result).ToString("x8")
            Catch ex As Exception
                Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Error, 75, ex.Message, 0, "", "", "", "", 0, 0)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Pobiera liste stałych rozmiarów kluczy obsługiwanych przez system kryptograficzny
        ''' </summary>
        ''' <param name="Algorithm">algorytm kryptograficzny</param>
        ''' <returns>Tablica stałych rozmiarów kluczy</returns>
        ''' <remarks></remarks>
        Public Shared Function GetKeySizes(ByVal Algorithm As CryptographyHelper.AlgorithmEnums) As String()
            ' Each algorithm gets a fixed list of key sizes in bits, as strings. An enum value
            ' with no case returns Nothing.
            On Error Resume Next
            Dim ReturnKeySizes() As String = Nothing
            Dim LegalSizes() As KeySizes = Nothing
            Select Case Algorithm
                Case AlgorithmEnums.AES
                    Dim CSP As New RijndaelManaged
                    LegalSizes = CSP.LegalKeySizes
                    ReturnKeySizes = New String(2) {"128", "192", "256"}
                Case AlgorithmEnums.DES
                    Dim CSP As New DESCryptoServiceProvider
                    LegalSizes = CSP.LegalKeySizes
                    ReturnKeySizes = New String(0) {"64"}
                Case AlgorithmEnums.TripleDES
                    Dim CSP As New TripleDESCryptoServiceProvider
                    LegalSizes = CSP.LegalKeySizes
                    ReturnKeySizes = New String(1) {"128", "192"}
                Case AlgorithmEnums.RC2
                    Dim CSP As New RC2CryptoServiceProvider
                    LegalSizes = CSP.LegalKeySizes
                    ReturnKeySizes = New String(3) {"40", "64", "96", "128"}
            End Select

            Return ReturnKeySizes
        End Function

        ''' <summary>
        ''' Konwertuje string algorytmu kryptograficznego do enuma.
        ''' </summary>
        ''' <param name="AlgString">String wyliczenia</param>
        ''' <returns>Wyliczenie algorytmu</returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertToAlgoritm(ByVal AlgString As String) As AlgorithmEnums
            On Error Resume Next
            ' With Option Compare Text, InStr is a case-insensitive substring test, so the order
            ' of the checks matters. "TripleDES" contains "DES", so the DES branch excludes it.
            ' For example, "tripledes" maps to TripleDES. Text matching nothing falls through and
            ' returns the default, AES.
            If InStr(AlgString, "AES") > 0 Then
                Return CryptographyHelper.AlgorithmEnums.AES
            ElseIf InStr(AlgString, "DES") > 0 And InStr(AlgString, "TripleDES") = 0 Then
                Return CryptographyHelper.AlgorithmEnums.DES
            ElseIf InStr(AlgString, "TripleDES") > 0 Then
                Return CryptographyHelper.AlgorithmEnums.TripleDES
            ElseIf InStr(AlgString, "RC2") > 0 Then
                Return CryptographyHelper.AlgorithmEnums.RC2
            End If
        End Function

        ''' <summary>
        ''' Konwertuje string hasha kryptograficznego do enuma.
        ''' </summary>
        ''' <param name="HashString">String wyliczenia</param>
        ''' <returns>Wyliczenie hasha</returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertToHash(ByVal HashString As String) As HASHEnums
            On Error Resume Next
            ' The substring checks run from CRC32 to MD5. Unmatched text, such as "SHA-256" with a
            ' dash, returns the enum default, CRC32.
            If InStr(HashString, "CRC32") > 0 Then
                Return HASHEnums.CRC32
            ElseIf InStr(HashString, "SHA1") > 0 Then
                Return CryptographyHelper.HASHEnums.SHA1
            ElseIf InStr(HashString, "SHA256") > 0 Then
                Return CryptographyHelper.HASHEnums.SHA256
            ElseIf InStr(HashString, "SHA384") > 0 Then
                Return CryptographyHelper.HASHEnums.SHA384
            ElseIf InStr(HashString, "SHA512") > 0 Then
                Return CryptographyHelper.HASHEnums.SHA512
            ElseIf InStr(HashString, "MD5") > 0 Then
                Return CryptographyHelper.HASHEnums.MD5
            End If
        End Function

        ''' <summary>
        ''' Pobiera hash określonego textu (CRC32, SHA1, SHA256, SHA384, SHA512, MD5)
        ''' </summary>
        ''' <param name="TextToGetFrom">Tekst ktory zwróci hash</param>
        ''' <param name="Algorithm">Algorytm</param>
        ''' <param name="Hashe">Hash ktory zwróci</param>
        ''' <remarks></remarks>
        Public Shared Function GetTextHash(ByVal TextToGetFrom As String, ByVal Algorithm As CryptographyHelper.AlgorithmEnums, ByVal Hashe As CryptographyHelper.HASHEnums) As String
            ' The colon-joined Return belongs to the single-line If, so "" is returned only for
            ' CRC32, after an Info event. Text cannot be hashed with CRC32 here.
            If Hashe = HASHEnums.CRC32 Then Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Info, SoftFunctions.SI(PRIBENIXCommon.Helper.Messkeys.Errors, 29S), 83, 0, "", "", "", "", 0, 0) : Return ""

            Dim ReturnBytes() As Byte = Nothing, Blad As Boolean = False, ReturnString As String = ""
            Dim re() As Char = TextToGetFrom.ToCharArray()
            Dim ByteSize As Integer = re.GetUpperBound(0)
            Dim rb() As Byte = New Byte(ByteSize) {}
            Dim i As Integer
            For i = 0 To re.GetUpperBound(0)
                rb(i) = CByte(Asc(re(i)))
            Next
            ' The digest is taken over the UTF-8 bytes, so a character outside ASCII contributes
            ' two or more bytes.
            Dim ByteText() As Byte = Text.Encoding.UTF8.GetBytes(TextToGetFrom)

            Try
                ' A Status event is raised before hashing starts. It carries no hash value.
                Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Status, 82, 0, 0, "", "", "", "", 0, 0)
                Select Case Hashe
                    Case HASHEnums.SHA512
                        Dim Hash As New System.Security.Cryptography.SHA512Managed
                        ReturnBytes = Hash.ComputeHash(ByteText)
                    Case HASHEnums.SHA384
                        Dim Hash As New System.Security.Cryptography.SHA384Managed
                        ReturnBytes = Hash.ComputeHash(ByteText)
                    Case HASHEnums.SHA256
                        Dim Hash As New System.Security.Cryptography.SHA256Managed
                        ReturnBytes = Hash.ComputeHash(ByteText)
                    Case HASHEnums.SHA1
                        Dim Hash As New System.Security.Cryptography.SHA1Managed
                        ReturnBytes = Hash.ComputeHash(ByteText)
                    Case HASHEnums.MD5
                        Dim Hash As New System.Security.Cryptography.MD5CryptoServiceProvider
                        ReturnBytes = Hash.ComputeHash(ByteText)
                End Select

            Catch ex As Exception
                Blad = True
                Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Error, 75, ex.Message, 0, "", "", "", "", 0, 0)
            Finally
                ' The output format matches GetFileHash: lowercase hex without dashes, or "" when
                ' hashing threw.
                If Not Blad Then ReturnString = BitConverter.ToString(ReturnBytes).Replace("-", "").ToLower()
            End Try
            Return ReturnString
        End Function


    End Class
End Namespace
