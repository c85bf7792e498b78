Imports System.Reflection

''' <summary>
''' Drives modal dialogs from a timer on the test's own thread, as a user would.
''' </summary>
Friend Module DialogDriver
    Private m_pending As Timer

    ''' <summary>
    ''' Runs act once a visible form of type T is open; a form still open two seconds later is
    ''' closed, so that a dialog that fails to close fails its test instead of hanging.
    ''' </summary>
    Sub WhenShown(Of T As Form)(act As Action(Of T))
        ' A test that failed before its dialog opened leaves no timer behind to drive the next one's.
        If m_pending IsNot Nothing Then m_pending.Dispose()
        Dim tmr As New Timer With {.Interval = 50}
        m_pending = tmr
        AddHandler tmr.Tick, Sub()
                                 Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                 If f IsNot Nothing Then
                                     tmr.Dispose()
                                     Dim guard As New Timer With {.Interval = 2000}
                                     AddHandler guard.Tick, Sub()
                                                                guard.Dispose()
                                                                If Not f.IsDisposed Then f.Close()
                                                            End Sub
                                     guard.Start()
                                     act(f)
                                 End If
                             End Sub
        tmr.Start()
    End Sub

    ''' <summary>
    ''' Closes the next message box and hands back its text through the returned list.
    ''' </summary>
    Function CloseNextMessageBox() As List(Of String)
        Dim seen As New List(Of String)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If f.GetType().Name.Contains("MessageBox") Then
                                         tmr.Dispose()
                                         seen.Add(String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)) & " " & MessageText(f))
                                         f.Close()
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Return seen
    End Function

    Private Function MessageText(f As Form) As String
        Dim fld As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(fld Is Nothing, "", CStr(fld.GetValue(f)))
    End Function

    ''' <summary>
    ''' Answers the next open or save file dialog with sFile, typed into its file name box.
    ''' </summary>
    Sub AnswerFileDialog(sFile As String)
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim dlg As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "DialogForm")
                                 If dlg Is Nothing Then Return
                                 tmr.Dispose()
                                 dlg.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                                 dlg.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                             End Sub
        tmr.Start()
    End Sub

    ''' <summary>
    ''' Calls a control's protected On... method, as the window would on input.
    ''' </summary>
    Sub Raise(ctl As Control, sMethod As String, e As EventArgs)
        GetType(Control).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {e})
    End Sub
End Module
