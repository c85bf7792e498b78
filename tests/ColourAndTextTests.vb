Public Class ColourAndTextTests
    <Fact>
    Public Sub ColoursSplitIntoChannels()
        Dim r, g, b As Integer
        FindRGB(&H336699L, r, g, b)
        Assert.Equal({&H99, &H66, &H33}, {r, g, b})
        FindRGB(Color.FromArgb(128, 10, 20, 30), r, g, b)
        Assert.Equal({10, 20, 30}, {r, g, b})
        Assert.Equal(Color.FromArgb(255, 10, 20, 30), makeColorRGB(Color.FromArgb(128, 10, 20, 30)))
        Assert.Equal(Color.FromArgb(255, &H99, &H66, &H33), makeColorRGB(&HFF336699L))
    End Sub

    <Fact>
    Public Sub ArabicIsShapedAndReversedWithDigitsKeptInOrder()
        ' beh, yeh, teh: initial, medial and final forms, then reversed; " 12" keeps its order.
        Dim s As String = ChrW(&H628) & ChrW(&H64A) & ChrW(&H62A) & " 12"
        Assert.True(ReverseStringIfNeeded(s))
        Assert.Equal(" 12" & ChrW(&HFE96) & ChrW(&HFEF4) & ChrW(&HFE91), s)
    End Sub

    <Fact>
    Public Sub LatinAndBlankTextIsLeftAlone()
        Dim s As String = "Hello 12"
        Assert.False(ReverseStringIfNeeded(s))
        Assert.Equal("Hello 12", s)
        Assert.False(NeedToReverseString(Nothing))
        Assert.False(NeedToReverseString("   "))
        Assert.True(NeedToReverseString(" a" & ChrW(&H5D0)))
        Assert.False(IsCharacterRandALCat("A"c))
        Assert.True(IsCharacterRandALCat(&H10800))
    End Sub

    <Fact>
    Public Sub LettersTakeTheirFormFromJoiningNeighbours()
        ' alef joins only from before: beh before it is initial, alef final; lone letters isolated.
        Dim s As String = ChrW(&H628) & ChrW(&H627) & " " & ChrW(&H62F)
        ReverseStringIfNeeded(s)
        Assert.Equal(ChrW(&HFEA9) & " " & ChrW(&HFE8E) & ChrW(&HFE91), s)

        ' beh, yeh with hamza, beh: yeh with hamza joins on both sides; a tatweel is kept as it is.
        s = ChrW(&H628) & ChrW(&H626) & ChrW(&H628) & " " & ChrW(&H640)
        ReverseStringIfNeeded(s)
        Assert.Equal(ChrW(&H640) & " " & ChrW(&HFE90) & ChrW(&HFE8C) & ChrW(&HFE91), s)
    End Sub
End Class
