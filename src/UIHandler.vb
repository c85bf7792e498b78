Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' An ItemWithID but also has a string for Type.
''' </summary>
''' <remarks></remarks>
Public Class ItemWithIDAndType
    Inherits ItemWithID
    Public Type As String
    Public Sub New(ByVal sValue As String, ByVal sID As String, ByVal sType As String)
        MyBase.New(sValue, sID)
        Type = sType
    End Sub
    Public Overrides Function ToString() As String
        ' The result is the base text followed by ": " and Type. ToStringBase returns the text
        ' without the type.
        Return MyBase.ToString() + ": " + Type
    End Function
    Public Function ToStringBase() As String
        Return MyBase.ToString()
    End Function
End Class

''' <summary>
''' ItemWithID but also has a yes/no boolean - "Required" with text appened.
''' </summary>
''' <remarks></remarks>
Public Class ItemWithIDAndRequired
    Inherits ItemWithID
    Public Required As Boolean
    Public Sub New(ByVal sValue As String, ByVal sID As String, ByVal bRequired As Boolean)
        MyBase.New(sValue, sID)
        Required = bRequired
    End Sub
    Public Overrides Function ToString() As String
        ' Both branches are constants, so IIf evaluating both of them has no side effect.
        Return MyBase.ToString() & IIf(Required = True, " - Required", " - Not Required")
    End Function
End Class

''' <summary>
''' ItemWithID Linked to a DataRow to pull more info
''' </summary>
''' <remarks></remarks>
Public Class ItemWithIDAndDataRow
    Inherits ItemWithID
    Public DRData As DataRow
    Public Sub New(ByVal sValue As String, ByVal iID As Integer, ByVal DR As DataRow)
        MyBase.New(sValue, iID)
        DRData = DR
    End Sub
End Class

''' <summary>
''' Drop in replacement for Listview item, supports ID
''' </summary>
''' <remarks></remarks>
Public Class ListItemWithID
    Inherits ListViewItem
    Public Value As String = ""
    Public ID As String = ""
    Public Sub New()
        Value = ""
        ' The Integer -1 is stored as the string "-1".
        ID = -1
    End Sub
    Public Sub New(ByVal sValue As String, ByVal sID As String)
        Value = sValue
        ID = sID
    End Sub
    Public Overrides Function ToString() As String
        Return Value
    End Function

    ''' <summary>
    ''' This is a linear scan that returns the first index whose ID matches, or -1 when there is
    ''' none. It throws if any entry in the list is not a ListItemWithID.
    ''' </summary>
    Public Shared Function GetListIdIndex(ByVal iID As ListItemWithID, ByVal lst As ListBox) As Integer
        Dim iIndex As Integer
        iIndex = -1
        For i As Integer = 0 To lst.Items.Count - 1
            Dim item As ListItemWithID = CType(lst.Items(i), ListItemWithID)
            If iID.ID = item.ID Then
                iIndex = i
                Exit For
            End If
        Next
        Return iIndex
    End Function

End Class

Public Class ItemWithIDAndObject
    Inherits ItemWithID
    Public oObject As Object
    Public Sub New(ByVal sValue As String, ByVal iID As Integer, ByVal o As Object)
        MyBase.New(sValue, iID)
        oObject = o
    End Sub
End Class

