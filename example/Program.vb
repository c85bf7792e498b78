' A caller of Ralvaria.Forms: asks for a text, then crops the image named on the command line.
Module Program
    Sub Main(args As String())
        Dim result As DialogResult
        Dim sText As String = frmInputBox.ShowInputForm("Your name", False, "", "", result)
        Console.WriteLine("Input box: " & result.ToString() & ", """ & sText & """")

        If args.Length > 0 Then
            Using img As New Bitmap(args(0))
                Dim cropped As Bitmap = New frmCropImage().GetCroppedImage(img)
                Console.WriteLine(If(cropped Is Nothing, "Crop: nothing", "Crop: " & cropped.Width & " x " & cropped.Height))
            End Using
        End If
    End Sub
End Module
