Imports System.Drawing.Imaging

Public Class ImageTests
    ''' <summary>
    ''' The picture is red on its left half and blue on the rest. The blue strip starts at w \ 2 and
    ''' spans w - w \ 2, so odd widths are covered too and tests can check by pixel colour that
    ''' content survived.
    ''' </summary>
    Private Shared Function Picture(w As Integer, h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Red)
            g.FillRectangle(Brushes.Blue, w \ 2, 0, w - w \ 2, h)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' A GUID in N form makes each name unique; an empty extension gives a bare name, used below as
    ''' a directory that does not exist.
    ''' </summary>
    Private Shared Function TempFile(sExt As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & sExt)
    End Function

    <Fact>
    Public Sub LoadersSizeTheBoxToTheImage()
        Using pic As New PictureBox
            ' 800 x 400 into a 200 x 200 limit scales by 200 / 800, so the box becomes 200 x 100
            ' with the aspect kept.
            LoadImageIntoPicBox(Picture(800, 400), pic, New Size(200, 200))
            Assert.Equal(New Size(200, 100), pic.Size)
            LoadBaImageIntoPicBox(ImageToByteArray(Picture(400, 800)), pic, New Size(200, 200))
            Assert.Equal(New Size(100, 200), pic.Size)
            LoadScaledImageIntoPicBox(pic, Picture(800, 400), New Size(300, 300))
            Assert.Equal(New Size(300, 150), pic.Size)

            pic.Size = New Size(50, 50)
            ' Here the box keeps the width of 50 set above while its height follows the picture:
            ' 800 x 400 scaled to a width of 200 is 100 high.
            LoadImageIntoPicBoxWithoutStretch(Picture(800, 400), pic, New Size(200, 200))
            Assert.Equal(New Size(50, 100), pic.Size)
            ' With the extra flag the image itself is scaled to 100 x 200 (400 x 800 into 200)
            ' while the box ends at 100 x 100.
            LoadImageIntoPicBoxWithoutStretch(Picture(400, 800), pic, New Size(200, 200), True)
            Assert.Equal(New Size(100, 100), pic.Size)
            Assert.Equal(New Size(100, 200), pic.Image.Size)

            ' 400 x 200 fits the 100 x 100 rectangle as 100 x 50 and is centred vertically: 10 +
            ' (100 - 50) / 2 = 35.
            setImageIntoPicRect(Picture(400, 200), pic, New Rectangle(10, 10, 100, 100))
            Assert.Equal(New Rectangle(10, 35, 100, 50), pic.Bounds)
            ' Without a rectangle, the box's own size at the origin, 100 x 50, is the area. 100 x
            ' 400 scales by 50 / 400 to 12 x 50, centred at (100 - 12) / 2 = 44.
            setImageIntoPicRect(Picture(100, 400), pic)
            Assert.Equal(New Rectangle(44, 0, 12, 50), pic.Bounds)

            Dim sFile As String = TempFile(".png")
            Picture(300, 100).Save(sFile, ImageFormat.Png)
            Assert.True(LoadImageFromFile(sFile, pic, New Rectangle(0, 0, 90, 90)))
            Assert.Equal(New Size(90, 30), pic.Size)
            File.Delete(sFile)
            Assert.False(LoadImageFromFile(sFile, pic, New Rectangle(0, 0, 90, 90)))
            Assert.False(LoadImageFromFile("", pic, New Rectangle(0, 0, 90, 90)))

            ClearPictureBox(pic)
            Assert.Null(pic.Image)
        End Using
    End Sub

    <Fact>
    Public Sub SquareImagesAndBadDataKeepTheDefaultSize()
        Using pic As New PictureBox
            ' A square picture leaves the box at the given default size rather than shrinking it
            ' to a 160 x 160 square.
            LoadImageIntoPicBox(Picture(50, 50), pic, New Size(200, 160))
            Assert.Equal(New Size(200, 160), pic.Size)
            For Each bad As Object In {New Byte() {1}, New Byte() {1, 2, 3}, DBNull.Value, Nothing}
                ' The box is shrunk first so that the reset to the default size after each failed
                ' load is visible.
                pic.Size = New Size(5, 5)
                LoadBaImageIntoPicBox(bad, pic, New Size(200, 160))
                Assert.Null(pic.Image)
                Assert.Equal(New Size(200, 160), pic.Size)
            Next
            LoadImageIntoPicBox(Nothing, pic, New Size(120, 80))
            Assert.Equal(New Size(120, 80), pic.Size)
            Dim img As Image = Picture(10, 10)
            ' The variable itself becomes Nothing, so ClearImage must take it ByRef.
            ClearImage(img)
            Assert.Null(img)
        End Using
    End Sub

    <Fact>
    Public Sub ImagesRoundTripThroughEachForm()
        Dim bmp As Bitmap = Picture(64, 32)
        Assert.Equal(New Size(64, 32), ByteArray2Image(ImageToByteArray(bmp)).Size)
        Assert.Equal(ImageFormat.Bmp.Guid, ByteArrayToImage(ImageToByteArray(bmp)).RawFormat.Guid)
        Assert.Equal(ImageFormat.Jpeg.Guid, ConvertByteArrayToImage(ConvertImageToJpegByteArray(bmp)).RawFormat.Guid)
        Assert.Equal(ImageFormat.Png.Guid, ConvertByteArrayToImage(ConvertImageToPNGByteArray(bmp)).RawFormat.Guid)
        Assert.Equal(ImageFormat.Gif.Guid, ConvertByteArrayToImage(ConvertGifToByteArray(bmp)).RawFormat.Guid)
        Assert.True(IsValidImage(ConvertImageToByteArray(bmp)))

        Dim sErr As String = ""
        Dim back As Image = Base64ToImage(ImageToBase64String(bmp, ImageFormat.Png), sErr)
        Assert.Equal(New Size(64, 32), back.Size)
        ' (50, 10) lies in the blue half and PNG is lossless, so an exact colour match is
        ' expected.
        Assert.Equal(Color.Blue.ToArgb(), CType(back, Bitmap).GetPixel(50, 10).ToArgb())

        Dim sFile As String = TempFile(".jpg")
        ' The file starts as 100000 zero bytes, so the length check shows it was replaced rather
        ' than written over in part.
        File.WriteAllBytes(sFile, New Byte(99999) {})
        Assert.True(ConvertImageToFile(bmp, sFile))
        Assert.Equal(ConvertImageToJpegByteArray(bmp).Length, New FileInfo(sFile).Length)
        Using fromFile As Image = Image.FromFile(sFile)
            Assert.Equal(ImageFormat.Jpeg.Guid, fromFile.RawFormat.Guid)
        End Using
        File.Delete(sFile)
        ' The parent directory does not exist, so the write fails and returns False.
        Assert.False(ConvertImageToFile(bmp, Path.Combine(TempFile(""), "missing.jpg")))
        Dim sTemp As String = ""
        Assert.True(ConvertImageToTempFile(bmp, sTemp))
        Assert.Equal(ConvertImageToByteArray(bmp), File.ReadAllBytes(sTemp))
        File.Delete(sTemp)
    End Sub

    <Fact>
    Public Sub BadBytesAndBase64GiveNothingWithTheReason()
        Assert.False(IsValidImage(New Byte() {1, 2, 3}))
        Assert.False(IsValidImage(Nothing))
        Assert.Null(ConvertByteArrayToImage(New Byte() {&H42}))
        Assert.Null(ConvertByteArrayToImage(Nothing))
        Dim sErr As String = ""
        Assert.Null(Base64ToImage("abc", sErr))
        Assert.StartsWith("Failed to convert base 64 string to image: ", sErr)
    End Sub

    <Fact>
    Public Sub ThumbnailsAndResizesHaveTheSizesAsked()
        Dim data() As Byte = ConvertImageToByteArray(Picture(800, 400))
        Using square As Image = ConvertByteArrayToImage(ConvertPictureToThumbnail(data, 200, 50, True))
            Assert.Equal(New Size(200, 200), square.Size)
            ' White margins above and below the 200 x 100 picture.
            Assert.True(CType(square, Bitmap).GetPixel(100, 10).GetBrightness() > 0.9)
        End Using
        Using plain As Image = ConvertByteArrayToImage(ConvertPictureToThumbnail(data, 200, 50, False))
            Assert.Equal(New Size(200, 100), plain.Size)
        End Using
        ' A tall picture also gets the square 200 x 200 canvas.
        Using tall As Image = ConvertByteArrayToImage(ConvertPictureToThumbnail(ConvertImageToByteArray(Picture(100, 400)), 200, 50, True))
            Assert.Equal(New Size(200, 200), tall.Size)
        End Using
        ' ResizeImage keeps the aspect ratio unless told not to, giving 200 x 100; FitImage
        ' returns exactly the size asked.
        Assert.Equal(New Size(200, 100), ResizeImage(Picture(800, 400), New Size(200, 200)).Size)
        Assert.Equal(New Size(200, 200), ResizeImage(Picture(800, 400), New Size(200, 200), False).Size)
        Assert.Equal(New Size(50, 60), FitImage(Picture(800, 400), 50, 60).Size)
    End Sub

    <Fact>
    Public Sub EightBitCopyHoldsThePicture()
        Dim sFile As String = TempFile(".png")
        Picture(40, 20).Save(sFile, ImageFormat.Png)
        Using org As New Bitmap(sFile), indexed As Bitmap = ConvertTo8bpp(org)
            Assert.Equal(PixelFormat.Format8bppIndexed, indexed.PixelFormat)
            Assert.Equal(New Size(40, 20), indexed.Size)
            ' Pure red and blue must survive the cut to a 256-colour palette exactly.
            Assert.Equal(Color.Red.ToArgb(), indexed.GetPixel(5, 5).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), indexed.GetPixel(35, 15).ToArgb())
        End Using
        File.Delete(sFile)
        ' A bitmap made in code reports no resolution under Mono.
        Assert.Equal(Color.Red.ToArgb(), ConvertTo8bpp(Picture(40, 20)).GetPixel(5, 5).ToArgb())
    End Sub
End Class
