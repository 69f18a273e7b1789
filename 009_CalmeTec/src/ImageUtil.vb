Imports System
Imports System.IO


Imports System.Web

Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' JPEG output below is saved with Encoder.Quality set to JPEG_QUALITY, except for the plain
''' ImageFormat.Jpeg saves in CropImage and BuildImageCuts.
''' </summary>
Public Class ImageUtil
    ''' <summary>
    ''' Encoder.Quality takes a value from 0 to 100.
    ''' </summary>
    Private Shared ReadOnly JPEG_QUALITY As Long = 90L

    '/// <summary>
    '/// Create a resized version of an existing image 
    '/// and save it to a new location
    '/// </summary>
    Public Shared Sub ResizeImage(ByVal filename As String, _
                                ByVal resizedFilename As String, _
                                ByVal maxWidth As Integer, _
                                ByVal maxHeight As Integer)

        Dim origImg As Bitmap
        Dim resizedImg As Bitmap

        Dim eWidth As Double
        Dim eHeight As Double
        Dim resizedWidth As Double
        Dim resizedHeight As Double

        Dim brushBack As Brush
        Dim tgtRectangle As Rectangle

        Dim imageCodecInfo As Imaging.ImageCodecInfo
        Dim encoderParams As Imaging.EncoderParameters

        Dim gfxResized As Graphics

        ' The source file stays open until origImg is disposed, so resizedFilename must be a
        ' different path.
        origImg = New Bitmap(filename)
        Try
            eWidth = maxWidth
            eHeight = maxHeight

            ' compute the expected aspect ratio
            Dim aratio As Double = origImg.Width / origImg.Height

            ' if the original width is greater than the height, 
            ' don't let the height ask for more space than is
            ' available proportionally
            If (origImg.Width > origImg.Height) Then
                ' Only one bound is applied: the width for landscape images, the height otherwise. An
                ' 800x600 image in a 200x200 box becomes 200x150. A 1000x900 image in a 100x50 box
                ' becomes 100x90, which is taller than maxHeight. Smaller images are scaled up.
                eHeight = eWidth / aratio
            Else
                ' there is more available height in this
                ' rectangle, so don't let the width ask for
                ' more space than is available proportionally
                eWidth = eHeight * aratio
            End If

            resizedWidth = eWidth
            resizedHeight = eHeight

            ' A side that rounds to 0 makes the Bitmap constructor throw.
            resizedImg = New Bitmap(CType(resizedWidth, Integer), _
                             CType(resizedHeight, Integer), _
                             Imaging.PixelFormat.Format24bppRgb)

            brushBack = New SolidBrush(Color.White)

            tgtRectangle = New Rectangle(0, 0, CType(resizedWidth, Integer), _
                                               CType(resizedHeight, Integer))

            gfxResized = Graphics.FromImage(resizedImg)

            gfxResized.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

            ' fill the bounding rectangle with 
            ' a white rectangle, so if the proportions
            ' of the original image required that the pic
            ' be shorter than the bounding box, the image will 
            ' appear centered/middled vertically in the space
            gfxResized.FillRectangle(brushBack, tgtRectangle)
            ' tgtRectangle matches the bitmap size, so the picture covers the white fill completely.
            gfxResized.DrawImage(origImg, tgtRectangle)

            ' we need to set JPEG quality as high as we
            ' can to avoid subsequent JPEG compression
            imageCodecInfo = GetEncoderInfo("image/jpeg")
            encoderParams = New EncoderParameters(1)
            encoderParams.Param(0) = New EncoderParameter(Encoder.Quality, JPEG_QUALITY)

            resizedImg.Save(resizedFilename, imageCodecInfo, encoderParams)

        Finally
            If brushBack IsNot Nothing Then brushBack.Dispose()
            If gfxResized IsNot Nothing Then gfxResized.Dispose()
            origImg.Dispose()
            If resizedImg IsNot Nothing Then resizedImg.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' A height of 0 returns the original image and passes its size back through height and width.
    ''' In the other case those arguments are left unchanged. The returned stream is positioned at
    ''' its end.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal stream As HttpPostedFile, _
                                       ByRef height As Integer, _
                                       ByRef width As Integer, _
                                       ByVal format As System.Drawing.Imaging.ImageFormat) As MemoryStream
        Dim origImg As Bitmap
        Dim resizedImg As Bitmap
        Dim memStream As New MemoryStream

        origImg = New Bitmap(stream.InputStream)
        resizedImg = origImg

        If height = 0 Then
            height = origImg.Height
            width = origImg.Width
            origImg.Save(memStream, format)
            origImg.Dispose()
            Return memStream
        End If

        Dim ratio As Double

        ' Images are only shrunk, never enlarged. The scale comes from the longer side, so
        ' 1200x800 in a 400x400 box becomes 400x267.
        If origImg.Height > height Or origImg.Width > width Then
            If origImg.Width < origImg.Height Then
                ratio = height / origImg.Height
            Else
                ratio = width / origImg.Width
            End If
            resizedImg = New Bitmap(origImg, ratio * origImg.Width, ratio * origImg.Height)
        End If

        resizedImg.Save(memStream, format)
        If resizedImg IsNot origImg Then resizedImg.Dispose()
        origImg.Dispose()

        Return memStream
    End Function

    Public Shared Sub CropImage(ByVal filename As String, _
                                ByVal resizedFilename As String, _
                                ByVal width As Integer, _
                                ByVal height As Integer)
        Dim orig As Image
        Dim cropped As Image

        ' Image.FromFile keeps filename open until orig is disposed, so resizedFilename must
        ' differ.
        orig = Image.FromFile(filename)

        Try
            cropped = Crop(orig, width, height, AnchorPosition.Middle)

            cropped.Save(resizedFilename, ImageFormat.Jpeg)
        Finally
            orig.Dispose()
            If cropped IsNot Nothing Then cropped.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Scales the photo to cover the whole Width x Height canvas and trims the overflow according
    ''' to Anchor. For example, 800x600 into 200x200 uses a scale of 1/3, giving 267x200 drawn at
    ''' destX -33. The result is 33 px trimmed from each side.
    ''' </summary>
    Public Shared Function Crop(ByVal imgPhoto As Image, ByVal Width As Integer, ByVal Height As Integer, ByVal Anchor As AnchorPosition) As Image
        Dim sourceWidth As Double = imgPhoto.Width
        Dim sourceHeight As Double = imgPhoto.Height
        Dim sourceX As Double = 0
        Dim sourceY As Double = 0
        Dim destX As Double = 0
        Dim destY As Double = 0

        Dim nPercent As Double = 0
        Dim nPercentW As Double = 0
        Dim nPercentH As Double = 0

        nPercentW = Width / sourceWidth
        nPercentH = Height / sourceHeight

        ' When the height ratio is smaller, the height overflows, so only Top and Bottom matter
        ' here. Left and Right fall through to centering, and in the other branch Top and Bottom
        ' do.
        If nPercentH < nPercentW Then
            nPercent = nPercentW
            Select Case Anchor
                Case AnchorPosition.Top
                    destY = 0
                Case AnchorPosition.Bottom
                    ' This is negative, which shifts the photo up so that its bottom edge meets
                    ' the canvas bottom.
                    destY = Height - (sourceHeight * nPercent)
                Case Else
                    destY = (Height - (sourceHeight * nPercent)) / 2
            End Select
        Else
            nPercent = nPercentH
            Select Case Anchor
                Case AnchorPosition.Left
                    destX = 0
                Case AnchorPosition.Right
                    destX = Width - (sourceWidth * nPercent)
                Case Else
                    destX = (Width - (sourceWidth * nPercent)) / 2
            End Select
        End If

        Dim destWidth As Double = sourceWidth * nPercent
        Dim destHeight As Double = sourceHeight * nPercent

        Dim bmPhoto As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        ' Copies the source DPI into the new bitmap's resolution metadata.
        bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)
        Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
        grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' This strokes only a one-pixel outline. The scaled photo then covers the full canvas.
        grPhoto.DrawRectangle(Pens.White, 0, 0, Width, Height)

        grPhoto.DrawImage(imgPhoto, _
        New RectangleF(CSng(destX), CSng(destY), CSng(destWidth), CSng(destHeight)), _
                New RectangleF(CSng(sourceX), CSng(sourceY), CSng(sourceWidth), CSng(sourceHeight)), _
                GraphicsUnit.Pixel)
        grPhoto.Dispose()
        ' The caller owns the returned bitmap and must dispose it.
        Return bmPhoto
    End Function

    ''' <summary>
    ''' Draws the mask at its own size at the top-left corner and overwrites targetFile. If either
    ''' file fails to load, the method returns without changes.
    ''' </summary>
    Public Shared Sub OverlayImage(ByVal targetFile As String, ByVal maskPath As String)
        ' Load a bitmap from a file
        Dim backBitmap As Bitmap
        Dim frontBitmap As Bitmap
        Dim backGraph As Graphics

        Try
            frontBitmap = New Bitmap(maskPath)
            ' Load the mask as a regular Bitmap from a file
            backBitmap = New Bitmap(targetFile)
        Catch ex As Exception
            If frontBitmap IsNot Nothing Then frontBitmap.Dispose()
            Return
        End Try

        ' finalBitmap is a copy, so backBitmap, which keeps targetFile open, can be disposed
        ' before the image is saved over that same path.
        Dim finalBitmap As Bitmap
        Dim imageCodecInfo As Imaging.ImageCodecInfo
        Dim encoderParams As Imaging.EncoderParameters

        'create a final bitmap to hold the final merged image
        finalBitmap = New Bitmap(backBitmap, backBitmap.Width, backBitmap.Height)

        ' Create a Graphic object from the original bitmap
        backGraph = Graphics.FromImage(finalBitmap)

        ' Set the drawing mode for highest quality
        backGraph.SmoothingMode = SmoothingMode.AntiAlias

        ' Draw our mask image into our original image
        backGraph.DrawImage(frontBitmap, 0, 0)

        'clean memory
        backBitmap.Dispose()

        ' Save out our new masked imaged
        imageCodecInfo = GetEncoderInfo("image/jpeg")
        encoderParams = New EncoderParameters(1)
        encoderParams.Param(0) = New EncoderParameter(Encoder.Quality, JPEG_QUALITY)

        ' This must come after backBitmap.Dispose. Saving onto a file that GDI+ still holds open
        ' fails.
        finalBitmap.Save(targetFile, imageCodecInfo, encoderParams)

        'clean memory
        finalBitmap.Dispose()
        frontBitmap.Dispose()
        backGraph.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike the other members, this is an instance method. mergedFile must differ from both
    ''' inputs, because they stay open until the end.
    ''' </summary>
    Public Sub MergeImages(ByVal backgroundFile As String, ByVal layerFile As String, ByVal mergedFile As String)
        ' Load a bitmap from a file
        Dim backBitmap As Bitmap
        Dim frontBitmap As Bitmap
        Dim backGraph As Graphics

        backBitmap = New Bitmap(backgroundFile)

        ' Load the mask as a regular Bitmap from a file
        frontBitmap = New Bitmap(layerFile)

        Dim finalBitmap As Bitmap
        Dim imageCodecInfo As Imaging.ImageCodecInfo
        Dim encoderParams As Imaging.EncoderParameters

        'create a new bitmap from the width and height of the original
        finalBitmap = New Bitmap(backBitmap, backBitmap.Width, backBitmap.Height)


        ' Create a Grahpic object from the ORIGINAL BMP
        backGraph = Graphics.FromImage(finalBitmap)

        ' Set the drawing mode for highest quality
        backGraph.SmoothingMode = SmoothingMode.AntiAlias     ' Draw our mask image into our original image

        ' Centers the layer. For example, an 800x600 background and a 200x100 layer give left 300
        ' and top 250. A larger layer gets negative offsets and is clipped.
        Dim left As Integer = CInt((backBitmap.Width - frontBitmap.Width) / 2)
        Dim top As Integer = CInt((backBitmap.Height - frontBitmap.Height) / 2)

        backGraph.DrawImage(frontBitmap, left, top)
        ' Save out our new masked imaged
        imageCodecInfo = GetEncoderInfo("image/jpeg")
        encoderParams = New EncoderParameters(1)
        encoderParams.Param(0) = New EncoderParameter(Encoder.Quality, JPEG_QUALITY)

        finalBitmap.Save(mergedFile, imageCodecInfo, encoderParams)

        'clean memory
        backBitmap.Dispose()
        frontBitmap.Dispose()
        finalBitmap.Dispose()
        backGraph.Dispose()
    End Sub

    ''' <summary>
    ''' Returns uploadPath &amp; filename &amp; ".jpg", or String.Empty for an empty upload or any
    ''' failure. inUploadPath is joined without a separator, so it needs a trailing slash.
    ''' </summary>
    Public Shared Function BuildImageCuts(ByVal postedFile As HttpPostedFile, _
                            ByVal filename As String, _
                            ByVal type As ImageType, _
                            ByVal inUploadPath As String, _
                            ByVal inArchiveUploadPath As String, _
                            ByVal width As Integer, _
                            ByVal height As Integer, _
                            ByVal maskPath As String) As String

        BuildImageCuts = String.Empty

        If postedFile.ContentLength > 0 Then
            Try
                Dim maskFullPath As String
                Dim imageFilename As String
                Dim cutFilename As String
                Dim imagePath As String
                Dim imageArchivePath As String

                Dim uploadPath As String = inUploadPath
                ' MapPath needs a current request. Without one, the catch returns String.Empty.
                maskFullPath = HttpContext.Current.Server.MapPath(maskPath)
                imageArchivePath = HttpContext.Current.Server.MapPath(inArchiveUploadPath)
                imagePath = HttpContext.Current.Server.MapPath(uploadPath)

                imageFilename = filename

                cutFilename = imageFilename & ".jpg"

                'read the original file from the upload stream
                Using orig As Image = Image.FromStream(postedFile.InputStream)
                    Using cropped As Image = Crop(orig, width, height, AnchorPosition.Middle)
                        cropped.Save(imagePath & cutFilename, ImageFormat.Jpeg)
                    End Using
                End Using
                ' This runs only after the Using blocks have released the crop, because
                ' OverlayImage saves over the same file.
                If maskPath <> String.Empty Then OverlayImage(imagePath & cutFilename, maskFullPath)

                BuildImageCuts = uploadPath & cutFilename
            Catch ex As Exception
            End Try
        End If
    End Function


#Region "utilities"
    ''' <summary>
    ''' Returns Nothing when no encoder has exactly this MIME type. The loop stops at the first
    ''' match.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()

        Dim foundInfo As Boolean = False

        encoders = ImageCodecInfo.GetImageEncoders()

        Dim codecInfo As ImageCodecInfo = Nothing

        j = 0

        While j < encoders.Length And _
                Not foundInfo

            If encoders(j).MimeType = mimeType Then
                codecInfo = encoders(j)
                foundInfo = True
            End If

            j += 1
        End While

        Return codecInfo
    End Function
#End Region

End Class
