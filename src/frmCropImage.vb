' Lets the user drag a rectangle over an image, cuts that region into a preview box and can
' enlarge the cut-out by a whole-number factor from a track bar. MouseDown fixes the anchor point,
' MouseMove draws a temporary rectangle and tracks its size, and MouseUp copies that region into
' cropBitmap, which the track bar handler later scales. GetCroppedImage stores the starting image
' and menu flag, shows the form modally, and on OK returns whatever the preview holds. The toolbar
' can load a file, clear both boxes, or save the preview as a JPEG.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class frmCropImage
    Inherits frmRTLBase

    Dim tempCnt As Boolean
    Dim bm_dest As Bitmap
    Dim bm_source As Bitmap
    Dim i As Int16 = 0

    ''' <summary>
    ''' Anchor of the drag in picOriginal coordinates; cropWidth and cropHeight are the pointer's
    ''' offsets from it and go negative when dragging left or up.
    ''' </summary>
    Dim cropX As Integer
    Dim cropY As Integer
    Dim cropWidth As Integer
    Dim cropHeight As Integer
    Dim oCropX As Integer
    Dim oCropY As Integer
    ''' <summary>
    ''' Last region cut out on mouse-up; the track bar always scales from this bitmap, not from the
    ''' preview, so repeated slider moves do not compound.
    ''' </summary>
    Dim cropBitmap As Bitmap
    Public cropPenColor As Color = Color.Yellow
    Public cropPen As Pen
    Public cropPenSize As Integer = 4
    Public cropDashStyle As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid

    Dim tmppoint As Point

    ''' <summary>
    ''' Set by GetCroppedImage before the dialog is shown and read by the Load handler.
    ''' </summary>
    Private m_imgInitial As Bitmap = Nothing
    Private m_imgFinal As Bitmap = Nothing
    Private m_bHideMenu As Boolean = False

    Private Sub resizingTrackBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles resizingTrackBar.ValueChanged
        Try
            Dim resizingSize As Integer
            resizingSize = resizingTrackBar.Value

            ' The factor applies to cropBitmap each time, so a 50 x 40 crop with the slider at 3
            ' gives a 150 x 120 preview. With no crop yet or a factor of 0, a constructor throws
            ' and the catch leaves the preview unchanged.
            bm_source = New Bitmap(cropBitmap)

            bm_dest = New Bitmap(bm_source.Width * resizingSize, bm_source.Height * resizingSize)

            Dim grD As Graphics = Graphics.FromImage(bm_dest)
            grD.DrawImage(bm_source, 0, 0, bm_dest.Width + i, bm_dest.Height + i)
            grD.Dispose()
            ' Only the source copy is released; bm_dest stays alive because the preview displays
            ' it.
            bm_source.Dispose()

            picPreview.Image = bm_dest
            tempCnt = True

        Catch err As Exception


        End Try

    End Sub

    Private Sub cropPictureBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOriginal.MouseDown
        Try

            If e.Button = MouseButtons.Left Then
                cropX = e.X
                cropY = e.Y
                ' A click without a drag leaves no size for the crop.
                cropWidth = 0
                cropHeight = 0
                ' Each press builds a new pen from the public colour and size fields, with the
                ' dash pattern set to dash-dot-dot.
                cropPen = New Pen(cropPenColor, cropPenSize)
                cropPen.DashStyle = System.Drawing.Drawing2D.DashStyle.DashDotDot
                Me.Cursor = Cursors.Cross
            End If

            picOriginal.Refresh()
        Catch err As Exception

        End Try
    End Sub

    Private Sub cropPictureBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOriginal.MouseMove

        Try

            If picOriginal.Image Is Nothing Then Exit Sub

            If e.Button = MouseButtons.Left Then

                ' Repainting first wipes the rectangle from the previous move. The new one is
                ' drawn straight onto the control surface and is never stored in the image.
                picOriginal.Refresh()

                cropWidth = e.X - cropX
                cropHeight = e.Y - cropY
                Using gr As Graphics = picOriginal.CreateGraphics()
                    gr.DrawRectangle(cropPen, cropX, cropY, cropWidth, cropHeight)
                End Using

                lblCropRect.Text = "Rectangle in Original = (" & cropX & ", " & cropY & ", " & _
                    cropWidth & ", " & cropHeight & ")"

            End If

        Catch ex As Exception

            If Err.Number = 5 Then
                Exit Sub
            End If
        End Try
    End Sub

    Private Sub cropPictureBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOriginal.MouseUp

        Try

            Me.Cursor = Cursors.Default

            Try

                ' Only a rightward drag of at least one pixel makes a crop. A leftward drag gives
                ' a negative width and leaves the preview as it was.
                If Not cropWidth < 1 Then

                    Dim croprectangle As Rectangle = New Rectangle(cropX, cropY, cropWidth, cropHeight)
                    ' Copies the image stretched to the control's size so that mouse coordinates,
                    ' which are in control pixels, index this copy directly. For example, a drag
                    ' from (10, 20) to (110, 70) cuts the 100 x 50 block at (10, 20) of the copy.
                    Dim scaledOriginal As Bitmap = New Bitmap(picOriginal.Image, picOriginal.Width, picOriginal.Height)

                    cropBitmap = New Bitmap(cropWidth, cropHeight)

                    Dim grphx As Graphics = Graphics.FromImage(cropBitmap)
                    grphx.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    grphx.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    grphx.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    grphx.DrawImage(scaledOriginal, 0, 0, croprectangle, GraphicsUnit.Pixel)
                    grphx.Dispose()
                    scaledOriginal.Dispose()
                    picPreview.Image = cropBitmap

                End If
            Catch ex As Exception

            End Try

        Catch err As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Runs when ShowDialog opens the form, so it sees the values GetCroppedImage stored. Both
    ''' boxes start with the same Bitmap instance.
    ''' </summary>
    Private Sub frmCropImage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()

        picPreview.Image = m_imgInitial
        picOriginal.Image = m_imgInitial

        ToolStrip1.Visible = Not m_bHideMenu


    End Sub

    ''' <summary>
    ''' Call this rather than ShowDialog so the fields are set before Load runs. On OK it returns
    ''' the preview's image: the initial or loaded image if nothing was cropped, otherwise the crop
    ''' or its enlargement. Any other close returns Nothing.
    ''' </summary>
    Public Function GetCroppedImage(Optional imgInitial As Bitmap = Nothing, Optional bHideMenu As Boolean = False) As Bitmap
        m_imgInitial = imgInitial
        m_bHideMenu = bHideMenu

        If Me.ShowDialog() = DialogResult.OK Then
            Return picPreview.Image
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Stretches src to w pixels wide by a fixed 225 pixels high, without keeping its aspect ratio,
    ''' and writes it as JPEG at quality 60. It disposes src and returns False on any exception
    ''' instead of throwing.
    ''' </summary>
    Function SavePhoto(src As Image, dest As String, w As Integer) As Boolean

        Try
            Dim bm As Bitmap = New Bitmap(w, 225)

            Dim objRectangle As New Rectangle(0, 0, w, bm.Height)
            Dim objGraphics As Graphics = Graphics.FromImage(bm)
            objGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            objGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            objGraphics.InterpolationMode = Drawing2D.InterpolationMode.High
            objGraphics.DrawImage(src, objRectangle, 0, 0, src.Width, src.Height, GraphicsUnit.Pixel)
            objGraphics.Dispose()

            Dim myEncoderParameters As EncoderParameters
            Dim myEncoder As System.Drawing.Imaging.Encoder
            Dim myEncoderParameter As EncoderParameter
            Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders()
            Dim jpegEncoder As ImageCodecInfo = Nothing
            Dim i As Integer = 0

            ' Takes the first installed encoder whose description is exactly "JPEG".
            While i < codecs.Length
                If codecs(i).FormatDescription.Equals("JPEG") Then
                    jpegEncoder = codecs(i)
                    Exit While
                End If
                i = i + 1
            End While

            myEncoder = System.Drawing.Imaging.Encoder.Quality
            myEncoderParameters = New EncoderParameters(1)

            myEncoderParameter = New EncoderParameter(myEncoder, CType(60, Int64))
            myEncoderParameters.Param(0) = myEncoderParameter
            bm.Save(dest, jpegEncoder, myEncoderParameters)
            bm.Dispose()
            bm = Nothing
            src.Dispose()
            Return True

        Catch ex As Exception

            Return False

        End Try
    End Function
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        picOriginal.Enabled = True
    End Sub

    Private Sub tsbtnOpen_Click(sender As Object, e As EventArgs) Handles tsbtnOpen.Click

        Dim uploader As New System.Windows.Forms.OpenFileDialog
        With uploader

            .Filter = "JPEG Files (*.jpg)|*.jpg|GIF Files (*.gif)|*.gif|Bitmap Files (*.bmp)|*.bmp"

            If .ShowDialog <> Windows.Forms.DialogResult.Cancel AndAlso .FileName IsNot Nothing Then

                ' Each box loads its own Image from the file, so the two are separate objects.
                picPreview.Image = Image.FromFile(.FileName)
                picOriginal.Image = Image.FromFile(.FileName)

            End If
        End With

    End Sub

    Private Sub tsbtnClear_Click(sender As Object, e As EventArgs) Handles tsbtnClear.Click
        ClearPictureBox(picPreview)
        ClearPictureBox(picOriginal)
        ClearImage(cropBitmap)
    End Sub

    Private Sub tsbtnSave_Click(sender As Object, e As EventArgs) Handles tsbtnSave.Click
        Dim FS As SaveFileDialog
        FS = New SaveFileDialog()
        Dim strFilename As String

        FS.Filter = "JPEG files (*.jpg)|*.jpg|All files (*.*)|*.*"
        FS.FilterIndex = 1
        FS.RestoreDirectory = True
        Dim result As DialogResult = FS.ShowDialog()
        If result = DialogResult.OK Then
            strFilename = FS.FileName
            Try
                ' This is a copy because SavePhoto disposes the image it is given. Passing width
                ' 225 means the saved file is always 225 x 225.
                Dim tmpImage As Image = New Bitmap(picPreview.Image)
                ' SavePhoto catches its own errors and returns False.
                If Not SavePhoto(tmpImage, strFilename, 225) Then MsgBox("Error on Saving: " & strFilename)
            Catch ex As Exception
                MsgBox("Error on Saving: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        ' Setting DialogResult on a modal form closes it, and GetCroppedImage then returns the
        ' preview's image.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
