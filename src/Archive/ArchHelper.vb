Option Compare Text

Imports PRIBENIXCommon

Namespace Archive
    ''' <summary>
    ''' Base of Archives and Executors: the archive options read from the program settings, and the
    ''' archive type of a path. CM options filter what goes into a new archive, DE options what
    ''' comes out of one.
    ''' </summary>
    Public MustInherit Class ArchHelper

        ''' <summary>
        ''' The names are the file extensions of the archive types.
        ''' </summary>
        Public Enum ArchType
            ''' <summary>
            ''' DefaultArch is 0, so an OPT that was never loaded holds the same type that
            ''' GetArchType returns for an unknown extension.
            ''' </summary>
            DefaultArch
            ZIP
            JAR
            DAISY
            WAR
            EPUB
            TAR
            BZIP2
            GZIP
        End Enum

        Public Structure ArchiveOptions
            Dim ArchiveType As ArchType
            Dim BufferSize As Integer
            Dim ZIPLevel As Integer
            Dim CreateArchiveDir As Boolean
            Dim OverwiteDE As Boolean
            Dim SkipIfOlderDE As Boolean
            Dim IncludeHiddenCM As Boolean
            Dim ExcludeFilesUseCM As Boolean
            Dim ExcludeFilesUseDE As Boolean
            Dim ExcludeFilesDataCM As String
            Dim ExcludeFilesDataDE As String
            Dim ExcludeAttrUseCM As Boolean
            Dim ExcludeAttrUseDE As Boolean
            Dim ExcludeAttrDataCM As String
            Dim ExcludeAttrDataDE As String
            Dim BeforeDateUseCM As Boolean
            Dim BeforeDateUseDE As Boolean
            Dim BeforeDateDataCM As Date
            Dim BeforeDateDataDE As Date
            Dim BeforeDateTypeCM As String
            Dim AfterDateUseCM As Boolean
            Dim AfterDateUseDE As Boolean
            Dim AfterDateDataCM As Date
            Dim AfterDateDataDE As Date
            Dim AfterDateTypeCM As String
            Dim SizeSmallerUseCM As Boolean
            Dim SizeSmallerUseDE As Boolean
            Dim SizeSmallerDataCM As Double
            Dim SizeSmallerDataDE As Double
            Dim SizeSmallerTypeCM As String
            Dim SizeSmallerTypeDE As String
            Dim SizeLargerUseCM As Boolean
            Dim SizeLargerUseDE As Boolean
            Dim SizeLargerDataCM As Double
            Dim SizeLargerDataDE As Double
            Dim SizeLargerTypeCM As String
            Dim SizeLargerTypeDE As String
        End Structure
        ''' <summary>
        ''' Archives, Executors and every other caller share this one copy. Until LoadArchOpt runs,
        ''' every flag is False, every number is 0, BufferSize included, and every string is
        ''' Nothing.
        ''' </summary>
        Public Shared OPT As ArchiveOptions

        ''' <summary>
        ''' Loads the options used by the archive functions.
        ''' </summary>
        Public Shared Sub LoadArchOpt()
            ' A stored value that fails to convert, such as a word where a number belongs, skips
            ' only that assignment, and the field keeps what it held: 0 or False on the first
            ' load.
            On Error Resume Next
            ' The type is stored as a number; with nothing stored, the default goes through CInt,
            ' so ArchiveType is ZIP.
            OPT.ArchiveType = CInt(Reg.GetValue(True, "Archiver", "ArchiveType", ArchType.ZIP))
            ' Math.Max keeps the buffer at 1024 or more: a stored 512 becomes 1024, while a stored
            ' 8192 stays as it is.
            OPT.BufferSize = Math.Max(1024, CInt(Reg.GetValue(True, "Archiver", "BufferSize", 4096)))
            ' Sections are subkey paths that Reg.GetValue puts under Software and the product
            ' name, so this reads the ZIP subkey of Archiver.
            OPT.ZIPLevel = CInt(Reg.GetValue(True, "Archiver\ZIP", "ZIPLevel", 6))
            OPT.CreateArchiveDir = CBool(Reg.GetValue(True, "Archiver", "CreateArchiveDir", False))
            OPT.OverwiteDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "Overwrite", False))
            OPT.SkipIfOlderDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "SkipIfOlder", False))
            OPT.IncludeHiddenCM = CBool(Reg.GetValue(True, "Archiver\Compression", "IncludeHidden", False))
            OPT.ExcludeFilesUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "ExcludeFilesUse", False))
            OPT.ExcludeFilesDataCM = Reg.GetValue(True, "Archiver\Compression", "ExcludeFilesData", "")
            OPT.ExcludeAttrUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "ExcludeAttrUse", False))
            OPT.ExcludeAttrDataCM = Reg.GetValue(True, "Archiver\Compression", "ExcludeAttrData", "")
            OPT.BeforeDateUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "BeforeDateUse", False))
            ' Today is read when LoadArchOpt runs, so an unset date limit is the day the options
            ' were loaded, and it moves on each reload.
            OPT.BeforeDateDataCM = Reg.GetValue(True, "Archiver\Compression", "BeforeDateData", Today)
            OPT.BeforeDateTypeCM = Reg.GetValue(True, "Archiver\Compression", "BeforeDateType", "modified")
            OPT.AfterDateUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "AfterDateUse", False))
            OPT.AfterDateDataCM = Reg.GetValue(True, "Archiver\Compression", "AfterDateData", Today)
            OPT.AfterDateTypeCM = Reg.GetValue(True, "Archiver\Compression", "AfterDateType", "modified")
            OPT.SizeSmallerUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "SizeSmallerUse", False))
            ' A size limit is a number plus a unit name kept in the matching Type field, "Bytes"
            ' unless stored otherwise.
            OPT.SizeSmallerDataCM = Reg.GetValue(True, "Archiver\Compression", "SizeSmallerData", 0)
            OPT.SizeSmallerTypeCM = Reg.GetValue(True, "Archiver\Compression", "SizeSmallerType", "Bytes")
            OPT.SizeLargerUseCM = CBool(Reg.GetValue(True, "Archiver\Compression", "SizeLargerUse", False))
            OPT.SizeLargerDataCM = Reg.GetValue(True, "Archiver\Compression", "SizeLargerData", 0)
            OPT.SizeLargerTypeCM = Reg.GetValue(True, "Archiver\Compression", "SizeLargerType", "Bytes")
            OPT.ExcludeFilesUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "ExcludeFilesUse", False))
            OPT.ExcludeFilesDataDE = Reg.GetValue(True, "Archiver\Decompression", "ExcludeFilesData", "")
            OPT.ExcludeAttrUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "ExcludeAttrUse", False))
            OPT.ExcludeAttrDataDE = Reg.GetValue(True, "Archiver\Decompression", "ExcludeAttrData", "")
            ' The DE side has no BeforeDateType or AfterDateType, so only the compression date
            ' filters carry a type, "modified" unless stored.
            OPT.BeforeDateUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "BeforeDateUse", False))
            OPT.BeforeDateDataDE = Reg.GetValue(True, "Archiver\Decompression", "BeforeDateData", Today)
            OPT.AfterDateUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "AfterDateUse", False))
            OPT.AfterDateDataDE = Reg.GetValue(True, "Archiver\Decompression", "AfterDateData", Today)
            OPT.SizeSmallerUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "SizeSmallerUse", False))
            OPT.SizeSmallerDataDE = Reg.GetValue(True, "Archiver\Decompression", "SizeSmallerData", 0)
            OPT.SizeSmallerTypeDE = Reg.GetValue(True, "Archiver\Decompression", "SizeSmallerType", "Bytes")
            OPT.SizeLargerUseDE = CBool(Reg.GetValue(True, "Archiver\Decompression", "SizeLargerUse", False))
            OPT.SizeLargerDataDE = Reg.GetValue(True, "Archiver\Decompression", "SizeLargerData", 0)
            OPT.SizeLargerTypeDE = Reg.GetValue(True, "Archiver\Decompression", "SizeLargerType", "Bytes")
        End Sub

        ''' <summary>
        ''' The archive type of a path, by its extension; DefaultArch for any other file.
        ''' </summary>
        Public Shared Function GetArchType(ByVal ArchivePath As String) As ArchType
            ' GetExtension gives only the last extension, so "data.tar.gz" is GZIP, not TAR; LCase
            ' makes ".ZIP" match as well, which Option Compare Text also does for this Select.
            Select Case LCase(IO.Path.GetExtension(ArchivePath))
                Case ".bz", ".bz2", ".bzip", ".bzip2" : Return ArchType.BZIP2
                Case ".gz", ".gzip" : Return ArchType.GZIP
                Case ".zip" : Return ArchType.ZIP
                Case ".jar" : Return ArchType.JAR
                Case ".daisy" : Return ArchType.DAISY
                Case ".war" : Return ArchType.WAR
                Case ".epub" : Return ArchType.EPUB
                Case ".tar" : Return ArchType.TAR
                ' Files with no extension, and any extension not listed, such as .rar, end up
                ' here.
                Case Else : Return ArchType.DefaultArch
            End Select
        End Function
    End Class
End Namespace
