''' <summary>
''' Exercises cMeasureString with real fonts. MeasureString sizes text for a control or a Graphics
''' within a rectangle, wrapping at its width. FitTextToLabel and its font-cache twin choose a font
''' size that fills a label's box. Sizes are compared with one another rather than with fixed pixel
''' counts; the one exact check is the six extra pixels of height asked for a text box.
''' </summary>
Public Class MeasureTests
    <Fact>
    Public Sub MeasuredSizeGrowsWithTheFontAndWrapsAtTheWidth()
        Const sText As String = "The quick brown fox jumps over the lazy dog"
        Using small As New Label With {.Font = New Font("DejaVu Sans", 8)}, big As New Label With {.Font = New Font("DejaVu Sans", 16)}
            ' The width of 2000 keeps the sentence on one line; the height of 10 does not cap the
            ' measured height, as the narrow case shows.
            Dim wide As New Rectangle(0, 0, 2000, 10)
            Dim smallSize As Size = cMeasureString.MeasureString(small, sText, wide)
            Dim bigSize As Size = cMeasureString.MeasureString(big, sText, wide)
            ' 16 point is twice 8 point, so 1.5 leaves room for rounding.
            Assert.True(bigSize.Width > smallSize.Width * 1.5 AndAlso bigSize.Height > smallSize.Height * 1.5, bigSize.ToString() & smallSize.ToString())

            ' A third of the one-line width needs at least three lines, and the width may exceed
            ' that third by one pixel at most.
            Dim narrow As Size = cMeasureString.MeasureString(small, sText, New Rectangle(0, 0, smallSize.Width \ 3, 10))
            Assert.True(narrow.Height >= 3 * smallSize.Height, narrow.ToString() & smallSize.ToString())
            Assert.True(narrow.Width <= smallSize.Width \ 3 + 1)
        End Using
    End Sub

    <Fact>
    Public Sub GraphicsMeasureAddsRoomForATextBox()
        Using frm As New Form, gr As Graphics = frm.CreateGraphics()
            Dim plain As Size = cMeasureString.MeasureString(gr, "Some text", New Rectangle(0, 0, 500, 10), False)
            Assert.True(plain.Width > 0 AndAlso plain.Height > 0)
            Assert.Equal(plain.Height + 6, cMeasureString.MeasureString(gr, "Some text", New Rectangle(0, 0, 500, 10), True).Height)
        End Using
    End Sub

    ''' <summary>
    ''' Fits the text into a label of the given size on a fresh form and reports the chosen font
    ''' size, by either fitting method.
    ''' </summary>
    Private Shared Function FittedSize(width As Integer, height As Integer, bMultiLine As Boolean, bCache As Boolean) As Single
        Using frm As New Form
            Dim lbl As Control = New Label With {.Text = "Fit this text", .Size = New Size(width, height), .Font = New Font("DejaVu Sans", 8)}
            frm.Controls.Add(lbl)
            If bCache Then
                cMeasureString.FitTextToLabelWithFontCache(lbl, frm, bMultiLine)
            Else
                cMeasureString.FitTextToLabel(lbl, frm, bMultiLine)
            End If
            Return lbl.Font.Size
        End Using
    End Function

    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    <InlineData(True, True)>
    Public Sub ALargerLabelGetsALargerFont(bMultiLine As Boolean, bCache As Boolean)
        Dim smallFont As Single = FittedSize(80, 20, bMultiLine, bCache)
        Dim bigFont As Single = FittedSize(400, 100, bMultiLine, bCache)
        Assert.InRange(smallFont, 6, 40)
        Assert.True(bigFont > smallFont, bigFont & " > " & smallFont)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub CachedFontsKeepEachLabelsStyle(bMultiLine As Boolean)
        Using frm As New Form
            For Each style As FontStyle In {FontStyle.Regular, FontStyle.Bold}
                Dim lbl As Control = New Label With {.Text = "Style", .Size = New Size(90, 30), .Font = New Font("DejaVu Serif", 8, style)}
                frm.Controls.Add(lbl)
                ' Both labels share text, size and form and differ only in style, so the cache
                ' must not give one the other's font.
                cMeasureString.FitTextToLabelWithFontCache(lbl, frm, bMultiLine)
                Assert.Equal(style, lbl.Font.Style)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EmptyTextKeepsTheFont()
        Using frm As New Form
            Dim lbl As Control = New Label With {.Text = "", .Font = New Font("DejaVu Sans", 9)}
            ' The label is not even on the form; with no text the 9-point font stays.
            cMeasureString.FitTextToLabel(lbl, frm, False)
            Assert.Equal(9, lbl.Font.Size)
        End Using
    End Sub
End Class
