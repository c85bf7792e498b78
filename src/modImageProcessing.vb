' Helpers that move images between files, byte arrays, Base64 text and WinForms PictureBox
' controls, and that resize, thumbnail and palette-reduce them. Decoding wraps the bytes in a
' MemoryStream and builds a GDI+ Image or Bitmap. Encoding saves into a MemoryStream as JPEG, PNG,
' GIF or BMP and returns the bytes. The PictureBox loaders dispose the box's previous Image before
' assigning the new one, so the image passed in belongs to the box afterwards. Several loaders
' size the box from the image's aspect ratio against a default size, and fall back to that size
' with no image when any step throws.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Public Module modImageProcessing

    Public Const MAXPIC_SIZE As Integer = 1024 ' biggest dimension-legth for the big image
    Public Const MAXPIC_QUALITY As Integer = 85 ' quality of big JPEG image (0-100)
    ''' <summary>
    ''' The thumbnail pair is what LoadImageIntoPicBoxWithoutStretch passes to
    ''' ConvertPictureToThumbnail when it is asked to shrink the image first.
    ''' </summary>
    Public Const THUMBNAIL_SIZE As Integer = 200
    Public Const THUMBNAIL_QUALITY As Integer = 50
    Public Const TINY_SIZE As Integer = 50
    Public Const TINY_QUALITY As Integer = 80

    ''' <summary>
    ''' Returns True only when the file holds at least one byte and decodes into a Bitmap. An empty
    ''' path or an empty file returns False and leaves pic untouched, and any read or decode
    ''' exception is swallowed and also gives False.
    ''' </summary>
    Public Function LoadImageFromFile(ByVal sFilePath As String, ByVal pic As PictureBox, ByVal rec As Rectangle) As Boolean
        Dim bytesImage() As Byte = Nothing ' init
        LoadImageFromFile = False

        Try
            If sFilePath <> "" Then
                bytesImage = File.ReadAllBytes(sFilePath)
                If bytesImage.Length <> 0 Then
                    Dim tmpMS As IO.MemoryStream = New IO.MemoryStream(bytesImage)
                    ' An empty rec makes setImageIntoPicRect fit the image into pic's own current
                    ' size, anchored at (0,0).
                    setImageIntoPicRect(New System.Drawing.Bitmap(tmpMS), pic, rec)
                    LoadImageFromFile = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Used as a yes/no probe: the decoded image is disposed at once. Null or undecodable bytes
    ''' make the constructor or FromStream throw, which turns into False.
    ''' </summary>
    Public Function IsValidImage(bytes As Byte()) As Boolean
        Try

            Using ms As New IO.MemoryStream(bytes)
                Image.FromStream(ms).Dispose()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ByRef plus the Nothing assignment leaves the box empty after its image is released, and a
    ''' Nothing box or empty box is a no-op.
    ''' </summary>
    Public Sub ClearPictureBox(ByRef picBox As PictureBox)
        If picBox IsNot Nothing Then
            If picBox.Image IsNot Nothing Then
                picBox.Image.Dispose()
                picBox.Image = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets the caller's own variable be set to Nothing after disposal, so it cannot be used
    ''' again by mistake.
    ''' </summary>
    Public Sub ClearImage(ByRef img As Image)
        If img IsNot Nothing Then
            img.Dispose()
            img = Nothing
        End If
    End Sub

    Public Function ByteArray2Image(ByVal ByteArr As Byte()) As Bitmap
        Return ByteArrayToImage(ByteArr)
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the bytes are null or not an image. The
    ''' MemoryStream is left open because a Bitmap built from a stream needs that stream for as long
    ''' as the Bitmap lives.
    ''' </summary>
    Public Function ByteArrayToImage(ByVal ByteArr As Byte()) As Bitmap
        'Create new image from binary data
        ByteArrayToImage = Nothing
        Try
            Dim oMS As New IO.MemoryStream(ByteArr)
            ByteArrayToImage = New Bitmap(oMS)
        Catch ex As Exception
            ByteArrayToImage = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an 8bpp indexed copy by mapping each source pixel to the closest entry of the new
    ''' bitmap's default palette, using squared RGB distance and ignoring alpha. Ties keep the lower
    ''' index because only a strictly smaller distance replaces the best. Example: source
    ''' (200,10,10) against entry (255,0,0) gives 55²+10²+10² = 3225.
    ''' </summary>
    Public Function ConvertTo8bpp(ByVal org As Bitmap) As Bitmap
        Dim ret As Bitmap = New Bitmap(org.Width, org.Height, System.Drawing.Imaging.PixelFormat.Format8bppIndexed)
        ' The resolution is copied only when both values are positive, because SetResolution is
        ' given the source DPI as is.
        If org.HorizontalResolution > 0 AndAlso org.VerticalResolution > 0 Then ret.SetResolution(org.HorizontalResolution, org.VerticalResolution)

        ' Each pixel takes the index of the nearest colour of the new bitmap's palette.
        Dim palette() As Color = ret.Palette.Entries
        ' The cache from full ARGB value to palette index means each distinct colour is searched
        ' once. Colours that differ only in alpha get separate entries even though they map the
        ' same way.
        Dim nearest As New Dictionary(Of Integer, Byte)
        Dim data As BitmapData = ret.LockBits(New Rectangle(0, 0, ret.Width, ret.Height), ImageLockMode.WriteOnly, ret.PixelFormat)
        ' One scan-line buffer of Stride bytes is reused for every row and copied whole into the
        ' locked bits. Indexed pixels cannot be written with SetPixel, which is why the bits are
        ' locked.
        Dim row(data.Stride - 1) As Byte
        For y As Integer = 0 To ret.Height - 1
            For x As Integer = 0 To ret.Width - 1
                Dim c As Color = org.GetPixel(x, y)
                Dim iArgb As Integer = c.ToArgb
                ' On a cache hit TryGetValue writes the index straight into row(x) through the
                ' ByRef argument, so the palette search below is skipped.
                If Not nearest.TryGetValue(iArgb, row(x)) Then
                    Dim iBest As Integer = Integer.MaxValue
                    For i As Integer = 0 To palette.Length - 1
                        Dim dR As Integer = CInt(c.R) - palette(i).R
                        Dim dG As Integer = CInt(c.G) - palette(i).G
                        Dim dB As Integer = CInt(c.B) - palette(i).B
                        Dim iDistance As Integer = dR * dR + dG * dG + dB * dB
                        If iDistance < iBest Then
                            iBest = iDistance
                            row(x) = i
                        End If
                    Next
                    nearest.Add(iArgb, row(x))
                End If
            Next
            ' Each row starts at Scan0 plus y times Stride, because Stride can be wider than
            ' Width.
            System.Runtime.InteropServices.Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, data.Stride)
        Next
        ret.UnlockBits(data)
        Return ret
    End Function

    ''' <summary>
    ''' Always encodes as BMP. ToArray still returns the contents after the stream has been closed.
    ''' </summary>
    Public Function ImageToByteArray(ByVal img As System.Drawing.Image) As Byte()
        Dim byteArray() As Byte
        Dim stream As MemoryStream = New MemoryStream
        img.Save(stream, System.Drawing.Imaging.ImageFormat.Bmp)
        stream.Close()
        byteArray = stream.ToArray()
        stream.Dispose()
        Return byteArray
    End Function

    ' Find R,G,B values from the long
    Public Sub FindRGB(ByVal lCol As Long, ByRef R As Integer, _
            ByRef G As Integer, ByRef B As Integer)
        ' The lowest byte is red, the next is green and the third is blue, the layout the VB RGB
        ' function produces. Example: &H00FF8040 gives R=&H40, G=&H80, B=&HFF.
        R = lCol And &HFF&
        G = (lCol And &HFF00&) \ &H100
        B = (lCol And &HFF0000) \ &H10000
    End Sub

    Public Sub FindRGB(ByVal Col As System.Drawing.Color, ByRef R As Integer, _
            ByRef G As Integer, ByRef B As Integer)
        ' Packs the colour with RGB and unpacks it again, so alpha is dropped and the channels
        ' come back unchanged.
        FindRGB(RGB(Col.R, Col.G, Col.B), R, G, B)
    End Sub

    ''' <summary>
    ''' Always returns an opaque colour: alpha is discarded on the round trip through FindRGB, and
    ''' FromArgb with three values sets it to 255.
    ''' </summary>
    Public Function makeColorRGB(ByVal oldColor As Color) As Color
        'convert argb color format to rgb (alpha=255)
        Dim R, G, B As Integer
        FindRGB(oldColor, R, G, B)
        Return Color.FromArgb(R, G, B)
    End Function

    Public Function makeColorRGB(ByVal lColor As Long) As Color
        'convert argb color format to rgb (alpha=255)
        Dim R, G, B As Integer
        FindRGB(lColor, R, G, B)
        Return Color.FromArgb(R, G, B)
    End Function

    ''' <summary>
    ''' objImg is expected to be a byte array or DBNull, as read from a database column. A null,
    ''' DBNull or undecodable value leaves the box empty at DefaultPicBoxSize. The longer side of
    ''' the image takes the full default length, and the other side is shrunk by the ratio. Example:
    ''' an 800x400 image with a default of 200x150 gives ratio 2, so the box becomes 200 wide and 75
    ''' high.
    ''' </summary>
    Public Sub LoadBaImageIntoPicBox(ByVal objImg As Object, ByRef picbox As PictureBox, ByVal DefaultPicBoxSize As Size, Optional ByVal bKeepAspectRatio As Boolean = True)
        ' load binary image into picturebox and resize keeping the ratio
        Dim bImgLoaded As Boolean = False

        ' try to convert bytearray to image and load into picturebox
        If (objImg IsNot DBNull.Value) AndAlso (objImg IsNot Nothing) Then
            Try
                ' When the bytes do not decode, bmImage is Nothing and reading its Width below
                ' throws into the Catch, so the fallback at the end runs.
                Dim bmImage As System.Drawing.Image = modImageProcessing.ConvertByteArrayToImage(objImg)
                modImageProcessing.LoadImageIntoPicBox(picbox, bmImage)
                If bKeepAspectRatio Then
                    Dim picImgWidth As Integer = bmImage.Width
                    Dim picImgHeight As Integer = bmImage.Height
                    Dim aspectRatio As Double = 0

                    ' A square image takes the portrait branch with ratio 1 and gets the full
                    ' default size.
                    If picImgWidth > picImgHeight Then 'landscape-oriented image
                        aspectRatio = picImgWidth / picImgHeight
                        picbox.Height = DefaultPicBoxSize.Height / aspectRatio
                        picbox.Width = DefaultPicBoxSize.Width
                    Else 'portrait-oriented image
                        aspectRatio = picImgHeight / picImgWidth
                        picbox.Width = DefaultPicBoxSize.Width / aspectRatio
                        picbox.Height = DefaultPicBoxSize.Height
                    End If
                End If
                bImgLoaded = True
            Catch ex As Exception
            End Try
        End If
        If Not bImgLoaded Then
            picbox.Image = Nothing
            picbox.Size = DefaultPicBoxSize
        End If
    End Sub


    ''' <summary>
    ''' Same sizing as LoadBaImageIntoPicBox but starts from an Image. Example: a 300x600 image with
    ''' a default of 200x200 gives ratio 2, so the box becomes 100 wide and 200 high.
    ''' </summary>
    Public Sub LoadImageIntoPicBox(ByVal img As System.Drawing.Image, ByRef picbox As PictureBox, ByVal DefaultPicBoxSize As Size, Optional ByVal bKeepAspectRatio As Boolean = True)
        ' load the image into the picturebox and resize keeping the ratio
        Dim bImgLoaded As Boolean = False

        If img IsNot Nothing Then
            Try
                modImageProcessing.LoadImageIntoPicBox(picbox, img)
                If bKeepAspectRatio Then
                    Dim picImgWidth As Integer = img.Width
                    Dim picImgHeight As Integer = img.Height
                    Dim aspectRatio As Double = 0

                    If picImgWidth > picImgHeight Then 'landscape-oriented image
                        aspectRatio = picImgWidth / picImgHeight
                        picbox.Height = DefaultPicBoxSize.Height / aspectRatio
                        picbox.Width = DefaultPicBoxSize.Width
                    Else 'portrait-oriented image
                        aspectRatio = picImgHeight / picImgWidth
                        picbox.Width = DefaultPicBoxSize.Width / aspectRatio
                        picbox.Height = DefaultPicBoxSize.Height
                    End If
                End If
                bImgLoaded = True
            Catch ex As Exception
            End Try
        End If
        If Not bImgLoaded Then
            picbox.Image = Nothing
            picbox.Size = DefaultPicBoxSize
        End If
    End Sub

    ''' <summary>
    ''' Finds the installed GDI+ encoder whose FormatID matches the format's Guid, or returns
    ''' Nothing when no encoder matches.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal format As ImageFormat) As ImageCodecInfo
        Dim codecs() As ImageCodecInfo
        Dim intIndx As Integer
        codecs = ImageCodecInfo.GetImageEncoders
        For intIndx = 0 To codecs.Length - 1
            If codecs(intIndx).FormatID = format.Guid Then
                Return codecs(intIndx)
            End If
        Next intIndx
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes the bytes, scales the image so its longer side relative to iSize becomes iSize, and
    ''' returns it as JPEG bytes. The codec and quality parameters are built only when encParams is
    ''' Nothing, and both go back through ByRef so the caller can reuse them on later calls. A
    ''' caller that passes its own encParams must therefore also pass myImageCodecInfo.
    ''' </summary>
    Public Function ConvertPictureToThumbnail(ByVal bImageData() As Byte, ByVal iSize As Integer, ByVal iQuality As Integer, ByVal bMakeSquare As Boolean, Optional ByRef encParams As EncoderParameters = Nothing, Optional ByRef myImageCodecInfo As ImageCodecInfo = Nothing) As Byte()
        ' resize the image to specified size.
        ' If bMakeSquare = True, then the image will be resized to size x size square shape. White margins will be added to make the image fit into the square

        If encParams Is Nothing Then
            myImageCodecInfo = GetEncoderInfo(ImageFormat.Jpeg)
            ' Create an Encoder object based on the GUID
            ' for the Quality parameter category.
            Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
            encParams = New EncoderParameters(1)
            ' Save the bitmap as a JPEG file with quality level 
            Dim myEncoderParameter As New EncoderParameter(myEncoder, iQuality)
            encParams.Param(0) = myEncoderParameter
        End If

        ' Create a Bitmap object based from a byte array
        Dim oMS As New IO.MemoryStream(bImageData)
        ' Bad or null bytes throw here, and nothing in this function catches them.
        Dim myBitmap As Bitmap = New Bitmap(oMS)

        Dim newSize As New Size
        Dim squareOffset As New Point 'for square pics

        Dim rat As Double = myBitmap.Width / iSize
        Dim rat2 As Double = myBitmap.Height / iSize
        ' Whichever side is longer relative to iSize decides the scale. Example: 800x400 with
        ' iSize 200 gives rat 4 and rat2 2, so newSize is 200x100 and squareOffset.Y is 50, centring
        ' it in a 200x200 square. Images smaller than iSize are scaled up.
        If rat > rat2 Then
            'width longer, width will become iSize pix
            newSize.Height = myBitmap.Height / rat
            newSize.Width = myBitmap.Width / rat
            squareOffset.Y = ((iSize - newSize.Height) / 2)
        Else
            'height longer, height will become iSize pix
            newSize.Height = myBitmap.Height / rat2
            newSize.Width = myBitmap.Width / rat2
            squareOffset.X = ((iSize - newSize.Width) / 2)
        End If

        Dim finalPic As Bitmap = Nothing
        If bMakeSquare Then

            ' Square mode paints a white iSize x iSize canvas and draws the scaled image at
            ' squareOffset, which centres it along the shorter axis.
            finalPic = New Bitmap(iSize, iSize)
            Using bmp As Bitmap = New Bitmap(myBitmap, newSize)
                Using w As Graphics = Graphics.FromImage(finalPic)
                    w.FillRectangle(Brushes.White, New Rectangle(0, 0, iSize, iSize))
                    w.DrawImage(bmp, squareOffset)
                End Using
            End Using
        Else
            'no square, no white margin needed
            finalPic = New Bitmap(myBitmap, newSize)
        End If

        If Not myBitmap Is Nothing Then
            myBitmap.Dispose()
            myBitmap = Nothing
        End If

        Dim baImage() As Byte = Nothing
        Using ms As System.IO.MemoryStream = New IO.MemoryStream()
            ' Saving with myImageCodecInfo and encParams applies the JPEG quality, whatever format
            ' the input bytes were in.
            finalPic.Save(ms, myImageCodecInfo, encParams)
            baImage = ms.ToArray()
        End Using

        If Not finalPic Is Nothing Then
            finalPic.Dispose()
            finalPic = Nothing
        End If
        Return baImage
    End Function

    ''' <summary>
    ''' Unlike the other loaders, this changes only one side of the box: the height for landscape
    ''' images and the width for portrait or square ones, leaving the other side as it was. With
    ''' bResizeImage it first re-encodes the image as JPEG, makes a 200-pixel non-square thumbnail
    ''' at quality 50, and disposes the caller's img, so the caller must not use that object
    ''' afterwards.
    ''' </summary>
    Public Sub LoadImageIntoPicBoxWithoutStretch(ByVal img As System.Drawing.Image, ByRef picbox As PictureBox, ByVal DefaultPicBoxSize As Size, Optional ByVal bResizeImage As Boolean = False)
        ' load the image into the picturebox and resize keeping the ratio
        Dim bImgLoaded As Boolean = False

        Try
            If bResizeImage Then
                Dim bImageData() As Byte = ConvertImageToByteArray(img)
                Dim bImageThumbnail() As Byte = ConvertPictureToThumbnail(bImageData, modImageProcessing.THUMBNAIL_SIZE, modImageProcessing.THUMBNAIL_QUALITY, False)
                img.Dispose()
                img = modImageProcessing.ConvertByteArrayToImage(bImageThumbnail)
            End If

            modImageProcessing.LoadImageIntoPicBox(picbox, img)
            Dim picImgWidth As Integer = img.Width
            Dim picImgHeight As Integer = img.Height
            Dim aspectRatio As Double = 0

            If picImgWidth > picImgHeight Then 'landscape-oriented image
                aspectRatio = picImgWidth / picImgHeight
                picbox.Height = DefaultPicBoxSize.Height / aspectRatio
            Else 'portrait-oriented image
                aspectRatio = picImgHeight / picImgWidth
                picbox.Width = DefaultPicBoxSize.Width / aspectRatio
            End If
            bImgLoaded = True
        Catch ex As Exception
        End Try
        ' Any failure, including a Nothing img, clears the box and restores both default
        ' dimensions.
        If Not bImgLoaded Then
            picbox.Image = Nothing
            picbox.Width = DefaultPicBoxSize.Width
            picbox.Height = DefaultPicBoxSize.Height
        End If
    End Sub

    ''' <summary>
    ''' The old image is disposed before the new one is assigned. Passing the image the box already
    ''' shows would dispose that same image.
    ''' </summary>
    Public Sub LoadImageIntoPicBox(ByRef picBox As PictureBox, ByVal img As System.Drawing.Image)
        'load image into picControl
        If picBox.Image IsNot Nothing Then
            picBox.Image.Dispose()
        End If
        picBox.Image = img
    End Sub


    ''' <summary>
    ''' Sizes the box like LoadImageIntoPicBox but with no error handling: a Nothing img throws
    ''' after the old image has already been disposed and replaced.
    ''' </summary>
    Public Sub LoadScaledImageIntoPicBox(ByRef picBox As PictureBox, ByVal img As System.Drawing.Image, ByVal MaxPicBoxSize As Size)
        'load image into picControl and scale the picControl accordingly
        If picBox.Image IsNot Nothing Then
            picBox.Image.Dispose()
        End If
        picBox.Image = img

        Dim picImgWidth As Integer = img.Width
        Dim picImgHeight As Integer = img.Height
        Dim aspectRatio As Double = 0

        If picImgWidth > picImgHeight Then
            'landscape-oriented image
            aspectRatio = picImgWidth / picImgHeight
            picBox.Height = MaxPicBoxSize.Height / aspectRatio
            picBox.Width = MaxPicBoxSize.Width
        Else
            'portrait-oriented image
            aspectRatio = picImgHeight / picImgWidth
            picBox.Width = MaxPicBoxSize.Width / aspectRatio
            picBox.Height = MaxPicBoxSize.Height
        End If
    End Sub

    Public Function ConvertImageToJpegByteArray(ByVal img As Bitmap) As Byte()
        Return ConvertImageToByteArray(img)
    End Function

    ''' <summary>
    ''' Uses the JPEG encoder with its default quality, because no encoder parameters are passed,
    ''' and returns Nothing if saving throws.
    ''' </summary>
    Public Function ConvertImageToByteArray(ByVal img As Bitmap) As Byte()
        Dim bImage() As Byte = Nothing
        Try
            Using ms As New System.IO.MemoryStream
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                bImage = ms.ToArray()
            End Using
            Return bImage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function ConvertImageToPNGByteArray(ByVal img As Bitmap) As Byte()
        Dim bImage() As Byte = Nothing
        Try
            Using ms As New System.IO.MemoryStream
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                bImage = ms.ToArray()
            End Using
            Return bImage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encoding as GIF reduces the image to GIF's indexed palette.
    ''' </summary>
    Public Function ConvertGifToByteArray(ByVal img As Bitmap) As Byte()
        Dim bImage() As Byte = Nothing
        Try
            Using ms As New System.IO.MemoryStream
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Gif)
                bImage = ms.ToArray()
            End Using
            Return bImage
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Always writes JPEG bytes whatever extension sFile has, and deletes any existing file first
    ''' so no old bytes remain past the new end.
    ''' </summary>
    Public Function ConvertImageToFile(ByVal img As Bitmap, ByVal sFile As String) As Boolean
        Dim bImage() As Byte = Nothing
        Try
            Using ms As New System.IO.MemoryStream
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                bImage = ms.ToArray()
                Return ByteArrayToFile(sFile, bImage, True)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the raw bytes with the legacy VB file functions. With lBytes above zero only the
    ''' first lBytes bytes are written. Errors jump to Error_Handler, which returns through the exit
    ''' block with the result still False.
    ''' </summary>
    Private Function ByteArrayToFile(ByVal strFilename As String, _
         ByVal ByteArray() As Byte, _
         Optional ByVal EraseOriginal As Boolean = False, _
         Optional ByVal lBytes As Long = 0) As Boolean
        ByteArrayToFile = False ' By assuming error
        If EraseOriginal = True Then
            ' Kill fails when the file does not exist, and Resume Next ignores that case.
            On Error Resume Next
            Kill(strFilename)
            On Error GoTo 0
        End If
        On Error GoTo Error_Handler
        Dim intFreeFile As Integer = FreeFile()

        FileOpen(intFreeFile, strFilename, OpenMode.Binary, OpenAccess.Write)
        If lBytes <= 0 Then
            FilePut(intFreeFile, ByteArray)
        Else
            ' This writes just lBytes of ByteArray to our new 
            ' file
            Dim lBA(lBytes - 1) As Byte
            Buffer.BlockCopy(ByteArray, 0, lBA, 0, lBytes)
            FilePut(intFreeFile, lBA)
        End If
        ByteArrayToFile = True ' Assuming the code reached this far
        ' there was no error.
