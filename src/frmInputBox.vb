''' <summary>
''' Shows a modal text prompt and returns what the user typed. ShowInputForm builds and sizes the
''' form, shows it as a dialog, returns the text together with the dialog result through dlgRst, and
''' then disposes the form. The accept button, and Enter in single-line mode, enforce the minimum
''' length before closing with OK.
''' </summary>
Public Class frmInputBox

    Private baseSize As New Size(303, 117)
    Private m_iMaxLen As Integer = 0
    Private m_iMinLen As Integer = -1

    Public Shared Function ShowInputForm(ByRef sTitle As String, ByVal bMultiLine As Boolean, Optional ByVal sDefault As String = " ", Optional ByVal sPasswordChar As String = "", Optional ByRef dlgRst As System.Windows.Forms.DialogResult = Windows.Forms.DialogResult.OK, Optional ByVal iFrmW As Integer = 312, Optional ByVal iFrmH As Integer = 127, Optional ByVal iMaxLen As Integer = 0, Optional ByVal iMinLen As Integer = -1) As String

        Dim input As New frmInputBox()
        ' Tag carries the minimum length to btnAccept_Click, and -1 turns the check off.
        input.Tag = iMinLen
        input.txtInput.MaxLength = iMaxLen

        input.Text = sTitle
        input.txtInput.PasswordChar = CChar(sPasswordChar)
        input.txtInput.Text = sDefault
        input.txtInput.Multiline = bMultiLine

        input.Size = New Size(iFrmW, iFrmH)
        dlgRst = input.ShowDialog()

        ' The text is returned even after Cancel, so callers tell the cases apart through dlgRst.
        ShowInputForm = input.txtInput.Text
        input.Dispose()
    End Function


    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        ' With a minimum of 3 and the text "ab", 2 < 3, so the message shows and the dialog stays
        ' open because DialogResult is left unset.
        If Me.Tag <> -1 Then
            If txtInput.Text.Length < Me.Tag Then
                MsgBox("Error, Length is incorrect, must be " & Me.Tag)
                Exit Sub
            End If
        End If

        ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub txtInput_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtInput.KeyDown
        If Not txtInput.Multiline Then
            If e.KeyCode = Keys.Enter Then
                ' Enter counts as accept only in single-line mode, so multi-line input can still
                ' take new lines.
                btnAccept_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub frmInputBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyRTL()
    End Sub

End Class
