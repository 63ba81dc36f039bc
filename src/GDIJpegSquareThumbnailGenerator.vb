' Writes a square JPEG thumbnail of a given size and quality. The source image is scaled so that
' its shorter side matches the size, then centred, and the longer side is cropped. The JPEG codec
' and quality parameter are built once in the constructor and reused by every Save call.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports QuabeLix.Utilities

Public Class GDIJpegSquareThumbnailGenerator
    Implements IThumbnailGenerator

    Private _imageCodecInfo As ImageCodecInfo
    Private _encoderParameters As EncoderParameters
    Private _size As Integer

    Public Sub New(ByVal size As Integer, ByVal quality As Long)
        _imageCodecInfo = GetEncoder(ImageFormat.Jpeg)
        _encoderParameters = New EncoderParameters(1)
        ' JPEG quality is expected in the range 0 to 100.
        _encoderParameters.Param(0) = New EncoderParameter(Encoder.Quality, quality)

        _size = size
    End Sub

    Private Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo
        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec

        ' Returns Nothing when no codec matches the format's GUID.
        Return Nothing
    End Function

    Public Sub Save(ByVal originalFilename As String, ByVal thumbnailFilename As String) Implements IThumbnailGenerator.Save
        ' The Using block disposes the image, which releases the file lock that Image.FromFile
        ' holds.
        Using sourceImage = Image.FromFile(originalFilename)

            Dim w As Integer = sourceImage.Width
            Dim h As Integer = sourceImage.Height

            Dim ratio As Double = sourceImage.Width / sourceImage.Height
            ' For an 800×600 image with a size of 100, the ratio is 1.333, so w = 133 and h = 100.
            If ratio >= 1 Then
                w = CInt(_size * ratio)
                h = _size
            Else
                w = _size
                h = CInt(_size / ratio)
            End If

            Using dest As New Bitmap(_size, _size)
                Using g = Graphics.FromImage(dest)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    ' Centres the scaled image in the square. In the 800×600 case the x offset is
                    ' 50 − 66 = −16 and the y offset is 0, so about 16 pixels are cut off each
                    ' side.
                    g.DrawImage(sourceImage, _size \ 2 - w \ 2, _size \ 2 - h \ 2, w, h)
                End Using
                dest.Save(thumbnailFilename, _imageCodecInfo, _encoderParameters)
            End Using
        End Using
    End Sub

End Class
