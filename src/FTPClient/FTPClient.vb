' Enumerations choosing an FTP connection mode and a file transfer type.
Imports System.Text

Namespace FTPClient
    Public Enum FTPMode
        Passive = 1
        Active = 2
    End Enum
    Public Enum FTPFileTransferType
        ASCII = 1
        Binary = 2
    End Enum
End Namespace
