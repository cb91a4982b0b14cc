Option Compare Text

Imports System.Drawing.Imaging

Namespace Picture
''' <summary>
''' Only holds the property structure; the conversion helpers live in ImageConvert.
''' </summary>
Public Class PictureInfo


#Region "Struct"

    ''' <summary>
    ''' Contains properties of an image
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure PicturePopertiesStruct
        ''' <summary>
        ''' The thumbnail image
        ''' </summary>
        ''' <remarks></remarks>
        Public Thumbnail_Medium As Image

        ''' <summary>
        ''' The full size image
        ''' </summary>
        ''' <remarks></remarks>
        Public Picture As Image

        ''' <summary>
        ''' Windows title metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Title As String

        ''' <summary>
        ''' Windows subject metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Subject As String

        ''' <summary>
        ''' Windows rating from 1 to 5 star
        ''' </summary>
        ''' <remarks></remarks>
        Public Rating As Byte

        ''' <summary>
        ''' Windows tags metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Tags() As String

        ''' <summary>
        ''' Windows comment metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Comment As String

        ''' <summary>
        ''' Windows authors metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Authors() As String

        ''' <summary>
        ''' Windows content picture taken date metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public DateTaken As String

        ''' <summary>
        ''' Windows source picture taken date metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public DateAcquired As String

        ''' <summary>
        ''' Windows copyright metadata property
        ''' </summary>
        ''' <remarks></remarks>
        Public Copyright As String

        ''' <summary>
        ''' width and height of an image
        ''' </summary>
        ''' <remarks></remarks>
        Public Dimensions As Size

        ''' <summary>
        ''' The horizontal resolution of an image
        ''' </summary>
        ''' <remarks></remarks>
        Public HorizontalResolution As Short

        ''' <summary>
        ''' The vertical resolution of an image
        ''' </summary>
        ''' <remarks></remarks>
        Public VerticalResolution As Short

        ''' <summary>
        ''' The bit depth of an image
        ''' </summary>
        ''' <remarks></remarks>
        Public BitDepth As Short

    End Structure

#End Region

End Class

    ''' <summary>
    ''' Converts images in to usable file types for SPB and Windows
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ImageConvert


        ''' <summary>
        ''' Converts a byte representation of bitmap back into an image
        ''' </summary>
        ''' <param name="bmpBytes"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BytesToImg(ByVal bmpBytes() As Byte) As Image
            ' Errors are swallowed, so null or undecodable bytes return Nothing instead of
            ' throwing.
            On Error Resume Next
            Dim Str As New System.IO.MemoryStream(bmpBytes)
            ' The stream stays open: the image reads from it for as long as the image lives.
            Return Image.FromStream(Str)
        End Function

        ''' <summary>
        ''' Converts a bitmap into a byte array
        ''' </summary>
        ''' <param name="bmp"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BmpToBytes(ByVal bmp As Bitmap) As Byte()
            ' Failures are not raised; callers get no exception for a null or unsavable bitmap.
            On Error Resume Next
            Dim Str As New System.IO.MemoryStream()
            ' Always encodes as PNG, whatever format the bitmap was loaded from.
            bmp.Save(Str, Imaging.ImageFormat.Png)
            BmpToBytes = Str.ToArray
            ' The caller's bitmap is disposed here, so it must not be used after this call.
            bmp.Dispose()
            Str.Close()
        End Function

        ''' <summary>
        ''' Converts a byte array into whatever image is given as a pathstring
        ''' </summary>
        ''' <param name="FromAray"></param>
        ''' <param name="ToPath"></param>
        ''' <param name="CheckForExistOut"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertImage(ByVal FromAray() As Byte, ByVal ToPath As String, ByVal CheckForExistOut As Boolean) As Boolean
            ' Errors are not raised; the result comes from the Image overload below.
            On Error Resume Next
            Dim Str As New System.IO.MemoryStream(FromAray)
            Dim PcBox As Bitmap = New Bitmap(Str)
            ' PcBox is typed Bitmap, so this binds to the Image overload rather than calling
            ' itself.
            ConvertImage = ConvertImage(PcBox, ToPath, CheckForExistOut)
            ' The decoded bitmap is only used for the save and is released here, then the stream
            ' it reads from.
            PcBox.Dispose()
            Str.Close()
            Str.Dispose()
        End Function

        ''' <summary>
        ''' Converts a image in a bmp file into whatever image is given as a pathstring
        ''' </summary>
        ''' <param name="FromPath"></param>
        ''' <param name="ToPath"></param>
        ''' <param name="CheckForExistOut"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertImage(ByVal FromPath As String, ByVal ToPath As String, ByVal CheckForExistOut As Boolean) As Boolean
            On Error Resume Next
            ' A Bitmap built from a file keeps that file locked until it is disposed.
            Dim PcBox As Bitmap = New Bitmap(FromPath)
            ConvertImage = ConvertImage(PcBox, ToPath, CheckForExistOut)
            ' Disposing releases the lock on FromPath once the save has run.
            PcBox.Dispose()
        End Function

        ''' <summary>
        ''' Converts a picturebox image into whatever image is given as a pathstring
        ''' </summary>
        ''' <param name="Img"></param>
        ''' <param name="ToPath"></param>
        ''' <param name="CheckForExistOut"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ConvertImage(ByVal Img As Drawing.Image, ByVal ToPath As String, ByVal CheckForExistOut As Boolean) As Boolean
            ' Every ConvertImage overload ends here, so the target format and the CheckForExistOut
            ' handling are decided by PictureEdit.SaveImage.
            On Error Resume Next
            Dim PictEdit As New PictureEdit
            ' SaveImage's result is passed straight back as the return value.
            ConvertImage = PictEdit.SaveImage(Img, ToPath, CheckForExistOut)
            PictEdit = Nothing
        End Function

    End Class

End Namespace
