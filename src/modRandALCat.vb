''' <summary>
''' Prepares text that contains right-to-left characters for a display that draws characters
''' strictly left to right. NeedToReverseString scans the trimmed text for any code point that
''' IsCharacterRandALCat accepts, and only then does ReverseStringIfNeeded rewrite the caller's
''' string in place. Arabize first replaces each letter in its table with a positional form chosen
''' from its neighbours, using joinsBothSides and joinsPreviousOnly. ArabicReverse then flips the
''' whole string and restores left-to-right order inside runs of digits, ASCII letters and
''' underscores. The glyph list inside Arabize is built on the first call and kept for later calls.
''' </summary>
Public Module modRandALCat


    ''' <summary>
    ''' Returns True and replaces sInput only when the text holds a right-to-left code point;
    ''' otherwise sInput is left untouched. Arabize must run before the reversal because it picks
    ''' each letter's form from the characters at i-1 and i+1 in reading order. After reversal those
    ''' neighbours would be swapped, and initial and final forms would come out mirrored.
    ''' </summary>
    Function ReverseStringIfNeeded(ByRef sInput As String) As Boolean
        If NeedToReverseString(sInput) Then
            sInput = Arabize(sInput)
            ArabicReverse(sInput)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Marks the characters whose left-to-right order ArabicReverse restores: anything Char.IsDigit
    ''' accepts (in .NET this includes decimal digits of other scripts), ASCII letters and the
    ''' underscore. A space is not accepted here; ArabicReverse admits spaces only inside a run that
    ''' one of these characters has already started.
    ''' </summary>
    Private Function ShouldCharListBeLeftAlone(c As Char) As Boolean

        If Char.IsDigit(c) Then Return True

        If ((c >= "0"c) And (c <= "9"c)) Or ((c >= "A"c) And (c <= "Z"c)) Or ((c >= "a"c) And (c <= "z"c)) Or (c = "_"c) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Mirrors the string for left-to-right drawing. The whole text is reversed, then each run that
    ''' starts with a left-alone character is reversed back so that numbers and Latin words still
    ''' read forwards. For 'ab cd' the full reversal gives 'dc ba', that single run is flipped back,
    ''' and the result is 'ab cd' again, so purely Latin text comes back unchanged.
    ''' </summary>
    Private Sub ArabicReverse(ByRef s As String)
        Dim sNew As String = ""
        Dim s1 As String = ""

        Dim c As Char() = s.ToCharArray()
        ' The full reversal puts right-to-left text into visual order; the loop below undoes it
        ' only for the left-to-right runs.
        Array.Reverse(c)
        s = New String(c, 0, c.Length)

        Dim i As Integer = 0

        Do While (i < s.Length)
            If (ShouldCharListBeLeftAlone(s(i))) Then
                s1 = ""
                ' A space joins the run only after a left-alone character has started it; a space
                ' met outside a run is copied where it stands. The run's trailing spaces move to
                ' its front when it is flipped. For x followed by ' 12', where x is not left
                ' alone, the reversal gives '21 x', the run '21 ' flips to ' 12', and the result
                ' is ' 12x'.
                Do While (i < s.Length) AndAlso (ShouldCharListBeLeftAlone(s(i)) Or (s(i) = " "))
                    s1 = s1 + s(i)
                    i += 1
                Loop
                Dim c1 As Char() = s1.ToCharArray()
                ' The run was gathered in reversed order, so flipping it once more restores its
                ' reading order before it is appended.
                Array.Reverse(c1)
                s1 = New String(c1, 0, c1.Length)
                sNew = sNew + s1
            Else
                sNew = sNew + s(i)
                i += 1
            End If
        Loop
        s = sNew
    End Sub

    Function NeedToReverseString(ByVal sInput As String) As Boolean
        Dim bReturnValue As Boolean = False

        ' Null, empty and all-whitespace input return False before any scan.
        If (String.IsNullOrEmpty(sInput)) Then
            Return False
        End If

        If (sInput.Trim() = "") Then
            Return False
        End If

        Dim sTemp As String = sInput.Trim()

        ' The loop stops at the first accepted code point, so a single right-to-left character
        ' anywhere is enough to reverse the whole string.
        For i = 0 To sTemp.Length - 1
            If (IsCharacterRandALCat(sTemp(i))) Then
                bReturnValue = True
                Exit For
            End If
        Next i
        Return bReturnValue
    End Function

    Function IsCharacterRandALCat(ByVal c As Char) As Boolean
        ' AscW yields one UTF-16 unit between 0 and &HFFFF, so through this overload the ranges at
        ' &H10800 and above never match. A supplementary character arrives as two surrogate units,
        ' and neither lies in the table.
        Return IsCharacterRandALCat(CInt(AscW(c)))
    End Function


    ''' <summary>
    ''' Tests one code point against a fixed table of ranges and single values. The outer test
    ''' rejects everything below &amp;H5BE or above &amp;H10B7F at once. Inside it, the value is
    ''' routed to one of three groups: up to &amp;H85E, exactly &amp;H200F, or &amp;HFB1D and up.
    ''' Values from &amp;H85F to &amp;HFB1C other than &amp;H200F fall through every branch and
    ''' return False. For example, &amp;H5D5 passes the outer test, is at most &amp;H85E and lies in
    ''' &amp;H5D0 to &amp;H5EA, so it returns True; &amp;H41 fails the outer test and returns False.
    ''' </summary>
    Function IsCharacterRandALCat(ByVal c As Integer) As Boolean
        Dim Result As Boolean = False

        If ((c >= &H5BE) And (c <= &H10B7F)) Then

            If ((c <= &H85E)) Then

                If (c = &H5BE) Then
                    Result = True
                ElseIf (c = &H5C0) Then
                    Result = True
                ElseIf (c = &H5C3) Then
                    Result = True
                ElseIf (c = &H5C6) Then
                    Result = True
                ElseIf ((&H5D0 <= c) And (c <= &H5EA)) Then
                    Result = True
                ElseIf ((&H5F0 <= c) And (c <= &H5F4)) Then
                    Result = True
                ElseIf (c = &H608) Then
                    Result = True
                ElseIf (c = &H60B) Then
                    Result = True
                ElseIf (c = &H60D) Then
                    Result = True
                ElseIf (c = &H61B) Then
                    Result = True
                ElseIf ((&H61E <= c) And (c <= &H64A)) Then
                    Result = True
                ElseIf ((&H66D <= c) And (c <= &H66F)) Then
                    Result = True
                ElseIf ((&H671 <= c) And (c <= &H6D5)) Then
                    Result = True
                ElseIf ((&H6E5 <= c) And (c <= &H6E6)) Then
                    Result = True
                ElseIf ((&H6EE <= c) And (c <= &H6EF)) Then
                    Result = True
                ElseIf ((&H6FA <= c) And (c <= &H70D)) Then
                    Result = True
                ElseIf (c = &H710) Then
                    Result = True
                ElseIf ((&H712 <= c) And (c <= &H72F)) Then
                    Result = True
                ElseIf ((&H74D <= c) And (c <= &H7A5)) Then
                    Result = True
                ElseIf (c = &H7B1) Then
                    Result = True
                ElseIf ((&H7C0 <= c) And (c <= &H7EA)) Then
                    Result = True
                ElseIf ((&H7F4 <= c) And (c <= &H7F5)) Then
                    Result = True
                ElseIf (c = &H7FA) Then
                    Result = True
                ElseIf ((&H800 <= c) And (c <= &H815)) Then
                    Result = True
                ElseIf (c = &H81A) Then
                    Result = True
                ElseIf (c = &H824) Then
                    Result = True
                ElseIf (c = &H828) Then
                    Result = True
                ElseIf ((&H830 <= c) And (c <= &H83E)) Then
                    Result = True
                ElseIf ((&H840 <= c) And (c <= &H858)) Then
                    Result = True
                ElseIf (c = &H85E) Then
                    Result = True
                End If

            ElseIf (c = &H200F) Then
                Result = True

            ElseIf (c >= &HFB1D) Then
                If (c = &HFB1D) Then
                    Result = True
                ElseIf ((&HFB1F <= c) And (c <= &HFB28)) Then
                    Result = True
                ElseIf ((&HFB2A <= c) And (c <= &HFB36)) Then
                    Result = True
                ElseIf ((&HFB38 <= c) And (c <= &HFB3C)) Then
                    Result = True
                ElseIf (c = &HFB3E) Then
                    Result = True
                ElseIf ((&HFB40 <= c) And (c <= &HFB41)) Then
                    Result = True
                ElseIf ((&HFB43 <= c) And (c <= &HFB44)) Then
                    Result = True
                ElseIf ((&HFB46 <= c) And (c <= &HFBC1)) Then
                    Result = True
                ElseIf ((&HFBD3 <= c) And (c <= &HFD3D)) Then
                    Result = True
                ElseIf ((&HFD50 <= c) And (c <= &HFD8F)) Then
                    Result = True
                ElseIf ((&HFD92 <= c) And (c <= &HFDC7)) Then
                    Result = True
                ElseIf ((&HFDF0 <= c) And (c <= &HFDFC)) Then
                    Result = True
                ElseIf ((&HFE70 <= c) And (c <= &HFE74)) Then
                    Result = True
                ElseIf ((&HFE76 <= c) And (c <= &HFEFC)) Then
                    Result = True
                ElseIf ((&H10800 <= c) And (c <= &H10805)) Then
                    Result = True
                ElseIf (c = &H10808) Then
                    Result = True
                ElseIf ((&H1080A <= c) And (c <= &H10835)) Then
                    Result = True
                ElseIf ((&H10837 <= c) And (c <= &H10838)) Then
                    Result = True
                ElseIf (c = &H1083C) Then
                    Result = True
                ElseIf ((&H1083F <= c) And (c <= &H10855)) Then
                    Result = True
                ElseIf ((&H10857 <= c) And (c <= &H1085F)) Then
                    Result = True
                ElseIf ((&H10900 <= c) And (c <= &H1091B)) Then
                    Result = True
                ElseIf ((&H10920 <= c) And (c <= &H10939)) Then
                    Result = True
                ElseIf (c = &H1093F) Then
                    Result = True
                ElseIf (c = &H10A00) Then
                    Result = True
                ElseIf ((&H10A10 <= c) And (c <= &H10A13)) Then
                    Result = True
                ElseIf ((&H10A15 <= c) And (c <= &H10A17)) Then
                    Result = True
                ElseIf ((&H10A19 <= c) And (c <= &H10A33)) Then
                    Result = True
                ElseIf ((&H10A40 <= c) And (c <= &H10A47)) Then
                    Result = True
                ElseIf ((&H10A50 <= c) And (c <= &H10A58)) Then
                    Result = True
                ElseIf ((&H10A60 <= c) And (c <= &H10A7F)) Then
                    Result = True
                ElseIf ((&H10B00 <= c) And (c <= &H10B35)) Then
                    Result = True
                ElseIf ((&H10B40 <= c) And (c <= &H10B55)) Then
                    Result = True
                ElseIf ((&H10B58 <= c) And (c <= &H10B72)) Then
                    Result = True
                ElseIf ((&H10B78 <= c) And (c <= &H10B7F)) Then
                    Result = True
                End If
            End If
        End If

        Return Result

    End Function


    ''' <summary>
    ''' Linear search over a fixed list of code points for letters that join on both sides. The
    ''' Static array is created once and shared by every call. Any character outside the list, such
    ''' as a space or a Latin letter, returns False.
    ''' </summary>
    Private Function joinsBothSides(ch As Char) As Boolean

        Static Letters As Integer() = New Integer() {
1580, 1581, 1582, 1607, 1593, 1594, 1601, 1602, 1579, 1589, 1590, 1591, 1603, 1605, 1606, 1578, 1604, 1576, 1610, 1587, 1588, 1592, 1574
                    }
        Dim i As Integer = 0
        For i = 0 To Letters.Length - 1
            If AscW(ch) = Letters(i) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same search over the letters that join only to the letter before them. Arabize counts these
    ''' as joining when they come next, but not as passing a join on to the letter after them.
    ''' </summary>
    Private Function joinsPreviousOnly(ch As Char) As Boolean

        Static Letters As Integer() = New Integer() {
1575, 1571, 1573, 1570, 1583, 1584, 1585, 1586, 1608, 1572, 1577, 1609
                    }
        Dim i As Integer = 0
        For i = 0 To Letters.Length - 1
            If AscW(ch) = Letters(i) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds the display form of each character from 1569 to 1610 using the table below, choosing
    ''' among four glyphs by whether the neighbours join. Every other character is copied unchanged,
    ''' and each iteration appends exactly one character, so the output has the same length as the
    ''' input. For three letters that all join on both sides, the first gets iniGlyph (no previous
    ''' letter, next joins), the second gets midglyph, and the last gets endGlyph because NextJoins
    ''' is forced to False at the final index.
    ''' </summary>
    Private Function Arabize(StrInput As String) As String
        Static _lstOfGlyph As List(Of GlyphStruct) = Nothing
        Dim PreviousJoins As Boolean
        Dim NextJoins As Boolean
        ' The table is filled only on the first call and later calls reuse the Static list. Each
        ' row gives the base character followed by the end, initial, middle and isolated forms, in
        ' the order that GlyphStruct's constructor takes them. In rows where initial equals
        ' isolated and middle equals end, the output depends only on whether the previous letter
        ' joins.
        If _lstOfGlyph Is Nothing Then
            _lstOfGlyph = New List(Of GlyphStruct)()
            _lstOfGlyph.Add(New GlyphStruct(&H630, &HFEAC, &HFEAB, &HFEAC, &HFEAB))
            _lstOfGlyph.Add(New GlyphStruct(&H62F, &HFEAA, &HFEA9, &HFEAA, &HFEA9))
            _lstOfGlyph.Add(New GlyphStruct(&H62C, &HFE9E, &HFE9F, &HFEA0, &HFE9D))
            _lstOfGlyph.Add(New GlyphStruct(&H62D, &HFEA2, &HFEA3, &HFEA4, &HFEA1))
            _lstOfGlyph.Add(New GlyphStruct(&H62E, &HFEA6, &HFEA7, &HFEA8, &HFEA5))
            _lstOfGlyph.Add(New GlyphStruct(&H647, &HFEEA, &HFEEB, &HFEEC, &HFEE9))
            _lstOfGlyph.Add(New GlyphStruct(&H639, &HFECA, &HFECB, &HFECC, &HFEC9))
            _lstOfGlyph.Add(New GlyphStruct(&H63A, &HFECE, &HFECF, &HFED0, &HFECD))
            _lstOfGlyph.Add(New GlyphStruct(&H641, &HFED2, &HFED3, &HFED4, &HFED1))
            _lstOfGlyph.Add(New GlyphStruct(&H642, &HFED6, &HFED7, &HFED8, &HFED5))
            _lstOfGlyph.Add(New GlyphStruct(&H62B, &HFE9A, &HFE9B, &HFE9C, &HFE99))
            _lstOfGlyph.Add(New GlyphStruct(&H635, &HFEBA, &HFEBB, &HFEBC, &HFEB9))
            _lstOfGlyph.Add(New GlyphStruct(&H636, &HFEBE, &HFEBF, &HFEC0, &HFEBD))
            _lstOfGlyph.Add(New GlyphStruct(&H637, &HFEC2, &HFEC3, &HFEC4, &HFEC1))
            _lstOfGlyph.Add(New GlyphStruct(&H643, &HFEDA, &HFEDB, &HFEDC, &HFED9))
            _lstOfGlyph.Add(New GlyphStruct(&H645, &HFEE2, &HFEE3, &HFEE4, &HFEE1))
            _lstOfGlyph.Add(New GlyphStruct(&H646, &HFEE6, &HFEE7, &HFEE8, &HFEE5))
            _lstOfGlyph.Add(New GlyphStruct(&H62A, &HFE96, &HFE97, &HFE98, &HFE95))
            _lstOfGlyph.Add(New GlyphStruct(&H627, &HFE8E, &HFE8D, &HFE8E, &HFE8D))
            _lstOfGlyph.Add(New GlyphStruct(&H644, &HFEDE, &HFEDF, &HFEE0, &HFEDD))
            _lstOfGlyph.Add(New GlyphStruct(&H628, &HFE90, &HFE91, &HFE92, &HFE8F))
            _lstOfGlyph.Add(New GlyphStruct(&H64A, &HFEF2, &HFEF3, &HFEF4, &HFEF1))
            _lstOfGlyph.Add(New GlyphStruct(&H633, &HFEB2, &HFEB3, &HFEB4, &HFEB1))
            _lstOfGlyph.Add(New GlyphStruct(&H634, &HFEB6, &HFEB7, &HFEB8, &HFEB5))
            _lstOfGlyph.Add(New GlyphStruct(&H638, &HFEC6, &HFEC7, &HFEC8, &HFEC5))
            _lstOfGlyph.Add(New GlyphStruct(&H632, &HFEB0, &HFEAF, &HFEB0, &HFEAF))
            _lstOfGlyph.Add(New GlyphStruct(&H648, &HFEEE, &HFEED, &HFEEE, &HFEED))
            _lstOfGlyph.Add(New GlyphStruct(&H629, &HFE94, &HFE93, &HFE93, &HFE93))
            _lstOfGlyph.Add(New GlyphStruct(&H649, &HFEF0, &HFEEF, &HFEF0, &HFEEF))
            _lstOfGlyph.Add(New GlyphStruct(&H631, &HFEAE, &HFEAD, &HFEAE, &HFEAD))
            _lstOfGlyph.Add(New GlyphStruct(&H624, &HFE86, &HFE85, &HFE86, &HFE85))
            _lstOfGlyph.Add(New GlyphStruct(&H621, &H621, &H621, &H621, &H621))
            _lstOfGlyph.Add(New GlyphStruct(&H626, &HFE8A, &HFE8B, &HFE8C, &HFE89))
            _lstOfGlyph.Add(New GlyphStruct(&H623, &HFE84, &HFE83, &HFE84, &HFE83))
            _lstOfGlyph.Add(New GlyphStruct(&H622, &HFE82, &HFE81, &HFE82, &HFE81))
            _lstOfGlyph.Add(New GlyphStruct(&H625, &HFE88, &HFE87, &HFE88, &HFE87))
        End If

        Dim sbArabicString As New System.Text.StringBuilder()
        For i As Integer = 0 To StrInput.Length - 1
            Dim cIntValue As Integer = AscW(StrInput(i))
            'this if block is to check if the character is in the arabic character block "from 1569 to 1610 "
            If (cIntValue >= 1569 AndAlso cIntValue <= 1610) Then
                ' The search leaves lidx equal to the list count when the character has no row,
                ' and that value is tested before any glyph is read.
                Dim lidx As Integer = 0
                'if the arabic character was found in the array, it will iterate through the list of arabic characters
                'reading its code points
                While lidx < _lstOfGlyph.Count
                    'If the current char is equal to the Char in the array, it will break the loop, and take two values
                    '1st value is its position in the array
                    '2nd value is the code point per position
                    If (_lstOfGlyph(lidx).Character = cIntValue) Then
                        Exit While
                    End If
                    lidx += 1
                End While
                'This one will let you sense the location of the character
                ' to get the bollean value
                'if the character is not in the last char in the field will call the function to get the boolean value 
                If (i = StrInput.Length - 1) Then
                    NextJoins = False
                Else
                    ' The next character joins if it is a letter of either kind, since both take a
                    ' join from before.
                    NextJoins = (joinsBothSides(StrInput(i + 1)) Or joinsPreviousOnly(StrInput(i + 1)))
                End If

                If (i = 0) Then
                    PreviousJoins = False
                Else
                    ' Only a letter that joins on both sides passes a join on. After one that joins
                    ' the previous letter only, a space or any non-Arabic character, the current
                    ' letter starts unjoined.
                    PreviousJoins = joinsBothSides(StrInput(i - 1))
                End If
                ' A character of the block with no entry, such as the tatweel, is copied as it is.
                If lidx = _lstOfGlyph.Count Then
                    sbArabicString.Append(StrInput(i))
                    ' ' If there is a character on the left, and on the right, it will add the middle glyph, its Order+2  if starting from zero
                ElseIf ((PreviousJoins) And (NextJoins)) Then
                    sbArabicString.Append(ChrW(_lstOfGlyph(lidx).midglyph))

                    'If there is no latter it on the left and exist on the right it will add the Last Glyph order + 1 , if starting from zero
                ElseIf ((PreviousJoins) And (Not NextJoins)) Then
                    sbArabicString.Append(ChrW(_lstOfGlyph(lidx).endGlyph))


                    'if there is nothing on the right and exist something on the left, it will add the Initial Glyph, its Order , if starting from zero
                ElseIf ((Not PreviousJoins) And (NextJoins)) Then
                    sbArabicString.Append(ChrW(_lstOfGlyph(lidx).iniGlyph))

                    ' add the isolated Glyph, its Order -1  if starting from zero
                ElseIf ((Not PreviousJoins) And (Not NextJoins)) Then
                    sbArabicString.Append(ChrW(_lstOfGlyph(lidx).isoglyph))

                End If
            Else
                sbArabicString.Append(StrInput(i))
            End If
        Next

        Return sbArabicString.ToString()

    End Function
    ''' <summary>
    ''' Immutable row of the glyph table: the base code point and its four positional forms, all
    ''' held as Integer code points that Arabize turns into characters with ChrW.
    ''' </summary>
    Private Class GlyphStruct

        ''' <summary>
        ''' Arguments come in the order base, end, initial, middle, isolated; a row written in a
        ''' different order would silently swap forms in the output.
        ''' </summary>
        Public Sub New(character As Integer, endGlyph As Integer, iniGlyph As Integer, midglyph As Integer, isoglyph As Integer)
            m_character = character
            m_endGlyph = endGlyph
            m_iniGlyph = iniGlyph
            m_midglyph = midglyph
            m_isoglyph = isoglyph
        End Sub

        Private m_character As Integer
        Public ReadOnly Property [Character]() As Integer
            Get
                Return m_character
            End Get
        End Property
        Private m_endGlyph As Integer
        Public ReadOnly Property endGlyph() As Integer
            Get
                Return m_endGlyph
            End Get
        End Property
        Private m_iniGlyph As Integer
        Public ReadOnly Property iniGlyph() As Integer
            Get
                Return m_iniGlyph
            End Get
        End Property
        Private m_midglyph As Integer
        Public ReadOnly Property midglyph() As Integer
            Get
                Return m_midglyph
            End Get
        End Property
        Private m_isoglyph As Integer
        Public ReadOnly Property isoglyph() As Integer
            Get
                Return m_isoglyph
            End Get
        End Property

    End Class
End Module
