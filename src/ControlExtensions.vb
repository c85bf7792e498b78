Imports System.Windows.Forms

Public Module ControlExtensions
    Private WM_SETREDRAW As Integer = 11
    ' Call this function to stop the form from redrawing
    Public Sub SuspendPaint(ByVal ctrl As Control)
        ' A zero wParam turns redraw off; every call must be paired with ResumePaint or the
        ' control stays unpainted.
        Dim msgSuspendUpdate As Message = Message.Create(ctrl.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        Dim window As NativeWindow = NativeWindow.FromHandle(ctrl.Handle)
        window.DefWndProc(msgSuspendUpdate)
    End Sub

    ' Call this to allow redraw again
    Public Sub ResumePaint(ByVal ctrl As Control)
        ' Create a C "true" boolean as an IntPtr
        Dim wparam As New IntPtr(1)
        Dim msgSuspendUpdate As Message = Message.Create(ctrl.Handle, WM_SETREDRAW, wparam, IntPtr.Zero)

        Dim window As NativeWindow = System.Windows.Forms.NativeWindow.FromHandle(ctrl.Handle)
        window.DefWndProc(msgSuspendUpdate)

        ' Turning redraw back on does not repaint by itself, so changes made while suspended need
        ' this.
        ctrl.Invalidate()

        If TypeOf ctrl Is Form Then
            ' Forms also repaint themselves and their children at once.
            DirectCast(ctrl, Form).Refresh()
        End If

    End Sub
End Module