Error_Handler_Exit:
        ' Resume Next here keeps a failing FileClose from raising during the exit path.
        On Error Resume Next
        FileClose(intFreeFile)
        Exit Function
Error_Handler:
        GoTo Error_Handler_Exit
    End Function

    Public Function ConvertImageToTempFile(ByVal img As Bitmap, ByRef sFile As String) As Boolean
        Dim bImage() As Byte = Nothing
        Try
            Using ms As New System.IO.MemoryStream
                img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                bImage = ms.ToArray()
                ' GetTempFileName creates an empty file, and ByteArrayToFile then deletes and
                ' rewrites it. On failure sFile is reset to an empty string.
                sFile = Path.GetTempFileName
                If Not ByteArrayToFile(sFile, bImage, True) Then Throw New IOException("Could not write " & sFile)
            End Using
            Return True
        Catch ex As Exception
            sFile = ""
            Return False
        End Try

    End Function

    ''' <summary>
    ''' GetUpperBound(0) &gt; 0 requires at least two bytes, so an empty or one-byte array gives
    ''' Nothing, and a null array throws into the Catch, which also gives Nothing. The stream stays
    ''' open because Image.FromStream needs it for the image's lifetime.
    ''' </summary>
    Public Function ConvertByteArrayToImage(ByVal baImg As Byte()) As System.Drawing.Image
        Dim iImg As System.Drawing.Image
        Try
            If baImg.GetUpperBound(0) > 0 Then
                Dim oMS As New System.IO.MemoryStream(baImg)
                iImg = System.Drawing.Image.FromStream(oMS)
            Else
                iImg = Nothing
            End If
            Return iImg
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Resizes and positions pic to the largest box with the image's aspect ratio that fits rect,
    ''' centred along the slack axis, then stretches the image into it. Example: an 800x400 image
    ''' and rect 400x400 at (10,10) give ratios 2 and 1, so pic becomes 400x200 at Left 10, Top 110.
    ''' Smaller images are scaled up.
    ''' </summary>
    Public Sub setImageIntoPicRect(ByVal img As Image, ByRef pic As PictureBox, Optional ByVal rect As Rectangle = Nothing)
        ' The default rectangle is all zeros, and in that case pic's own size at the origin is
        ' used.
        If rect = New Rectangle Then
            rect = New Rectangle(New Point(0, 0), pic.Size)
        End If
        Dim imgRatio As Double = CDbl(img.Width) / CDbl(rect.Width)
        Dim imgRatio2 As Double = CDbl(img.Height) / CDbl(rect.Height)
        If imgRatio > imgRatio2 Then
            pic.Height = img.Height / imgRatio
            pic.Width = img.Width / imgRatio
            pic.Left = rect.Left
            pic.Top = rect.Top + (rect.Height - pic.Height) / 2
        Else
            pic.Height = img.Height / imgRatio2
            pic.Width = img.Width / imgRatio2
            pic.Top = rect.Top
            pic.Left = rect.Left + (rect.Width - pic.Width) / 2
        End If
        pic.SizeMode = PictureBoxSizeMode.StretchImage
        If pic.Image IsNot Nothing Then pic.Image.Dispose()
        pic.Image = img
    End Sub

    ''' <summary>
    ''' Stretches the whole source to exactly iW x iH without keeping the aspect ratio. The
    ''' destination rectangle is one pixel larger than the bitmap in each direction, so drawing
    ''' extends past the right and bottom edges.
    ''' </summary>
    Public Function FitImage(ByVal bmSource As System.Drawing.Bitmap, ByVal iW As Integer, ByVal iH As Integer) As System.Drawing.Image
        Dim bmDest As Bitmap = New Bitmap(iW, iH)
        Dim gDest As Graphics = Graphics.FromImage(bmDest)

        gDest.DrawImage(bmSource, 0, 0, bmDest.Width + 1, bmDest.Height + 1)
        ' Draw the result onto the output bitmap.
        gDest.Dispose()
        Return bmDest
    End Function

    ''' <summary>
    ''' Makes pic a child of pnl and sizes it to fitPercentage of whichever panel side limits the
    ''' sizeBase ratio, then centres it. Example: panel 400x300 (ratio 1.33) and sizeBase 800x400
    ''' (ratio 2) give 0.67 &lt; 1, so the width is 0.9 × 400 = 360, the height 180, X 20 and Y 60.
    ''' </summary>
    Public Sub fitPicToPanel(ByVal pnl As Panel, ByVal pic As PictureBox, ByVal sizeBase As Size, Optional ByVal fitPercentage As Integer = 90)
        ' resize pic to panel, keeping original size scale
        ' percentage
        Dim panelWidth As Integer = pnl.Width
        Dim panelHeight As Integer = pnl.Height
        Dim panelRatio As Double = panelWidth / panelHeight
        Dim picRatio As Double = sizeBase.Width / sizeBase.Height
        Dim newWidth As Integer
        Dim newHeight As Integer
        Dim newY As Integer
        Dim newX As Integer

        If Not pnl.Visible Then
            pnl.Visible = True ' initialize or the background panel widht and height will be 0
        End If

        If Not pic.Visible Then
            pic.Visible = True ' initialize or the background panel widht and height will be 0
        End If

        ' A quotient below 1 means the panel is relatively narrower than the picture, so the width
        ' is the limiting side. VB's / on integers gives a Double, so fitPercentage / 100 does not
        ' truncate to zero.
        If panelRatio / picRatio < 1 Then ' get the new pic dimension and location
            newWidth = fitPercentage / 100 * panelWidth
            newHeight = newWidth / picRatio
        Else
            newHeight = fitPercentage / 100 * panelHeight
            newWidth = newHeight * picRatio
        End If
        newY = (panelHeight - newHeight) / 2
        newX = (panelWidth - newWidth) / 2

        pic.Parent = pnl
        pic.BringToFront()
        pic.Top = newY
        pic.Left = newX
        pic.Height = newHeight
        pic.Width = newWidth
    End Sub


    ''' <summary>
    ''' With preserveAspectRatio the smaller of the two scale factors is used, so the result fits
    ''' inside size without padding. Example: 800x400 into 200x200 gives factors 0.25 and 0.5, so
    ''' the result is 200x100. Without it, the image is stretched to size exactly.
    ''' </summary>
    Public Function ResizeImage(ByVal image As Image, ByVal size As Size, Optional ByVal preserveAspectRatio As Boolean = True) As Image
        Dim newWidth As Integer, newHeight As Integer
        If preserveAspectRatio Then
            Dim oWidth As Integer = image.Width
            Dim oHeight As Integer = image.Height
            Dim percentWidth As Single = CSng(size.Width) / CSng(oWidth)
            Dim percentHeight As Single = CSng(size.Height) / CSng(oHeight)
            Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
            newWidth = CInt((oWidth * percent))
            newHeight = CInt((oHeight * percent))
        Else
            newWidth = size.Width
            newHeight = size.Height
        End If
        Dim newImage As Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        Return newImage
    End Function

    ''' <summary>
    ''' Returns the decoded Image as Object, or Nothing with sErr set on failure. sErr is left as it
    ''' was on success. Image.FromStream keeps the stream open, as the image requires.
    ''' </summary>
    Public Function Base64ToImage(base64string As String, ByRef sErr As String)
        Dim bmpReturn As Image = Nothing
        Try
            Dim byteBuffer As Byte() = Convert.FromBase64String(base64string)
            Dim memoryStream As New MemoryStream(byteBuffer, 0, byteBuffer.Length)
            memoryStream.Write(byteBuffer, 0, byteBuffer.Length)
            bmpReturn = Image.FromStream(memoryStream, True)
        Catch ex As Exception
            sErr = "Failed to convert base 64 string to image: " & ex.Message
        End Try

        Return bmpReturn
    End Function


    ''' <summary>
    ''' Encodes the image in the given format and returns the Base64 text, typed as Object because
    ''' the function declares no return type.
    ''' </summary>
    Public Function ImageToBase64String(pic As Image, format As System.Drawing.Imaging.ImageFormat)
        Using m As MemoryStream = New MemoryStream()
            pic.Save(m, format)
            Dim imageBytes As Byte() = m.ToArray()
            Return System.Convert.ToBase64String(imageBytes)
        End Using
    End Function

End Module