Public Class cMeasureString
    <DllImport("user32.dll", EntryPoint:="DrawText")>
    Private Shared Function DrawText(ByVal hdc As IntPtr, ByVal lpStr As String, ByVal nCount As Int32, ByRef lpRect As NativeRect, ByVal wFormat As Int32) As Int32
    End Function
    <DllImport("user32.dll", EntryPoint:="GetDC")>
    Private Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
    Private Shared Function ReleaseDC(ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="SelectObject")>
    Private Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    End Function

    Private Const DT_EDITCONTROL = &H2000
    Private Const DT_CALCRECT = &H400
    Private Const DT_WORDBREAK = &H10

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure NativeRect
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32

        Public Sub New(ByVal r As Rectangle)
            Me.Left = r.Left
            Me.Top = r.Top
            Me.Bottom = r.Bottom
            Me.Right = r.Right
        End Sub
    End Structure


    Public Shared Function MeasureString(ByVal gr As Graphics, ByVal text As String, ByVal rect As Rectangle, ByVal textboxControl As Boolean) As Size
        Dim drawRect As New NativeRect(rect)
        ' Between GetHdc and ReleaseHdc the Graphics object cannot be used, so the two calls must
        ' stay paired around the native call.
        Dim hdc As IntPtr = gr.GetHdc

        ' With DT_CALCRECT, DrawText only computes the rectangle and draws nothing. With
        ' DT_WORDBREAK, the width comes from rect and the height grows to fit the wrapped lines.
        Dim formatFlags As Integer = DT_CALCRECT Or DT_WORDBREAK

        If textboxControl Then
            formatFlags = formatFlags Or DT_EDITCONTROL
        End If

        cMeasureString.DrawText(hdc, text, text.Length, drawRect, formatFlags)
        gr.ReleaseHdc(hdc)

        ' Return size of text. Adjust height little bit
        Return New Size(drawRect.Right - drawRect.Left, drawRect.Bottom - drawRect.Top + (If(textboxControl, 6, 0)))
    End Function

    Public Shared Function MeasureString(ByVal control As Control, ByVal text As String, ByVal rect As Rectangle) As Size
        Dim textSize As Size = Size.Empty

        ' ToHfont creates a new GDI font handle that belongs to this method, and DeleteObject
        ' below releases it.
        Dim fontHandle As IntPtr = control.Font.ToHfont
        Dim hdc As IntPtr = cMeasureString.GetDC(control.Handle)

        Using gr As Graphics = Graphics.FromHdc(hdc)
            ' The font must be selected into the device context before measuring, because DrawText
            ' measures with whatever font the DC currently holds.
            Dim oldObject As IntPtr = cMeasureString.SelectObject(hdc, fontHandle)

            textSize = cMeasureString.MeasureString(gr, text, rect, TypeOf control Is TextBox)

            ' Put the previous object back before deleting the font handle, so the DC never holds
            ' a deleted GDI object.
            cMeasureString.SelectObject(hdc, oldObject)

            cMeasureString.DeleteObject(fontHandle)
        End Using

        ' Release the window DC only after the Graphics built on it has been disposed by the Using
        ' block.
        cMeasureString.ReleaseDC(control.Handle, hdc)

        Return textSize
    End Function

    ''' <summary>
    ''' Scales the font in a label to fill its size. With AutoScale in VS/vb.net this has the annoying side dist of resizing
    ''' the control when autosize times up (in set designer properties in vb.net, may be call on resize events. This also has
    ''' the downside of any Text Needs to be setup in designer first as it strips and uses text on control
    ''' </summary>
    ''' <param name="lbl">The form label to resize</param>
    ''' <param name="frmParentForm">The parent form this control belongs to.</param>
    ''' <param name="bMultiLine">Is the label has multiline set to true.</param>
    ''' <remarks>Updated for multiline attempts, GDI may be able to measure multileine. Currently FitTextToLables is broken for multiline</remarks>
    Public Shared Sub FitTextToLabel(ByRef lbl As Control, ByVal frmParentForm As Form, ByVal bMultiLine As Boolean, Optional ByVal iPercentage As Integer = 100)
        ' Empty text leaves the font unchanged.
        If lbl.Text.Length > 0 Then
            Dim iFontSize As Integer = 7
            Dim dResizeRatio As Double = iPercentage / 100
            ' The target is the control size less 3 pixels, scaled by the percentage. For example,
            ' width 103 at 80 percent gives 80.
            Dim iTargetWidth As Integer = (lbl.Width - 3) * dResizeRatio
            Dim iTargetHeight As Integer = (lbl.Height - 3) * dResizeRatio

            If Not bMultiLine Then
                Using gr As Graphics = frmParentForm.CreateGraphics
                    Dim wSmallestFont = 6
                    Dim wBiggestFont = 40
                    ' If no size fits, the result stays at the smallest size, so the text can
                    ' still overflow the label.
                    iFontSize = wSmallestFont

                    ' Binary search for the largest size in 6..40 whose text fits. The first probe
                    ' is 23. If it fits, the range becomes 24..40 with a probe of 32; otherwise it
                    ' becomes 6..22 with a probe of 14. About six measurements are made.
                    While wBiggestFont >= wSmallestFont
                        Dim wMedSize = ((wBiggestFont - wSmallestFont) \ 2) + wSmallestFont
                        Using wFont As Font = New Font(lbl.Font.Name, wMedSize, lbl.Font.Style)
                            ' The appended "m" makes the measured width one wide character longer
                            ' than the text, leaving a margin inside the target.
                            Dim wMeasuredString As SizeF = gr.MeasureString(lbl.Text & "m", wFont)
                            If wMeasuredString.Width <= iTargetWidth AndAlso wMeasuredString.Height <= iTargetHeight Then
                                iFontSize = wMedSize
                                wSmallestFont = wMedSize + 1
                            ElseIf wMeasuredString.Width > iTargetWidth OrElse wMeasuredString.Height > iTargetHeight Then
                                '' too big, go down
                                wBiggestFont = wMedSize - 1
                            End If
                        End Using
                    End While
                End Using

                ' The new font always keeps the original name and style; only the size changes.
                lbl.Font = New Font(lbl.Font.Name, iFontSize, lbl.Font.Style)
            Else
                Dim wSmallestFont = 7
                Dim wBiggestFont = 40
                iFontSize = wSmallestFont

                Using lbl2 As New Label
                    lbl2.Bounds = lbl.Bounds
                    ' The measuring label keeps the same size as the real one, so word wrapping
                    ' matches. The measurement uses this copy's own window handle.
                    lbl2.Location = New Drawing.Point(500, 500)
                    lbl2.Text = lbl.Text
                    lbl2.Font = lbl.Font

                    While wBiggestFont >= wSmallestFont
                        Dim wMedSize = ((wBiggestFont - wSmallestFont) \ 2) + wSmallestFont

                        Using wFont As Font = New Font(lbl2.Font.Name, wMedSize, lbl2.Font.Style)
                            lbl2.Font = wFont
                            Dim wMeasuredString As Size = cMeasureString.MeasureString(lbl2, lbl2.Text & "m", lbl2.Bounds)
                            If wMeasuredString.Width <= iTargetWidth AndAlso wMeasuredString.Height <= iTargetHeight Then
                                iFontSize = wMedSize
                                wSmallestFont = wMedSize + 1
                            ElseIf wMeasuredString.Width > iTargetWidth OrElse wMeasuredString.Height > iTargetHeight Then
                                '' too big, go down
                                wBiggestFont = wMedSize - 1
                            End If
                        End Using
                    End While

                End Using

                lbl.Font = New Font(lbl.Font.Name, iFontSize, lbl.Font.Style)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Fonts are shared by every call and every label, and nothing removes or disposes them.
    ''' The key is the font name followed by the size and the style, for example "Arial12Bold".
    ''' </summary>
    Private Shared htFontCache As New Hashtable
    ''' <summary>
    ''' Scales the font in a label to fill its size. With AutoScale in VS/vb.net this has the annoying side dist of resizing
    ''' the control when autosize times up (in set designer properties in vb.net, may be call on resize events. This also has
    ''' the downside of any Text Needs to be setup in designer first as it strips and uses text on control
    ''' 
    ''' Attempt to keep each size seperate control can load the same font.
    ''' </summary>
    ''' <param name="lbl">The form label to resize</param>
    ''' <param name="frmParentForm">The parent form this control belongs to.</param>
    ''' <param name="bMultiLine">Is the label has multiline set to true.</param>
    ''' <remarks>Updated for multiline attempts, GDI may be able to measure multileine. Currently FitTextToLables is broken for multiline</remarks>
    Public Shared Sub FitTextToLabelWithFontCache(ByRef lbl As Control, ByVal frmParentForm As Form, ByVal bMultiLine As Boolean, Optional ByVal iPercentage As Integer = 100)
        If lbl.Text.Length > 0 Then
            Dim iFontSize As Integer = 7
            Dim dResizeRatio As Double = iPercentage / 100
            Dim iTargetWidth As Integer = (lbl.Width - 3) * dResizeRatio
            Dim iTargetHeight As Integer = (lbl.Height - 3) * dResizeRatio
            Dim sKey As String = ""

            If Not bMultiLine Then
                Using gr As Graphics = frmParentForm.CreateGraphics
                    Dim wSmallestFont = 6
                    Dim wBiggestFont = 40
                    iFontSize = wSmallestFont

                    While wBiggestFont >= wSmallestFont
                        Dim wMedSize = ((wBiggestFont - wSmallestFont) \ 2) + wSmallestFont
                        sKey = lbl.Font.Name & CStr(wMedSize) & lbl.Font.Style.ToString

                        Dim wFont As Drawing.Font = Nothing
                        If htFontCache.ContainsKey(sKey) Then
                            ' A cached font is reused without disposing it after measuring, unlike
                            ' the uncached version.
                            wFont = CType(htFontCache.Item(sKey), Drawing.Font)
                        Else
                            wFont = New Font(lbl.Font.Name, wMedSize, lbl.Font.Style)
                            htFontCache.Item(sKey) = wFont
                        End If

                        Dim wMeasuredString As SizeF = gr.MeasureString(lbl.Text & "m", wFont)

                        If wMeasuredString.Width <= iTargetWidth AndAlso wMeasuredString.Height <= iTargetHeight Then
                            iFontSize = wMedSize
                            wSmallestFont = wMedSize + 1
                        ElseIf wMeasuredString.Width > iTargetWidth OrElse wMeasuredString.Height > iTargetHeight Then
                            '' too big, go down
                            wBiggestFont = wMedSize - 1
                        End If
                    End While

                End Using
                sKey = lbl.Font.Name & CStr(iFontSize) & lbl.Font.Style.ToString
                If htFontCache.ContainsKey(sKey) Then
                    ' The cached instance is assigned directly, so several labels can hold the
                    ' same Font object.
                    lbl.Font = CType(htFontCache.Item(sKey), Drawing.Font)
                Else
                    lbl.Font = New Font(lbl.Font.Name, iFontSize, lbl.Font.Style)
                    htFontCache.Item(sKey) = lbl.Font
                End If

            Else
                Dim wSmallestFont = 7
                Dim wBiggestFont = 40
                iFontSize = wSmallestFont

                Using lbl2 As New Label
                    lbl2.Bounds = lbl.Bounds
                    lbl2.Location = New Drawing.Point(500, 500)
                    lbl2.Text = lbl.Text
                    lbl2.Font = lbl.Font

                    While wBiggestFont >= wSmallestFont
                        Dim wMedSize = ((wBiggestFont - wSmallestFont) \ 2) + wSmallestFont
                        Dim wFont As Drawing.Font = Nothing
                        sKey = lbl.Font.Name & CStr(wMedSize) & lbl.Font.Style.ToString

                        If htFontCache.ContainsKey(sKey) Then
                            wFont = CType(htFontCache.Item(sKey), Drawing.Font)
                        Else
                            wFont = New Font(lbl.Font.Name, wMedSize, lbl.Font.Style)
                            htFontCache.Item(sKey) = wFont
                        End If

                        lbl2.Font = wFont
                        Dim wMeasuredString As Size = cMeasureString.MeasureString(lbl2, lbl2.Text & "m", lbl2.Bounds)

                        If wMeasuredString.Width <= iTargetWidth AndAlso wMeasuredString.Height <= iTargetHeight Then
                            iFontSize = wMedSize
                            wSmallestFont = wMedSize + 1
                        ElseIf wMeasuredString.Width > iTargetWidth OrElse wMeasuredString.Height > iTargetHeight Then
                            '' too big, go down
                            wBiggestFont = wMedSize - 1
                        End If
                    End While

                End Using
                sKey = lbl.Font.Name & CStr(iFontSize) & lbl.Font.Style.ToString

                If htFontCache.ContainsKey(sKey) Then
                    lbl.Font = htFontCache.Item(sKey)
                Else
                    lbl.Font = New Font(lbl.Font.Name, iFontSize, lbl.Font.Style)
                    htFontCache.Item(sKey) = lbl.Font
                End If

            End If
        End If

    End Sub


End Class

<Serializable()> _
Public Class CBFormCtrl
    Private Shared m_format As DataFormats.Format

    Shared Sub New()
        ' The clipboard format is registered under the class's full type name, so every copy of
        ' this class in the process uses the same format.
        m_format = DataFormats.GetFormat(GetType(CBFormCtrl).FullName)
    End Sub

    Public Shared ReadOnly Property Format() As DataFormats.Format
        Get
            Return m_format
        End Get
    End Property

    Private m_ctrlName As String
    Private m_partialName As String
    Private m_propertyList As New Hashtable

    Public Property CtrlName() As String
        Get
            Return m_ctrlName
        End Get
        Set(ByVal value As String)
            m_ctrlName = value
        End Set
    End Property

    Public Property PartialName() As String
        Get
            Return m_partialName
        End Get
        Set(ByVal value As String)
            m_partialName = value
        End Set
    End Property

    Public ReadOnly Property PropertyList() As Hashtable
        Get
            Return m_propertyList
        End Get
    End Property

    Public Sub New(ByVal ctrl As Control)
        ' Only the type name and namespace are kept. The assembly is not recorded.
        CtrlName = ctrl.GetType.Name
        PartialName = ctrl.GetType.Namespace

        Dim pdc As System.ComponentModel.PropertyDescriptorCollection = System.ComponentModel.TypeDescriptor.GetProperties(ctrl)

        ' Only properties whose type is serializable are stored, so the whole record can be
        ' serialized. A property whose getter throws is traced and skipped, and the remaining
        ' properties are still copied.
        For Each pd As System.ComponentModel.PropertyDescriptor In pdc
            Try
                If (pd.PropertyType.IsSerializable = True) Then
                    m_propertyList.Add(pd.Name, pd.GetValue(ctrl))
                End If
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        Next pd
    End Sub
End Class
