' Collects WinForms helpers used from forms: list lookups, text filtering and focus helpers,
' thread-marshalled updates, button and picture layout, clipboard copying, CSV export and a
' scan-key textbox. Most helpers stand alone. The scan-key group is the exception: they share the
' module-level asScanKeys array. SetScanKeysTextbox wires the key and focus handlers and reloads
' that array from the textbox text, while txtScanKey_KeyDown appends new key codes to both.
' SetControlText and SetBoundsManual call themselves again through the delegate types declared at
' the top when they are used off the UI thread.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

'[==========================================================]
'[                    Form Helper Functions                 ]
'[==========================================================]
Public Module modFormFunctions
    ''' <summary>
    ''' Signature matches SetControlText so the method can pass itself to Control.Invoke; the next
    ''' delegate does the same for SetBoundsManual.
    ''' </summary>
    Public Delegate Sub SetControlTextDelegate(ByRef ctlWithText As Control, ByVal sText As String)
    Public Delegate Sub SetBoundsTextDelegate(ByRef ctlToMatch As Control, ByRef ctlYourControl As Control, ByRef frmParent As Form)
    ''' <summary>
    ''' Win32 list box and combo box message identifiers for finding an item by prefix or by exact
    ''' string.
    ''' </summary>
    Public Const LB_FINDSTRING As Integer = &H18F
    Public Const LB_FINDSTRINGEXACT As Integer = &H1A2
    Public Const CB_FINDSTRING As Integer = &H14C
    Public Const CB_FINDSTRINGEXACT As Integer = &H158

    Private iCMItemHeight As Integer = 23
    Private iCMItemModifier As Integer = 9
    ''' <summary>
    ''' Current scan-key codes as strings, kept in step with the comma-separated text of the
    ''' scan-key textbox; Nothing means the box was empty at the last reload.
    ''' </summary>
    Private asScanKeys() As String = Nothing

    ''' <summary>
    ''' Returns the index of a listbox item from its .text value
    ''' </summary>
    ''' <param name="lst">a listbox object to compare values from</param>
    ''' <param name="sName">the name/string value of a listbox item you want the index value from</param>
    ''' <returns>Integer - index of such item, -1 for not found </returns>
    ''' <remarks></remarks>
    Public Function GetListIndexFromName(ByVal lst As ListBox, ByVal sName As String) As Integer
        Dim i As Integer
        ' The default -1 stays when no item's ToString equals sName; the comparison is exact and
        ' case-sensitive, and the first match wins when items repeat.
        GetListIndexFromName = -1
        For i = 0 To lst.Items.Count - 1
            If lst.Items.Item(i).ToString = sName Then
                GetListIndexFromName = i
                Exit For
            End If
        Next
    End Function ' End Function

    ''' <summary>
    ''' test whether your application is account for either a destroyed , visible screen, or non-visible primary screen
    ''' </summary>
    ''' <param name="form"></param>
    ''' <returns>bool - true if visible on any screen</returns>
    ''' <remarks></remarks>
    Public Function IsOnScreen(ByVal form As Form) As Boolean
        Dim screens As Screen() = Screen.AllScreens
        For Each screen As Screen In screens
            Dim formLocation As New Point(form.Left, form.Top)
            ' Only the form's top-left corner is tested, so a form whose corner lies inside any
            ' screen's working area counts as on screen even if most of it is off, and one whose
            ' corner sits under a taskbar counts as off.
            If screen.WorkingArea.Contains(formLocation) Then
                Return True
            End If
        Next
        Return False
    End Function ' End Function

    ''' <summary>
    ''' sender must be a TextBox; every character missing from sAllow is removed with all its
    ''' occurrences, and the caret moves back one place when anything was removed: text "12a" with
    ''' caret 3 and sAllow "0123456789" becomes "12" with caret 2.
    ''' </summary>
    Public Sub RestrictCharacters(ByVal sender As Object, ByVal sAllow As String)
        Dim txtBox As TextBox = sender
        Dim sTxt As String = txtBox.Text
        Dim iDiff As Integer

        Dim sChar As String
        Dim iStart As Integer = txtBox.SelectionStart
        For i As Integer = 0 To txtBox.Text.Length - 1
            sChar = txtBox.Text.Substring(i, 1)
            If Not sAllow.Contains(sChar) Then
                sTxt = sTxt.Replace(sChar, String.Empty)
                iDiff = 1
            End If
        Next

        txtBox.Text = sTxt
        txtBox.Select(iStart - iDiff, 0)

    End Sub

    Public Sub CopyImageToClipboard(ByVal picItem As PictureBox, Optional ByVal txtDataCopy As TextBox = Nothing, Optional ByVal f As Font = Nothing, Optional ByVal sText As String = "Copied")
        Clipboard.SetImage(picItem.Image)
        ' The optional textbox only shows a confirmation text; its font changes only when f is
        ' given.
        If txtDataCopy IsNot Nothing Then
            If f IsNot Nothing Then txtDataCopy.Font = f
            txtDataCopy.Text = sText
        End If
    End Sub

    Public Sub ShowContextMenuBottomLeft(ByVal cm As ContextMenu, ByVal frm As Form)
        Dim xPosition As Integer = 0
        Dim yPosition As Integer = frm.ClientSize.Height
        Dim xyPoint As Point = New Point(xPosition, yPosition)

        ' (0, height) is the bottom-left of the form's client area.
        cm.Show(frm, xyPoint)

    End Sub

    Public Sub SetControlText(ByRef ctlWithText As Control, ByVal sText As String)
        ' The thread test uses the parent, so the control must already have a Parent; off the UI
        ' thread the call re-enters this method through Invoke, which waits until the UI thread
        ' has set the text.
        If ctlWithText.Parent.InvokeRequired Then
            Dim d As New SetControlTextDelegate(AddressOf SetControlText)
            ctlWithText.Parent.Invoke(d, New Object() {ctlWithText, sText})
        Else
            ctlWithText.Text = sText
        End If
    End Sub

    Public Function ApplicationIsActivated() As Boolean
        ' True only when the foreground window belongs to this process; with no foreground window
        ' the handle is zero and the result is False.
        Dim activatedHandle As IntPtr = GetForegroundWindow()

        If activatedHandle = IntPtr.Zero Then
            Return False
        End If
        Dim procId As Integer = Process.GetCurrentProcess.Id
        Dim activeProcId As Integer
        GetWindowThreadProcessId(activatedHandle, activeProcId)
        Return activeProcId = procId
    End Function

    <DllImport("user32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' GetWindowThreadProcessId writes the owning process id into processId and returns the thread
    ''' id, which is ignored here.
    ''' </summary>
    <DllImport("user32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetWindowThreadProcessId(ByVal handle As IntPtr, ByRef processId As Integer) As Integer
    End Function

    ''' <summary>
    ''' Lays out only the Button children of parent_control in a grid of iRows rows, in Controls
    ''' order, left to right then top to bottom; other children are not moved.
    ''' </summary>
    Public Sub FitButtonsToParent(ByRef parent_control As Control, ByVal iRows As Integer)
        Try
            Dim SpaceTop As Integer
            Dim e As System.Collections.IEnumerator
            Dim v As Control
            Dim PitchHeight As Integer
            Dim Pitch As Integer
            Dim SpaceLeft As Integer
            Dim NColumns As Integer
            Dim NButtons As Integer
            Dim X As Integer
            Dim Y As Integer
            Dim c As Control

            ' Get the number of buttons.
            NButtons = 0
            e = parent_control.Controls.GetEnumerator
            Do While e.MoveNext()
                c = DirectCast(e.Current, Control)
                If TypeOf c Is Button Then NButtons = NButtons + 1
            Loop

            ' No buttons means nothing to lay out, and an iRows of zero would divide by zero
            ' below.
            If NButtons = 0 Or iRows = 0 Then Exit Sub

            ' Columns round up: 7 buttons in 3 rows gives 7 \ 3 = 2 with remainder 1, so 3
            ' columns, and the last row holds one button.
            NColumns = NButtons \ iRows
            'If you have a remainder make sure to show it
            If NButtons Mod iRows > 0 Then NColumns = NColumns + 1
            ' Position the buttons.
            Dim parentHeight As Integer = parent_control.Height - 2
            ' / yields a Double that is rounded to even when stored in an Integer: height 102
            ' gives parentHeight 100, 100 / 3 = 33.33 becomes 33, and SpaceTop = (100 - 99) / 2 =
            ' 0.5 becomes 0.
            PitchHeight = parentHeight / iRows
            SpaceTop = (parentHeight - iRows * PitchHeight) / 2

            Dim parentWidth As Integer = parent_control.Width - 2
            Pitch = parentWidth / NColumns
            SpaceLeft = (parentWidth - NColumns * Pitch) / 2

            X = 0 : Y = 0
            e = parent_control.Controls.GetEnumerator
            Do While e.MoveNext()
                v = DirectCast(e.Current, Control)
                If TypeOf v Is Button Then
                    ' Two pixels come off each height as a gap between rows; widths get no gap.
                    v.Height = PitchHeight - 2
                    v.Width = Pitch
                    v.Top = SpaceTop + PitchHeight * Y
                    v.Left = SpaceLeft + Pitch * X
                    X = X + 1
                    If X >= NColumns Then
                        X = 0 : Y = Y + 1

                    End If
                End If
            Loop
        Catch ex As Exception
            ' Layout errors are shown to the user, not rethrown.
            MsgBox(ex.Message)
        End Try

    End Sub

	Public Sub SetFocusToTextBox(ByRef txtBox As TextBox)
		txtBox.Focus()
		txtBox.SelectionStart = 0
		' Selecting the whole text after focusing lets the next keystroke replace it.
		txtBox.SelectionLength = Len(txtBox.Text)
	End Sub

	Public Sub SetFocusToComboBox(ByRef cbo As ComboBox)
		cbo.Focus()
	End Sub

	Public Sub SetCursorToEnd(ByVal txt As TextBox)
		txt.SelectionStart = txt.Text.Length
		' Selecting with length 0 leaves the caret after the last character with nothing selected.
		txt.Select(txt.SelectionStart, 0)
	End Sub

	''' <summary>
	''' Records keys as a comma-separated list of KeyValue codes instead of typing them; e.Handled
	''' is always set and KeyPress swallows the characters, so the text changes only here or by
	''' backspace.
	''' </summary>
	Public Sub txtScanKey_KeyDown(sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
		Dim tb As TextBox
		tb = sender

		If e.KeyValue = Keys.LineFeed Or e.KeyValue = Keys.Enter Or e.KeyValue = Keys.Back Then
			'Ignore linefeed, enter and back keys, otherwise they will be added to the list
		Else

			' With text "65" and key code 66 pressed, the array is loaded from the text if needed,
			' 66 is not among its entries, the text becomes "65,66" and the array is re-split to
			' {"65","66"}; pressing 66 again leaves the text unchanged.
			If tb.Text.Length > 0 Then
				'continue with last list
				If asScanKeys Is Nothing Then
					asScanKeys = Split(tb.Text, ",", -1, CompareMethod.Binary)
				End If
				'check if key already in list based on it values
				Dim lstKeys As IList(Of String) = asScanKeys
				If Not lstKeys.Contains(e.KeyValue) Then
					'begin new list
					asScanKeys = Split(tb.Text, ",", -1, CompareMethod.Binary)
					'now add main key to list
					tb.Text += "," & e.KeyValue
				End If
				asScanKeys = tb.Text.Split(","c)
			Else
				'new list
				ReDim asScanKeys(0)
				asScanKeys(0) = e.KeyValue
				tb.Text = e.KeyValue
			End If
		End If


		e.Handled = True
	End Sub

	Public Sub SetScanKeysTextbox(ByRef txtScanKeys As TextBox)
		' The Static flag is shared by all calls, not kept per textbox: handlers are attached only
		' on the first call, to whichever textbox is passed then, while every call, including
		' those from LostFocus, reloads asScanKeys from the current text.
		Static bInitializeOnce As Boolean = True

		If bInitializeOnce Then
			bInitializeOnce = False

			AddHandler txtScanKeys.KeyPress, AddressOf txtScanKeys_KeyPress
			AddHandler txtScanKeys.KeyUp, AddressOf txtScanKeys_KeyUp
			AddHandler txtScanKeys.KeyDown, AddressOf txtScanKey_KeyDown
			AddHandler txtScanKeys.LostFocus, AddressOf txtScanKeys_LostFocus

		End If

		'display the scan key in a txtbox if craddle in com0com mode ... 
		'recv from the com0com driver are filtererd to add this info in
		'The textbox can have mutilple values separated by commas
		If txtScanKeys.Text.Length > 0 Then
			asScanKeys = Split(txtScanKeys.Text, ",", -1, CompareMethod.Binary)
		Else
			asScanKeys = Nothing
		End If

	End Sub

	Public Sub txtScanKeys_KeyPress(sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
		' Backspace is the only character let through, so entries can be deleted by hand; KeyDown
		' writes the key codes instead.
		If e.KeyChar <> vbBack Then
			e.Handled = True
		End If
	End Sub

	Public Sub txtScanKeys_KeyUp(sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
		If e.KeyValue <> Keys.Back Then
			'allow direct input back space
			e.Handled = True
		End If
	End Sub

	Public Sub txtScanKeys_LostFocus(sender As Object, ByVal e As EventArgs)
		'Set up data validation and values
		'display the scan key in a txtbox if craddle in com0com mode ... 
		'recv from the com0com driver are filtererd to add this info in
		Dim txtScanKeys As TextBox = sender
		' Re-reads the text after manual backspace edits so the array matches the box again.
		SetScanKeysTextbox(txtScanKeys)
	End Sub

	Public Sub showContextMenuAtLocation(ByVal location As Point, ByRef cms As ContextMenuStrip)
		cms.Show(location)
	End Sub

	''' <summary>
	''' Runs on the UI thread and blocks it for iMS milliseconds, so Update forces the new colour to
	''' paint before Sleep; the text stays, and only the back colour is restored.
	''' </summary>
	Public Sub FlashResult(ByVal sTxt As String, ByRef ctl As Control, ByVal cColor As Color, Optional ByVal iMS As Integer = 200)
		Dim colorOriginal As Color = ctl.BackColor
		ctl.Text = sTxt
		ctl.BackColor = cColor
		ctl.Update()

		'Pause briefly
		System.Threading.Thread.Sleep(iMS)

		ctl.BackColor = colorOriginal
	End Sub

	''' <summary>
	''' Sizes picBox to the largest rectangle with sizeBase's aspect ratio that fits inside the
	''' panel less the border on each side, then centres it in the whole panel.
	''' </summary>
	Public Sub centerPicInPanel(ByVal pnl As Panel, ByVal picBox As PictureBox, ByVal sizeBase As Size, Optional ByVal iBorderInPixels As Integer = 4)
		Dim iWidth As Integer = pnl.Width - (2 * iBorderInPixels)
		Dim iHeight As Integer = pnl.Height - (2 * iBorderInPixels)

		Dim dblPnl As Double = iWidth / iHeight
		Dim dblBase As Double = sizeBase.Width / sizeBase.Height

		If pnl.Visible = False Then pnl.Visible = True
		If picBox.Visible = False Then picBox.Visible = True

		Dim iNewWidth As Integer
		Dim iNewHeight As Integer
		' Panel 208x108 with border 4 gives 200x100 and ratio 2.0; base 400x300 gives 1.333; 2.0 /
		' 1.333 = 1.5 is not below 1, so height is 100 and width 100 x 1.333 = 133. A relatively
		' narrower panel fills the width instead.
		If dblPnl / dblBase < 1.0 Then
			iNewWidth = iWidth
			iNewHeight = iNewWidth / dblBase
		Else
			iNewHeight = iHeight
			iNewWidth = iNewHeight * dblBase
		End If

		' The computed box keeps sizeBase's ratio, so stretching does not distort the image when
		' sizeBase matches the image's own size.
		picBox.SizeMode = PictureBoxSizeMode.StretchImage
		picBox.Parent = pnl
		picBox.BringToFront()

		picBox.Height = iNewHeight
		picBox.Width = iNewWidth

		'center
		pnl.BringToFront()
		picBox.Top = (pnl.Height - picBox.Height) / 2
		picBox.Left = (pnl.Width - picBox.Width) / 2

	End Sub

	Public Sub SetBoundsManual(ByRef ctlToMatch As Control, ByRef ctlYourControl As Control, ByRef frmParent As Form)
		'this changes the cross thread call to allow updates
		If frmParent.InvokeRequired Then
			' Off the UI thread the same arguments go back through Invoke, which waits for the UI
			' thread to run this method; errors while setting bounds there are swallowed.
			Dim d As New SetBoundsTextDelegate(AddressOf SetBoundsManual)
			frmParent.Invoke(d, New Object() {ctlToMatch, ctlYourControl, frmParent})
		Else
			Try
				' Coordinates are copied as they are, so the controls line up on screen only when
				' both share a parent.
				ctlYourControl.Left = ctlToMatch.Left
				ctlYourControl.Top = ctlToMatch.Top
				ctlYourControl.Width = ctlToMatch.Width
				ctlYourControl.Height = ctlToMatch.Height
			Catch ex As Exception

			End Try
		End If


	End Sub

	''' <summary>
	''' Walks up the Parent chain until a Form is found, returning a Form passed in as itself, and
	''' Nothing for Nothing or for a control not placed on a form.
	''' </summary>
	Public Function GetParentForm(ByVal parent As System.Windows.Forms.Control) As Form
		Dim frmWinParent As System.Windows.Forms.Form =
		  TryCast(parent, System.Windows.Forms.Form)

		' Test whether the cast succeeded.
		If frmWinParent IsNot Nothing Then
			Return frmWinParent
		ElseIf parent IsNot Nothing Then
			' The recursive call.
			Return GetParentForm(parent.Parent)
		Else
			Return Nothing
		End If
	End Function

	Public Sub ForceHex(ByVal kp As System.Windows.Forms.KeyPressEventArgs)
		' Allows 0-9, A-F in either case, backspace and space; any other key has its KeyChar
		' replaced by the null character so no character is entered.
		If Not (kp.KeyChar Like "[0-9]" _
				   Or kp.KeyChar Like "[ABCDEFabcdef]" _
				   Or kp.KeyChar = vbBack _
				   Or Asc(kp.KeyChar) = 32) Then
			kp.KeyChar = Chr(0)
		End If

	End Sub

	Public Sub AddFileLinesAsListItems(sFile As String, ByRef lstBox As Object, Optional ByRef scUpdate As System.Collections.Specialized.StringCollection = Nothing)
		Try
			' lstBox is late-bound and the type test is exact, so subclasses of ListBox or
			' ComboBox are skipped silently, as are file errors caught below.
			If lstBox.GetType Is GetType(ListBox) Or lstBox.GetType Is GetType(ComboBox) Then
				Dim sData As String
				Using MyReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(sFile)
					Do While MyReader.Peek() <> -1
						sData = MyReader.ReadLine()
						' Lines already in the list are skipped, so duplicates are added once;
						' scUpdate is created on first use and collects only the lines actually
						' added, returned to the caller by reference.
						If Not lstBox.Items.Contains(sData) Then
							lstBox.Items.add(sData)
							If scUpdate Is Nothing Then scUpdate = New Specialized.StringCollection
							scUpdate.Add(sData)
						End If
					Loop
				End Using
			End If
		Catch ex As Exception

		End Try
	End Sub

	Public Function ExportGridDataToCSV(ByVal sFile As String, ByVal dgv As DataGridView) As Boolean
		' The writer is opened before the Try, so a failure to create the file propagates to the
		' caller instead of returning False; an existing file is overwritten.
		Dim objWriter As New System.IO.StreamWriter(sFile)
		Try
			'Write Column Header Names
			If dgv.Rows.Count > 0 Then
				For Each dgvColumn As DataGridViewColumn In dgv.Columns
					If dgvColumn.Index = dgv.Columns.Count - 1 Then
						' Headers are written without quotes.
						objWriter.WriteLine(dgvColumn.HeaderText)
					Else
						objWriter.Write(dgvColumn.HeaderText & ",")
					End If
				Next

				For Each dgvRow As DataGridViewRow In dgv.Rows
					For Each dgvCell As DataGridViewCell In dgvRow.Cells
						' A cell ends its line when its column index is the last one, so each row
						' ends with that column's cell.
						If dgvCell.OwningColumn.Index = dgv.Columns.Count - 1 Then
							If Not dgvCell.Value Is Nothing Then
								objWriter.WriteLine("""" & dgvCell.Value.ToString.Replace("""", """""") & """")
							Else
								objWriter.WriteLine("")
							End If
						Else
							If Not dgvCell.Value Is Nothing Then
								' A value abc is written as "abc", with any quote doubled, and an
								' empty cell as a bare comma.
								objWriter.Write("""" & dgvCell.Value.ToString.Replace("""", """""") & """" & ",")
							Else
								objWriter.Write(",")
							End If
						End If
					Next
				Next
			End If

			Return True
		Catch ex As Exception
			MsgBox("Error Creating .csv File: " & ex.Message)
			Return False
		Finally
			objWriter.Close()
			objWriter.Dispose()
		End Try
	End Function
End Module
