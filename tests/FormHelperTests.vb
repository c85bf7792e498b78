Imports System.Threading.Tasks

Public Class FormHelperTests
    ''' <summary>
    ''' Pumps the test's own UI thread until the task ends, as a form's message loop would.
    ''' </summary>
    Private Shared Sub PumpUntilDone(t As Task)
        ' The five-second limit keeps a stuck worker from pumping forever.
        Dim until As Date = Now.AddSeconds(5)
        Do Until t.IsCompleted OrElse Now > until
            Application.DoEvents()
        Loop
        ' Wait rethrows any exception from the worker, wrapped in an AggregateException, so a
        ' failure in the helpers fails the test.
        t.Wait()
    End Sub

    <Fact>
    Public Sub ControlSnapshotHoldsTypeNamespaceAndSerializableValues()
        Using txt As New TextBox With {.Text = "abc", .Width = 77}
            Dim snap As New CBFormCtrl(txt)
            Assert.Equal("TextBox", snap.CtrlName)
            ' PartialName holds the control type's namespace.
            Assert.Equal("System.Windows.Forms", snap.PartialName)
            Assert.Equal("abc", snap.PropertyList("Text"))
            Assert.Equal(77, snap.PropertyList("Width"))
            ' Parent is not kept among the stored property values.
            Assert.False(snap.PropertyList.ContainsKey("Parent"))
            Assert.Equal("Ralvaria.Forms.CBFormCtrl", CBFormCtrl.Format.Name)
        End Using
    End Sub

    <Fact>
    Public Sub DisallowedCharactersAreRemovedOrSuppressed()
        Using txt As New TextBox With {.Text = "1a2b3a", .SelectionStart = 6}
            RestrictCharacters(txt, "0123456789")
            ' Every letter is dropped from "1a2b3a", whatever its position, which leaves the
            ' digits in their order.
            Assert.Equal("123", txt.Text)
        End Using
        Dim kp As New KeyPressEventArgs("g"c)
        ForceHex(kp)
        ' A disallowed key is cancelled by replacing its character with Chr(0).
        Assert.Equal(Chr(0), kp.KeyChar)
        ' Hex digits in either case, a space and backspace all pass through unchanged.
        For Each c As Char In "0aF " & vbBack
            kp = New KeyPressEventArgs(c)
            ForceHex(kp)
            Assert.Equal(c, kp.KeyChar)
        Next
    End Sub

    <Fact>
    Public Sub ScanKeysAreRecordedOnceEach()
        Using txt As New TextBox
            SetScanKeysTextbox(txt)
            For Each k As Keys In {Keys.A, Keys.B, Keys.A, Keys.Enter, Keys.C}
                Raise(txt, "OnKeyDown", New KeyEventArgs(k))
            Next
            ' The repeated A and the Enter key add nothing. Each new key is stored as its numeric
            ' key code, comma-separated.
            Assert.Equal("65,66,67", txt.Text)
            Dim typed As New KeyPressEventArgs("x"c)
            Raise(txt, "OnKeyPress", typed)
            ' Typed characters are swallowed, so the box holds only the recorded codes.
            Assert.True(typed.Handled)
            txt.Text = ""
            ' Setting the cleared box up again starts a fresh record, so D comes out alone as 68.
            SetScanKeysTextbox(txt)
            Raise(txt, "OnKeyDown", New KeyEventArgs(Keys.D))
            Assert.Equal("68", txt.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsFillAGridOfRows()
        Using pnl As New Panel With {.Size = New Size(402, 202)}
            For i As Integer = 1 To 7
                pnl.Controls.Add(New Button)
            Next
            pnl.Controls.Add(New Label With {.Bounds = New Rectangle(1, 2, 3, 4)})
            ' Seven buttons in two rows take four columns of 100 px, filled row by row. The fourth
            ' button (index 3) lands at x 300 in row 0, and the fifth (index 4) starts row 1 at y
            ' 100.
            FitButtonsToParent(pnl, 2)
            Dim btn As Control = pnl.Controls(4)
            Assert.Equal(New Rectangle(0, 100, 100, 98), btn.Bounds)
            Assert.Equal(New Rectangle(300, 0, 100, 98), pnl.Controls(3).Bounds)
            ' The label is not a button, so its bounds are left as they were.
            Assert.Equal(New Rectangle(1, 2, 3, 4), pnl.Controls(7).Bounds)
            ' A row count of zero leaves the existing layout untouched.
            FitButtonsToParent(pnl, 0)
            Assert.Equal(New Rectangle(0, 100, 100, 98), btn.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub PicturesAreCentredAndScaledInPanels()
        Using pnl As New Panel With {.Size = New Size(208, 208)}, pic As New PictureBox
            centerPicInPanel(pnl, pic, New Size(400, 200))
            ' The 400 by 200 picture is scaled to 200 by 100, keeping its 2:1 shape. It is centred
            ' with (208 - 200) / 2 = 4 and (208 - 100) / 2 = 54, and placed in the panel.
            Assert.Equal(New Rectangle(4, 54, 200, 100), pic.Bounds)
            Assert.Same(pnl, pic.Parent)
            pnl.Size = New Size(400, 200)
            fitPicToPanel(pnl, pic, New Size(100, 100))
            ' The 100 by 100 picture is fitted to 180 by 180, which leaves 10 px above and below
            ' in the 200 px panel, and x = (400 - 180) / 2 = 110.
            Assert.Equal(New Rectangle(110, 10, 180, 180), pic.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub BoundsAndTextAreSetFromAWorkerThread()
        Using frm As New Form, pnl As New Panel, src As New Button With {.Bounds = New Rectangle(5, 6, 70, 80)}, dest As New Button
            pnl.Controls.Add(dest)
            frm.Controls.Add(pnl)
            frm.Show()
            ' Both helpers are called off the UI thread. Their changes can only happen while this
            ' thread keeps pumping messages.
            PumpUntilDone(Task.Run(Sub()
                                       SetBoundsManual(src, dest, frm)
                                       SetControlText(dest, "from worker")
                                   End Sub))
            Assert.Equal(New Rectangle(5, 6, 70, 80), dest.Bounds)
            Assert.Equal("from worker", dest.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FormsOnScreenAndParentFormsAreFound()
        Using frm As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(10, 10)}, pnl As New Panel, btn As New Button
            pnl.Controls.Add(btn)
            frm.Controls.Add(pnl)
            Assert.True(IsOnScreen(frm))
            frm.Location = New Point(-5000, -5000)
            ' At -5000, -5000 the form lies outside every screen.
            Assert.False(IsOnScreen(frm))
            Assert.Same(frm, GetParentForm(btn))
            ' A form is its own parent form, and a control on no form gives Nothing.
            Assert.Same(frm, GetParentForm(frm))
            Assert.Null(GetParentForm(New Button))
        End Using
    End Sub

    <Fact>
    Public Sub FocusMovesWithTextSelectedOrCaretAtTheEnd()
        Using frm As New Form, txt As New TextBox With {.Text = "hello"}, cbo As New ComboBox
            frm.Controls.AddRange({txt, cbo})
            frm.Show()
            SetFocusToComboBox(cbo)
            Assert.Same(cbo, frm.ActiveControl)
            SetFocusToTextBox(txt)
            Assert.Same(txt, frm.ActiveControl)
            ' Focusing the text box selects all five characters of "hello".
            Assert.Equal(5, txt.SelectionLength)
            SetCursorToEnd(txt)
            ' The caret moves to after the last character, and nothing stays selected.
            Assert.Equal(5, txt.SelectionStart)
            Assert.Equal(0, txt.SelectionLength)
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenusOpenWhereAsked()
        Using frm As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(50, 60)}, cms As New ContextMenuStrip
            frm.Show()
            cms.Items.Add("Item")
            showContextMenuAtLocation(New Point(120, 130), cms)
            Assert.True(cms.Visible)
            Assert.Equal(New Point(120, 130), cms.Location)
            cms.Close()
            Dim opened As Boolean
            Using cm As New ContextMenu({New MenuItem("Item")})
                AddHandler cm.Popup, Sub() opened = True
                Dim wnd As Reflection.FieldInfo = GetType(Menu).GetField("Wnd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Dim location As Point
                ' Mono tracks the menu while its popup window is visible; a worker hides it.
                Task.Run(Sub()
                             Dim popup As Control = Nothing
                             Dim until As Date = Now.AddSeconds(5)
                             Do While (popup Is Nothing OrElse Not popup.Visible) AndAlso Now < until
                                 Threading.Thread.Sleep(50)
                                 popup = wnd.GetValue(cm)
                             Loop
                             location = popup.Location
                             frm.BeginInvoke(New Action(AddressOf popup.Hide))
                         End Sub)
                ShowContextMenuBottomLeft(cm, frm)
                ' The expected point is the bottom-left corner of the form's client area, in
                ' screen coordinates.
                Assert.Equal(frm.PointToScreen(New Point(0, frm.ClientSize.Height)), location)
            End Using
            Assert.True(opened)
        End Using
    End Sub

    <Fact>
    Public Sub FlashShowsTheColourAndKeepsTheText()
        Using lbl As New Label With {.BackColor = Color.White}
            FlashResult("Done", lbl, Color.Red, 10)
            Assert.Equal("Done", lbl.Text)
            ' The assertion runs straight after the call, so FlashResult returns only once the
            ' colour has been put back.
            Assert.Equal(Color.White, lbl.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub NewFileLinesBecomeItemsAndAreReported()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllLines(sFile, {"a", "b", "a", "c"})
        Try
            Dim lst As Object = New ListBox
            lst.Items.Add("b")
            Dim added As Specialized.StringCollection = Nothing
            AddFileLinesAsListItems(sFile, lst, added)
            ' "b" is already listed and the second "a" is a duplicate, so only "a" and "c" are
            ' appended, in file order.
            Assert.Equal({"b", "a", "c"}, CType(lst, ListBox).Items.Cast(Of String))
            Assert.Equal({"a", "c"}, added.Cast(Of String))

            Dim again As Specialized.StringCollection = Nothing
            AddFileLinesAsListItems(sFile, lst, again)
            ' When there are no new lines, the out collection stays Nothing, and the same holds
            ' for a TextBox target.
            Assert.Null(again)
            Dim tb As Object = New TextBox
            AddFileLinesAsListItems(sFile, tb, again)
            Assert.Null(again)
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub GridHeadersAndRowsGoToCsv()
        Dim sFile As String = Path.GetTempFileName()
        Try
            ' Without AllowUserToAddRows set to False, the grid's blank new-row line would be
            ' exported too.
            Using frm As New Form, dgv As New DataGridView With {.AllowUserToAddRows = False}
                frm.Controls.Add(dgv)
                dgv.Columns.Add("Name", "Name")
                dgv.Columns.Add("Age", "Age")
                Assert.True(ExportGridDataToCSV(sFile, dgv))
                ' A grid with no rows writes an empty file, without even the header line.
                Assert.Equal("", File.ReadAllText(sFile))
                dgv.Rows.Add("Bob", "5,5")
                dgv.Rows.Add(Nothing, Nothing)
                Assert.True(ExportGridDataToCSV(sFile, dgv))
            End Using
            ' The header is written bare, each cell value is quoted so "5,5" stays one field, and
            ' empty cells give an empty field.
            Assert.Equal({"Name,Age", """Bob"",""5,5""", ","}, File.ReadAllLines(sFile))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub PictureIsCopiedToTheClipboard()
        Using pic As New PictureBox With {.Image = New Bitmap(30, 20)}, txt As New TextBox, f As New Font("DejaVu Sans", 14)
            Clipboard.SetText("before")
            Assert.False(Clipboard.ContainsImage())
            ' Mono tells that an image is there, but hands none back.
            CopyImageToClipboard(pic, txt, f, "On the clipboard")
            Assert.True(Clipboard.ContainsImage())
            Assert.Equal("On the clipboard", txt.Text)
            Assert.Same(f, txt.Font)
            CopyImageToClipboard(pic)
        End Using
    End Sub

    <Fact>
    Public Sub PaintIsSuspendedAndResumed()
        Using frm As New Form
            Dim painted As Integer
            AddHandler frm.Paint, Sub() painted += 1
            frm.Show()
            Application.DoEvents()
            ' The count is reset after suspending, so only paints caused by ResumePaint make it
            ' positive.
            SuspendPaint(frm)
            painted = 0
            ResumePaint(frm)
            Assert.True(painted > 0)
        End Using
    End Sub
End Class
