Imports System.Runtime.InteropServices

Public Class ActiveTests
    <DllImport("libX11")>
    Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")>
    Private Shared Function XDefaultRootWindow(dpy As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")>
    Private Shared Function XSetInputFocus(dpy As IntPtr, window As IntPtr, revertTo As Integer, time As IntPtr) As Integer
    End Function
    <DllImport("libX11")>
    Private Shared Function XSync(dpy As IntPtr, discard As Boolean) As Integer
    End Function
    <DllImport("libX11")>
    Private Shared Function XCloseDisplay(dpy As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Gives the focus to a window, as a window manager or xdotool would; Nothing gives it to the
    ''' X server's own root window.
    ''' </summary>
    Private Shared Sub Focus(window As IntPtr?)
        ' A null name makes Xlib use the DISPLAY environment variable. Each call opens and closes
        ' its own connection.
        Dim dpy As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' A revertTo of 0 is RevertToNone, and a time of zero is CurrentTime. A window of
        ' IntPtr.Zero is None, which leaves no window with the focus.
        XSetInputFocus(dpy, If(window, XDefaultRootWindow(dpy)), 0, IntPtr.Zero)
        ' XSync waits until the server has handled the focus request, so the next assertion sees
        ' the new focus.
        XSync(dpy, False)
        XCloseDisplay(dpy)
    End Sub

    <Fact>
    Public Sub ActiveOnlyWhileAWindowOfThisProgramHasTheFocus()
        Using frm As New Form With {.Text = "Active test"}
            frm.Show()
            ' DoEvents lets the form be created and shown before it is given the focus.
            Application.DoEvents()
            Focus(frm.Handle)
            Assert.True(ApplicationIsActivated())

            ' Neither the root window nor None belongs to this program, so both must read as
            ' inactive.
            Focus(Nothing)
            Assert.False(ApplicationIsActivated())
            Focus(IntPtr.Zero)
            Assert.False(ApplicationIsActivated())
        End Using
    End Sub
End Class
