''' <summary>
''' Draws a three-ring focus highlight around editable controls and removes it on focus loss.
''' AddHighlightHandlers walks a control tree and hooks the GotFocus and LostFocus handlers onto
''' leaf text boxes, combo boxes, check boxes and date pickers. On focus, three labels one, two and
''' three pixels larger on each side are placed behind the control in darker-to-lighter blues; on
''' focus loss they are removed and disposed. The label fields and the flag are shared module state
''' that tracks a single highlight. A second handler pair instead swaps the back colour, keeping the
''' original in m_BackColor.
''' </summary>
Public Module modHighlight

	Private m_bInHighlight As Boolean = False
	Public m_lblHighLight1 As Label
	Public m_lblHighLight2 As Label
	Public m_lblHighLight3 As Label
	Private m_BackColor As System.Drawing.Color


	Public Sub resetFlag()
		m_bInHighlight = False
	End Sub

	Public Sub HighlightControl_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
		'Default Highlight
		Dim ctl As Control = sender
		If TypeOf ctl Is TextBox Then
			If DirectCast(ctl, TextBox).ReadOnly Then Exit Sub
		End If
		' The flag set by addHighlight is cleared again once all three labels are in place.
		If addHighlightGradient(ctl) Then
			resetFlag()
		End If
	End Sub

	Public Sub HighlightControl_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim ctl As Control = sender
		removeHighlightGradient(ctl)
	End Sub

	Public Sub HighlightControl_GotFocus2(ByVal sender As System.Object, ByVal e As System.EventArgs)
		'Default Highlight
		'LightGoldenrodYellow
		Dim ctl As Control = sender
		If TypeOf ctl Is TextBox Then
			If DirectCast(ctl, TextBox).ReadOnly Then Exit Sub
		End If

		' One shared field keeps the original colour, so GotFocus2 and LostFocus2 must pair up on
		' one control at a time.
		m_BackColor = Nothing
		'Try to capture the current DataGridView backcolor
		'For Raptor DataGridViews set to nothing in form load
		Try
			m_BackColor = ctl.BackColor
			ctl.BackColor = Color.LightGoldenrodYellow
		Catch ex As Exception

		End Try
	End Sub

	Public Sub HighlightControl_LostFocus2(ByVal sender As System.Object, ByVal e As System.EventArgs)
		Dim ctl As Control = sender
		removeHighlightGradient(ctl)
		'Default backcolor change
		Try
			ctl.BackColor = m_BackColor
		Catch ex As Exception

		End Try
	End Sub

	Public Sub AddHighlightHandlers(ctls As Control.ControlCollection)
		For Each c As Control In ctls
			' Panels tagged "SKIP HIGHLIGHTING" are skipped with all their children; other
			' containers are searched but get no handlers themselves, and leaf controls go to the
			' single-control overload.
			If TypeOf c Is Panel And TypeOf c.Tag Is String Then
				If c.Tag = "SKIP HIGHLIGHTING" Then
					Continue For
				End If
			End If
			If c.HasChildren Then
				'Ignore highlights for controls that use .Text field for other purposes
				If TypeOf c Is ToolStrip Or TypeOf c Is ToolBar Or TypeOf c Is MenuStrip Then Continue For
				AddHighlightHandlers(c.Controls)
			Else
				AddHighlightHandlers(c)
			End If
		Next
	End Sub

	Public Sub AddHighlightHandlers(ctl As Control)
		'Add Highlight to textboxes and comboboxes
		'usually in an enable disable state
		If TypeOf ctl.Tag Is String Then
			If ctl.Tag = "SKIP HIGHLIGHTING" Then
				Exit Sub
			End If
		End If

		If TypeOf ctl.Tag Is Integer Then
			'AP_SetFlag.ShowDialog() requires data to be entgered as flag values/numbers , do not highlight
			Exit Sub
		End If

		If (TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Or TypeOf ctl Is CheckBox Or TypeOf ctl Is DateTimePicker) Then
			If ctl.Name <> "txtsearch" Then
				' Removing before adding keeps one subscription per event when the tree is walked
				' more than once; the name test is case-sensitive.
				RemoveHandler ctl.GotFocus, AddressOf HighlightControl_GotFocus
				AddHandler ctl.GotFocus, AddressOf HighlightControl_GotFocus
				RemoveHandler ctl.LostFocus, AddressOf HighlightControl_LostFocus
				AddHandler ctl.LostFocus, AddressOf HighlightControl_LostFocus
			End If
		End If
	End Sub

	Public Sub addHighlight(ByRef lbl As Label, ByRef ctl As Control, ByVal iBorder As Integer, ByVal cColor As Color)
		lbl = New Label
		lbl.Visible = True
		lbl.Width = ctl.Width + (iBorder * 2)
		lbl.Height = ctl.Height + (iBorder * 2)
		lbl.Top = ctl.Top - (iBorder)
		lbl.Left = ctl.Left - (iBorder)
		lbl.BackColor = cColor
		lbl.BringToFront()

		' Controls.Add puts each label at the back of the z-order and BringToFront lifts the
		' control above them, so the smallest, darkest label, added first, sits over the larger,
		' lighter ones and shows as rings.
		ctl.Parent.SuspendLayout()
		ctl.Parent.Controls.Add(lbl)
		ctl.BringToFront()
		ctl.Parent.ResumeLayout()
		m_bInHighlight = True
	End Sub

	Public Function addHighlightGradient(ByRef ctl As Control) As Boolean

		If Not m_lblHighLight1 Is Nothing Then
			If m_bInHighlight Then
				Return False
			End If
		End If

		addHighlight(m_lblHighLight1, ctl, 1, Color.FromArgb(111, 161, 217))
		addHighlight(m_lblHighLight2, ctl, 2, Color.FromArgb(159, 192, 230))
		addHighlight(m_lblHighLight3, ctl, 3, Color.FromArgb(207, 224, 242))
		Return True

	End Function

	Public Function removeHighlightGradient(ByRef ctl As Control) As Boolean
		If Not m_lblHighLight1 Is Nothing Then
			' A first label tagged "GOTFOCUS" keeps the highlight in place; otherwise the labels
			' are removed from the control's current parent, which must be the parent they were
			' added to.
			If m_lblHighLight1.Tag = "GOTFOCUS" Then
				Return False
			End If
		End If
		ctl.Parent.SuspendLayout()
		ctl.Parent.Controls.Remove(m_lblHighLight1)
		ctl.Parent.Controls.Remove(m_lblHighLight2)
		ctl.Parent.Controls.Remove(m_lblHighLight3)
		ctl.Parent.ResumeLayout()
		m_lblHighLight1?.Dispose()
		m_lblHighLight2?.Dispose()
		m_lblHighLight3?.Dispose()

		m_lblHighLight1 = Nothing
		m_lblHighLight2 = Nothing
		m_lblHighLight3 = Nothing

		Return True
	End Function


End Module
