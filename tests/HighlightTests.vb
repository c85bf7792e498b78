''' <summary>
''' Checks the focus highlight on a live form. Once handlers are attached, focusing a text box must
''' add three coloured Label rings beside it in its parent and keep the box in front. Leaving must
''' dispose the rings and clear m_lblHighLight1. Rings treats every Label among the parent's
''' controls as a ring, so each test's form holds no other labels. Skipped, read-only, number-tagged
''' and txtsearch controls must get no rings, and the colour variant tints BackColor instead.
''' </summary>
Public Class HighlightTests
    Private Shared Function Rings(ctl As Control) As Label()
        Return ctl.Parent.Controls.OfType(Of Label)().ToArray()
    End Function

    <Fact>
    Public Sub FocusedTextBoxGetsThreeRingsTakenAwayOnLeaving()
        Using frm As New Form, txt As New TextBox With {.Bounds = New Rectangle(20, 20, 100, 20)}
            frm.Controls.Add(txt)
            AddHighlightHandlers(frm.Controls)
            ' The second attach must not double the handlers: the count below is still three.
            AddHighlightHandlers(frm.Controls)
            Raise(txt, "OnGotFocus", EventArgs.Empty)
            Assert.Equal(3, Rings(txt).Length)
            ' Ring 1 sits one pixel outside the box on every side (19, 102 wide) and ring 3 sits
            ' three pixels outside (17, 106 wide).
            Assert.Equal(New Rectangle(19, 19, 102, 22), m_lblHighLight1.Bounds)
            Assert.Equal(New Rectangle(17, 17, 106, 26), m_lblHighLight3.Bounds)
            Assert.Equal(Color.FromArgb(111, 161, 217), m_lblHighLight1.BackColor)
            Assert.Equal(0, frm.Controls.GetChildIndex(txt))
            Dim shown As Label() = Rings(txt)
            Raise(txt, "OnLostFocus", EventArgs.Empty)
            Assert.Empty(Rings(txt))
            Assert.All(shown, Sub(lbl) Assert.True(lbl.IsDisposed))
            Assert.Null(m_lblHighLight1)
        End Using
    End Sub

    <Fact>
    Public Sub SkippedPanelsReadOnlyBoxesAndNumberTagsGetNoRings()
        Using frm As New Form, pnl As New Panel With {.Tag = "SKIP HIGHLIGHTING"}, inPanel As New TextBox,
              readOnlyBox As New TextBox With {.ReadOnly = True}, flagBox As New ComboBox With {.Tag = 3}, search As New TextBox With {.Name = "txtsearch"}
            pnl.Controls.Add(inPanel)
            frm.Controls.AddRange({pnl, readOnlyBox, flagBox, search})
            AddHighlightHandlers(frm.Controls)
            For Each ctl As Control In {inPanel, readOnlyBox, flagBox, search}
                Raise(ctl, "OnGotFocus", EventArgs.Empty)
                Assert.Empty(Rings(ctl))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ColourVariantTintsAndRestores()
        Using frm As New Form, chk As New CheckBox With {.BackColor = Color.White}
            frm.Controls.Add(chk)
            HighlightControl_GotFocus2(chk, EventArgs.Empty)
            Assert.Equal(Color.LightGoldenrodYellow, chk.BackColor)
            HighlightControl_LostFocus2(chk, EventArgs.Empty)
            Assert.Equal(Color.White, chk.BackColor)
        End Using
    End Sub
End Class
