Imports System.Reflection

''' <summary>
''' Drives modal dialogs from a timer on the test's own thread, as a user would.
''' </summary>
Friend Module DialogDriver
    Private m_pending As Timer

    ''' <summary>
    ''' Looks every 50 ms for what find gives; the first time it is there, act runs on it.
    ''' </summary>
    Private Function WhenFound(Of T As Class)(find As Func(Of T), act As Action(Of T)) As Timer
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim found As T = find()
                                 If found IsNot Nothing Then
                                     tmr.Dispose()
                                     act(found)
                                 End If
                             End Sub
        tmr.Start()
        Return tmr
    End Function

    ''' <summary>
    ''' Runs act once a visible form of type T is open; a form still open two seconds later is
    ''' closed, so that a dialog that fails to close fails its test instead of hanging.
    ''' </summary>
    Sub WhenShown(Of T As Form)(act As Action(Of T))
        ' A test that failed before its dialog opened leaves no timer behind to drive the next one's.
        If m_pending IsNot Nothing Then m_pending.Dispose()
        m_pending = WhenFound(Function() Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible),
                              Sub(f)
                                  Dim guard As New Timer With {.Interval = 2000}
                                  AddHandler guard.Tick, Sub()
                                                             guard.Dispose()
                                                             If Not f.IsDisposed Then f.Close()
                                                         End Sub
                                  guard.Start()
                                  act(f)
                              End Sub)
    End Sub

    ''' <summary>
    ''' Closes the next message box and hands back its text through the returned list.
    ''' </summary>
    Function CloseNextMessageBox() As List(Of String)
        Dim seen As New List(Of String)
        WhenFound(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox")),
                  Sub(f)
                      seen.Add(String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)) & " " & MessageText(f))
                      f.Close()
                  End Sub)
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
        WhenFound(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "DialogForm"),
                  Sub(dlg)
                      dlg.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                      dlg.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                  End Sub)
    End Sub

    ''' <summary>
    ''' Calls a control's protected On... method, as the window would on input.
    ''' </summary>
    Sub Raise(ctl As Control, sMethod As String, e As EventArgs)
        GetType(Control).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {e})
    End Sub
End Module
