Option Compare Text

Imports System.Drawing.Imaging

Namespace Picture
''' <summary>
''' Picture edits used by printing, conversion and thumbnails.
''' </summary>
Public Class PictureEdit

    ''' <summary>
    ''' Scales the image to fit inside Width x Height, keeping its proportions.
    ''' </summary>
    Public Function ResizeImage(ByVal Img As Image, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim Scale As Double = Math.Min(Width / Img.Width, Height / Img.Height)
        Dim NewImage As New Bitmap(Math.Max(1, CInt(Img.Width * Scale)), Math.Max(1, CInt(Img.Height * Scale)))
        Using G As Graphics = Graphics.FromImage(NewImage)
            G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            G.DrawImage(Img, 0, 0, NewImage.Width, NewImage.Height)
        End Using
        Return NewImage
    End Function

    ''' <summary>
    ''' Saves the image in the format of the path's extension. With CheckForExist an existing file
    ''' is left as it is and False returned.
    ''' </summary>
    Public Function SaveImage(ByVal Img As Image, ByVal ToPath As String, ByVal CheckForExist As Boolean) As Boolean
        If CheckForExist And IO.File.Exists(ToPath) Then Return False
        Dim Format As ImageFormat
        Select Case LCase(IO.Path.GetExtension(ToPath))
            Case ".jpg", ".jpeg" : Format = ImageFormat.Jpeg
            Case ".gif" : Format = ImageFormat.Gif
            Case ".png" : Format = ImageFormat.Png
            Case ".tif", ".tiff" : Format = ImageFormat.Tiff
            Case ".ico" : Format = ImageFormat.Icon
            Case ".bmp" : Format = ImageFormat.Bmp
            Case Else : Return False
        End Select
        Try
            Img.Save(ToPath, Format)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A copy of the bitmap with its background colour, the colour of its bottom-left pixel, made
    ''' transparent.
    ''' </summary>
    Public Shared Function MakeTransp(ByVal Bm As Bitmap) As Bitmap
        Dim NewImage As New Bitmap(Bm)
        NewImage.MakeTransparent()
        Return NewImage
    End Function

    ''' <summary>
    ''' A copy of a thumbnail rendered on a square, with the square's colour, the colour of its
    ''' top-left pixel, made transparent.
    ''' </summary>
    Public Shared Function MakeTranspForSquare(ByVal Bm As Bitmap) As Bitmap
        Dim NewImage As New Bitmap(Bm)
        NewImage.MakeTransparent(NewImage.GetPixel(0, 0))
        Return NewImage
    End Function

End Class
End Namespace
