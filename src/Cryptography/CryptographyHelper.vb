Option Compare Text

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports PRIBENIXCommon

Namespace Cryptography
    ''' <summary>
    ''' Keeps the crypto options and buffers in Shared fields, so every derived class and caller
    ''' shares one copy. V4 is the only instance member. ReadHeader parses the header of an
    ''' encrypted file, byte array or text. HeaderStatus then decides whether the requested mode may
    ''' go ahead.
    ''' </summary>
    Public MustInherit Class CryptographyHelper
        ''' <summary>
        ''' Opcje szyfrowania/odszyfrowywania
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure CryptographyOptions
            ''' <summary>
            ''' The two overwrite flags are read from the registry as Booleans, with False passed as
            ''' their default.
            ''' </summary>
            Dim OverwriteSource As Boolean
            Dim OverwriteTarget As Boolean
            ''' <summary>
            ''' This is the chunk size that GetCRC32 asks FileStream.Read for on each pass. The
            ''' value read from the registry has 19456 passed as its default.
            ''' </summary>
            Dim BufferSize As Integer
            ''' <summary>
            ''' The algorithm and hash are kept as the text read from the registry, with "AES" and
            ''' "MD5" passed as defaults. They are not converted to the enums here.
            ''' </summary>
            Dim Algorithm As String
            Dim Hashe As String
            Dim KeySize As Short
        End Structure
        ''' <summary>
        ''' OPT is filled only by LoadOptions. Until LoadOptions runs, every field holds its type
        ''' default (False, 0 or Nothing). GetCRC32 calls LoadOptions first, so it always reads the
        ''' current registry values.
        ''' </summary>
        Protected Friend Shared OPT As CryptographyOptions

        Public V4() As Byte
        Public Shared SaltStr As String
        ''' <summary>
        ''' This is the shared input for the ReadHeader overload that takes UseSharedFileByte. It
        ''' must be assigned before that overload is called.
        ''' </summary>
        Public Shared FileByte() As Byte
        ''' <summary>
        ''' Functions declares local variables with this name, and those locals hide this shared
        ''' field inside its methods.
        ''' </summary>
        Public Shared ReturnString As String

        ''' <summary>
        ''' Ładuje opcje używane przez funkcje szyfrujące/deszyfrujące
        ''' </summary>
        Protected Friend Shared Sub LoadOptions()
            ' Under Resume Next, a failing read or conversion skips only its own assignment. That
            ' field keeps its previous value, and the remaining options are still loaded.
            On Error Resume Next
            OPT.BufferSize = CInt(Reg.GetValue(True, "Options\Cryptography", "BufferSize", 19456))
            OPT.Algorithm = Reg.GetValue(True, "Options\Cryptography", "Algorithm", "AES")
            OPT.Hashe = Reg.GetValue(True, "Options\Cryptography", "Hash", "MD5")
            ' This file does not use Option Strict, so the registry value converts implicitly to
            ' Short. A value outside the Short range fails, and the old KeySize is kept.
            OPT.KeySize = Reg.GetValue(True, "Options\Cryptography", "KeySize", 256)
            OPT.OverwriteSource = CBool(Reg.GetValue(True, "Options\Cryptography", "OverwriteSource", False))
            OPT.OverwriteTarget = CBool(Reg.GetValue(True, "Options\Cryptography", "OverwriteTarget", False))
        End Sub

        ''' <summary>
        ''' Odczytuje nagłówek zaszyfrowanego pliku.
        ''' </summary>
        ''' <param name="FilePath">Ścieżka pliku</param>
        ''' <param name="Tryb">Tryb operacji kryptograficznej</param>
        ''' <param name="GiveMessage">Czy wyświetlić komunikat</param>
        ''' <param name="GiveInfo">Czy przekazać informację</param>
        ''' <returns>Informacje o nagłówku</returns>
        ''' <remarks></remarks>
        Public Shared Function ReadHeader(ByVal FilePath As String, ByVal Tryb As CryptoStreamMode, ByVal GiveMessage As Boolean, ByVal GiveInfo As Boolean) As HeaderInfo
            ' Under Resume Next, a read that fails on a short or foreign file is skipped and
            ' execution continues. Info can come back partly filled, but Proceed still depends
            ' only on Existing through HeaderStatus.
            On Error Resume Next
            Dim Reader As BinaryReader
            Dim Info As New HeaderInfo

            ' For a web path, Info is returned empty with Proceed False, so neither mode can go
            ' ahead.
            If Files.Info.IfWebPath(FilePath) Then Return Info

            ' A file that does not exist can only be an encryption target. Write mode gets Proceed
            ' True, and Read mode gets False.
            If Not My.Computer.FileSystem.FileExists(FilePath) Then
                If Tryb = CryptoStreamMode.Write Then Info.Proceed = True
                Return Info
            End If

            ' If the constructor throws (for example on a locked file), Resume Next leaves FS as
            ' Nothing. The check below then treats the file as missing.
            Dim FS As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
            If FS Is Nothing Then
                If Tryb = CryptoStreamMode.Write Then Info.Proceed = True
                Return Info
            End If

            Reader = New BinaryReader(FS)
            ' BinaryReader.ReadString reads a length prefix and then UTF-8 text. For an
            ' unencrypted file, the first bytes act as that prefix, so Header gets arbitrary text
            ' or the read fails.
            Info.Header = Reader.ReadString()

            ' Option Compare Text makes InStr case-insensitive. Layout 4 holds the algorithm name,
            ' the hash name, the key size as a little-endian UInt32, the length of the Original
            ' block as a UInt32, and then that many bytes. For example, key size 256 is stored as
            ' 00 01 00 00.
            If InStr(Info.Header, "IxvonixFileManagerCryptography4") > 0 Then
                Info.Existing = True
                Info.Alg = Functions.ConvertToAlgoritm(Reader.ReadString())
                Info.Hashe = Functions.ConvertToHash(Reader.ReadString())
                Info.KeySize = CShort(Reader.ReadUInt32())
                Dim OriginalLength As Integer = CInt(Reader.ReadUInt32())
                Info.Original = Reader.ReadBytes(OriginalLength)
                ' This is the offset of the first byte after the header, so the caller can seek
                ' straight to the payload.
                Info.AfterHeaderPosition = CInt(FS.Position)
            End If

            ' Layout 5 inserts a source length (UInt32), the Expire Boolean, and the ExpireDate
            ' and Tag strings between the key size and the Original block.
            If InStr(Info.Header, "IxvonixFileManagerCryptography5") > 0 Then
                Info.Existing = True
                Info.Alg = Functions.ConvertToAlgoritm(Reader.ReadString())
                Info.Hashe = Functions.ConvertToHash(Reader.ReadString())
                Info.KeySize = CShort(Reader.ReadUInt32())
                Info.SourceLenght = CInt(Reader.ReadUInt32())
                Info.Expire = Reader.ReadBoolean()
                Info.ExpireDate = Reader.ReadString()
                Info.Tag = Reader.ReadString()
                Dim OriginalLength As Integer = CInt(Reader.ReadUInt32())
                Info.Original = Reader.ReadBytes(OriginalLength)
                Info.AfterHeaderPosition = CInt(FS.Position)
            End If

            ' The stream is closed before HeaderStatus raises any event, so the file is not held
            ' open while messages are shown.
            Reader = Nothing
            FS.Close()
            FS.Dispose()

            Info.Proceed = True
            ' Write mode requires that no header exists, and Read mode requires that one does. Any
            ' other case clears Proceed.
            If Not HeaderStatus(FilePath, Info, Tryb, GiveMessage, GiveInfo) Then Info.Proceed = False
            Return Info
        End Function

        ''' <summary>
        ''' Odczytuje nagłówek z tablicy bajtów.
        ''' </summary>
        ''' <param name="vArray">Dane</param>
        ''' <param name="Tryb">Tryb operacji kryptograficznej</param>
        ''' <param name="GiveMessage">Czy wyświetlić komunikat</param>
        ''' <param name="GiveInfo">Czy przekazać informację</param>
        ''' <returns>Informacje o nagłówku</returns>
        ''' <remarks></remarks>
        Public Shared Function ReadHeader(ByVal vArray() As Byte, ByVal Tryb As CryptoStreamMode, ByVal GiveMessage As Boolean, ByVal GiveInfo As Boolean) As HeaderInfo
            ' This parses the same two layouts as the file overload, but from memory.
            ' AfterHeaderPosition is counted from the start of the array.
            On Error Resume Next
            Dim Reader As BinaryReader
            Dim Info As New HeaderInfo

            ' An array of up to 500 bytes is copied into a buffer one element longer, because
            ' ReDim takes an upper bound. For example, 10 bytes become 11, with a trailing zero. A
            ' longer array is wrapped directly rather than copied. Either way it is only read.
            Dim HeaderBytes(500) As Byte
            If vArray.Length <= 500 Then
                ReDim HeaderBytes(vArray.Length)
                Array.Copy(vArray, HeaderBytes, vArray.Length)
            Else
                HeaderBytes = vArray
            End If

            Dim MS As New MemoryStream(HeaderBytes)
            If MS Is Nothing Then Return Info

            Reader = New BinaryReader(MS)
            Info.Header = Reader.ReadString()

            If InStr(Info.Header, "IxvonixFileManagerCryptography4") > 0 Then
                Info.Existing = True
                Info.Alg = Functions.ConvertToAlgoritm(Reader.ReadString())
                Info.Hashe = Functions.ConvertToHash(Reader.ReadString())
                Info.KeySize = CShort(Reader.ReadUInt32())
                Dim OriginalLength As Integer = CInt(Reader.ReadUInt32())
                Info.Original = Reader.ReadBytes(OriginalLength)
                Info.AfterHeaderPosition = CInt(MS.Position)
            End If

            If InStr(Info.Header, "IxvonixFileManagerCryptography5") > 0 Then
                Info.Existing = True
                Info.Alg = Functions.ConvertToAlgoritm(Reader.ReadString())
                Info.Hashe = Functions.ConvertToHash(Reader.ReadString())
                Info.KeySize = CShort(Reader.ReadUInt32())
                Info.SourceLenght = CInt(Reader.ReadUInt32())
                Info.Expire = Reader.ReadBoolean()
                Info.ExpireDate = Reader.ReadString()
                Info.Tag = Reader.ReadString()
                Dim OriginalLength As Integer = CInt(Reader.ReadUInt32())
                Info.Original = Reader.ReadBytes(OriginalLength)
                Info.AfterHeaderPosition = CInt(MS.Position)
            End If

            Reader = Nothing
            MS.Close()
            MS.Dispose()

            Info.Proceed = True
            ' No path is known here, so events 84 and 85 carry an empty file name.
            If Not HeaderStatus("", Info, Tryb, GiveMessage, GiveInfo) Then Info.Proceed = False
            Return Info
        End Function

        ''' <summary>
        ''' Odczytuje nagłówek ze współdzielonej tablicy FileByte.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function ReadHeader(ByVal UseSharedFileByte As Boolean, ByVal Tryb As CryptoStreamMode, ByVal GiveMessage As Boolean, ByVal GiveInfo As Boolean) As HeaderInfo
            ' The Boolean only selects this overload, and its value is not read. The bytes then go
            ' through the 500-byte rule a second time in the array overload.
            On Error Resume Next
            Dim HeaderBytes(500) As Byte
            If FileByte.Length <= 500 Then
                ReDim HeaderBytes(FileByte.Length)
                Array.Copy(FileByte, HeaderBytes, FileByte.Length)
            Else
                HeaderBytes = FileByte
            End If
            Return ReadHeader(HeaderBytes, Tryb, GiveMessage, GiveInfo)
        End Function

        ''' <summary>
        ''' Odczytuje nagłówek z tekstu.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function ReadHeader(ByVal UseText As Boolean, ByVal TextString As String, ByVal Tryb As CryptoStreamMode, ByVal GiveMessage As Boolean, ByVal GiveInfo As Boolean) As HeaderInfo
            On Error Resume Next
            ' An encrypted text is read as FileEncrypting's FileToText writes it, in Base64; a text to encrypt by its UTF-8 bytes.
            Dim TextBytes() As Byte = If(Tryb = CryptoStreamMode.Read, System.Convert.FromBase64String(TextString), Encoding.UTF8.GetBytes(TextString))
            ' The decoded or encoded bytes follow the same 500-byte rule before being handed to
            ' the array overload. In Write mode this means plain text that already starts with a
            ' header is refused.
            Dim HeaderBytes(500) As Byte
            If TextBytes.Length <= 500 Then
                ReDim HeaderBytes(TextBytes.Length)
                Array.Copy(TextBytes, HeaderBytes, TextBytes.Length)
            Else
                HeaderBytes = TextBytes
            End If
            Return ReadHeader(HeaderBytes, Tryb, GiveMessage, GiveInfo)
        End Function

        ''' <summary>
        ''' Sprawdza, czy operacja kryptograficzna może być wykonana dla danego nagłówka.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Function HeaderStatus(ByVal FilePath As String, ByVal vHeader As HeaderInfo, ByVal Tryb As CryptoStreamMode, ByVal GiveMessage As Boolean, ByVal GiveInfo As Boolean) As Boolean
            ' Message 84 refuses encryption of data that already has a header, and message 85
            ' refuses decryption of data without one. GiveInfo raises an Info event and
            ' GiveMessage raises a MessageBox event, and both can fire for one call.
            On Error Resume Next
            If Tryb = CryptoStreamMode.Write Then
                If vHeader.Existing Then
                    If GiveInfo Then Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Info, 84, FilePath, 0, "", "", "", "", 0, 0)
                    If GiveMessage Then Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.MessageBox, 84, FilePath, 0, "", "", "", "", 0, 0)
                    Return False
                End If
            Else
                If Not vHeader.Existing Then
                    If GiveInfo Then Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.Info, 85, FilePath, 0, "", "", "", "", 0, 0)
                    If GiveMessage Then Helper.RaiseMyEvent(PRIBENIXCommon.Helper.Messkeys.Cryptography, PRIBENIXCommon.Helper.ConnectionTypes.MessageBox, 85, FilePath, 0, "", "", "", "", 0, 0)
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Wyliczenie struktury pliku podczas operacji kryptograficznych.
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum FileProcessingMethod
            ''' <summary>
            ''' Each name pairs a source with a target: a file or in-memory data, written out to a
            ''' file, an array or text.
            ''' </summary>
            FileToFile
            FileToArray
            FileToText
            DataToFile
            DataToArray
            DataToText
        End Enum

        ''' <summary>
        ''' Dostępne algorytmy kryptograficzne
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum AlgorithmEnums
            ''' <summary>
            ''' The implicit values start at AES = 0, so a HeaderInfo whose Alg was never set reads
            ''' as AES.
            ''' </summary>
            AES
            DES
            TripleDES
            RC2
        End Enum
        ''' <summary>
        ''' Dostępne Hashe kryptograficzne
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum HASHEnums
            ''' <summary>
            ''' CRC32 is 0, so it is both the default of HeaderInfo.Hashe and the result of
            ''' ConvertToHash when nothing matches.
            ''' </summary>
            CRC32
            SHA1
            SHA256
            SHA384
            SHA512
            MD5
        End Enum

        ''' <summary>
        ''' Informacje o nagłówku pliku zaszyfrowanego.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure HeaderInfo
            ''' <summary>
            ''' This is True only when a layout 4 or layout 5 marker matched. Check it before
            ''' trusting Alg, Hashe or KeySize, which otherwise hold enum defaults.
            ''' </summary>
            Dim Existing As Boolean
            Dim Header As String
            Dim Alg As AlgorithmEnums
            Dim Hashe As HASHEnums
            Dim KeySize As Short
            ''' <summary>
            ''' This is filled only by layout 5. For layout 4 it stays 0, just as Expire, ExpireDate
            ''' and Tag stay at their defaults.
            ''' </summary>
            Dim SourceLenght As Integer
            Dim Proceed As Boolean
            Dim Expire As Boolean
            Dim ExpireDate As String
            Dim Tag As String
            ''' <summary>
            ''' This holds the length-prefixed block at the end of the header. Its bytes are not
            ''' interpreted here.
            ''' </summary>
            Dim Original() As Byte
            Dim AfterHeaderPosition As Integer
        End Structure

        Public Structure FileCryptStatus
            Dim IsEncrypted As Boolean
            Dim ProceedToOpen As Boolean
            Dim OutPath As String
        End Structure
    End Class
End Namespace
