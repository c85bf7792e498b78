''' <summary>
''' Tests the input box and the crop dialog as a user would drive them. Each show call is modal and
''' blocks until its dialog closes, so the test calls WhenShown first, and the timer it starts runs
''' the callback inside the dialog's own message loop. The callbacks type, click and raise mouse or
''' key events, and they copy what they see into locals that the test checks once the show call has
''' returned. Gradient builds a bitmap whose red and green channels encode each pixel's x and y
''' modulo 256, so a cropped pixel's colour reveals where it came from.
''' </summary>
Public Class DialogTests
    <Fact>
    Public Sub InputBoxReturnsTheTypedTextWithOk()
        Dim rst As DialogResult
        WhenShown(Of frmInputBox)(Sub(f)
                                      Assert.Equal("Name", f.Text)
                                      Assert.Equal("*"c, f.txtInput.PasswordChar)
                                      Assert.Equal(New Size(320, 140), f.Size)
                                      f.txtInput.Text = "secret"
                                      f.btnAccept.PerformClick()
                                  End Sub)
        Assert.Equal("secret", frmInputBox.ShowInputForm("Name", False, "x", "*", rst, 320, 140))
        Assert.Equal(DialogResult.OK, rst)
    End Sub

    <Fact>
    Public Sub ShortTextShowsTheLengthMessageAndKeepsTheBoxOpen()
        Dim rst As DialogResult
        Dim messages As List(Of String) = Nothing
        Dim enterMessages As List(Of String) = Nothing
        WhenShown(Of frmInputBox)(Sub(f)
                                      ' The message box is modal too, so its closer has to be
                                      ' queued before the click that opens it. Otherwise
                                      ' PerformClick would never return.
                                      messages = CloseNextMessageBox()
                                      f.txtInput.Text = "ab"
                                      f.btnAccept.PerformClick()
                                      ' Text shorter than the required length is rejected, and the
                                      ' box stays open.
                                      Assert.True(f.Visible)
                                      enterMessages = CloseNextMessageBox()
                                      Raise(f.txtInput, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                      ' Enter on the same short text shows the length message
                                      ' again and leaves DialogResult at None.
                                      Assert.Equal(DialogResult.None, f.DialogResult)
                                      f.txtInput.Text = "abc"
                                      f.btnAccept.PerformClick()
                                  End Sub)
        ' The required length of 3 is the ninth argument. The other arguments are left at their
        ' defaults.
        Assert.Equal("abc", frmInputBox.ShowInputForm("Name", False, , , rst, , , , 3))
        Assert.Equal(DialogResult.OK, rst)
        Assert.Contains("Error, Length is incorrect, must be 3", messages.Single())
        Assert.Contains("Error, Length is incorrect, must be 3", enterMessages.Single())
    End Sub

    <Fact>
    Public Sub EnterAcceptsOnlyASingleLineBoxAndCancelCancels()
        Dim rst As DialogResult
        WhenShown(Of frmInputBox)(Sub(f)
                                      ' In a box opened with True as the second argument, Enter
                                      ' does not accept the text.
                                      Raise(f.txtInput, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                                      Assert.Equal(DialogResult.None, f.DialogResult)
                                      f.btnCancel.PerformClick()
                                  End Sub)
        ' Cancel still hands back the box's text, here the initial "typed", and reports Cancel
        ' through rst.
        Assert.Equal("typed", frmInputBox.ShowInputForm("Notes", True, "typed", , rst))
        Assert.Equal(DialogResult.Cancel, rst)

        ' A single-line box closes with OK on Enter alone, without a button click.
        WhenShown(Of frmInputBox)(Sub(f) Raise(f.txtInput, "OnKeyDown", New KeyEventArgs(Keys.Enter)))
        frmInputBox.ShowInputForm("Name", False, "one line", , rst)
        Assert.Equal(DialogResult.OK, rst)
    End Sub

    Private Shared Function Gradient(w As Integer, h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h)
        For x As Integer = 0 To w - 1
            For y As Integer = 0 To h - 1
                bmp.SetPixel(x, y, Color.FromArgb(x Mod 256, y Mod 256, 0))
            Next
        Next
        Return bmp
    End Function

    <Fact>
    Public Sub DraggingOnTheOriginalCropsAndAcceptReturnsThePreview()
        Dim menuShown As Boolean
        Dim label As String = ""
        Dim boxSize As Size
        WhenShown(Of frmCropImage)(Sub(f)
                                       menuShown = f.ToolStrip1.Visible
                                       boxSize = f.picOriginal.Size
                                       ' A drag from (20, 10) to (70, 40) gives a width of 70 - 20
                                       ' = 50 and a height of 40 - 10 = 30 in the box's
                                       ' coordinates, as the label asserted below shows.
                                       Raise(f.picOriginal, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 20, 10, 0))
                                       Raise(f.picOriginal, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 70, 40, 0))
                                       Raise(f.picOriginal, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 70, 40, 0))
                                       label = f.lblCropRect.Text
                                       ' A click without a drag makes no new crop.
                                       Raise(f.picOriginal, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 50, 0))
                                       Raise(f.picOriginal, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 100, 50, 0))
                                       f.btnAccept.PerformClick()
                                   End Sub)
        ' GetCroppedImage shows this very form modally, and that is the form WhenShown's callback
        ' finds.
        Using frm As New frmCropImage, img As Bitmap = Gradient(400, 200)
            Dim cropped As Bitmap = frm.GetCroppedImage(img)
            Assert.True(menuShown)
            Assert.Equal("Rectangle in Original = (20, 10, 50, 30)", label)
            ' The result keeps the rectangle's size, 50 by 30, rather than scaling it to the
            ' source image.
            Assert.Equal(New Size(50, 30), cropped.Size)
            ' The box stretches the image, so its pixel (20, 10) is scaled back to the image's.
            Assert.InRange(cropped.GetPixel(0, 0).R, 20 * 400 \ boxSize.Width - 3, 20 * 400 \ boxSize.Width + 3)
            Assert.InRange(cropped.GetPixel(0, 0).G, 10 * 200 \ boxSize.Height - 3, 10 * 200 \ boxSize.Height + 3)
        End Using
    End Sub

    <Fact>
    Public Sub TrackBarEnlargesTheCropAndClosingReturnsNothing()
        Dim previewSize As Size
        ' It starts True, so the assertion below fails if the callback never runs.
        Dim menuShown As Boolean = True
        WhenShown(Of frmCropImage)(Sub(f)
                                       menuShown = f.ToolStrip1.Visible
                                       Raise(f.picOriginal, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                                       Raise(f.picOriginal, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 30, 20, 0))
                                       Raise(f.picOriginal, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 30, 20, 0))
                                       ' A value of 3 triples the 30 by 20 drag into the 90 by 60
                                       ' preview asserted below.
                                       f.resizingTrackBar.Value = 3
                                       previewSize = f.picPreview.Image.Size
                                       f.Close()
                                   End Sub)
        Using frm As New frmCropImage, img As Bitmap = Gradient(400, 200)
            ' With True as the second argument the tool strip is hidden. Closing without Accept
            ' returns Nothing.
            Assert.Null(frm.GetCroppedImage(img, True))
        End Using
        Assert.False(menuShown)
        Assert.Equal(New Size(90, 60), previewSize)
    End Sub

    <Fact>
    Public Sub ToolStripOpensSavesAndClears()
        ' Random names keep parallel or leftover runs from clashing over the same files.
        Dim sIn As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Dim sOut As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Gradient(120, 80).Save(sIn, Imaging.ImageFormat.Jpeg)
        Dim openedSizes As New List(Of Size)
        Dim failMessages As List(Of String) = Nothing
        Dim cleared As Boolean
        WhenShown(Of frmCropImage)(Sub(f)
                                       ' The file dialog is modal, so its answer is queued before
                                       ' the button that opens it.
                                       AnswerFileDialog(sIn)
                                       f.tsbtnOpen.PerformClick()
                                       AnswerFileDialog(sOut)
                                       f.tsbtnSave.PerformClick()
                                       ' Saving leaves the crop on screen.
                                       openedSizes.AddRange({f.picOriginal.Image.Size, f.picPreview.Image.Size})
                                       ' The next save goes into a folder that does not exist, so
                                       ' it fails, and its error box has to be closed by a closer
                                       ' queued beforehand.
                                       failMessages = CloseNextMessageBox()
                                       AnswerFileDialog(Path.Combine(sOut & ".missing", "x.jpg"))
                                       f.tsbtnSave.PerformClick()
                                       f.tsbtnClear.PerformClick()
                                       cleared = f.picOriginal.Image Is Nothing AndAlso f.picPreview.Image Is Nothing
                                       f.Close()
                                   End Sub)
        Try
            Using frm As New frmCropImage
                ' No image is passed in, so the only picture comes from the Open button.
                frm.GetCroppedImage()
            End Using
            ' Straight after opening, the preview is the whole 120 by 80 image.
            Assert.Equal({New Size(120, 80), New Size(120, 80)}, openedSizes)
            Assert.True(cleared)
            Assert.Contains("Error on Saving", failMessages.Single())
            Using saved As Image = Image.FromFile(sOut)
                ' The toolstrip's save writes 225 by 225, whatever the source's own size.
                Assert.Equal(New Size(225, 225), saved.Size)
            End Using
        Finally
            ' This runs even when an assertion fails, so no temporary images are left behind.
            File.Delete(sIn)
            File.Delete(sOut)
        End Try
    End Sub

    <Fact>
    Public Sub SavePhotoWritesAJpegOfWidthBy225()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Try
            Using frm As New frmCropImage
                ' The width comes from the third argument, and the height is 225 whatever the
                ' source's 2:1 shape.
                Assert.True(frm.SavePhoto(Gradient(100, 50), sFile, 300))
            End Using
            Using saved As Image = Image.FromFile(sFile)
                Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, saved.RawFormat.Guid)
                Assert.Equal(New Size(300, 225), saved.Size)
            End Using
        Finally
            File.Delete(sFile)
        End Try
    End Sub
End Class
