' Sets the UI culture from the SelectedAppCulture setting, uses right-to-left layout when that
' culture reads right to left, and looks up localized strings. The shared culture is resolved by
' the first instance and then reused by every later one, while each instance loads the entry
' assembly's Global resources for itself. ApplyRTL runs after a form's controls exist, makes them
' inherit the form's direction and mirrors children inside panels and group boxes.
' UpdateResourceFile rewrites a .resx file, keeping existing entries except those marked for
' removal and appending keys it did not already contain.
Imports System.Reflection
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Threading

Public Class frmRTLBase
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Per instance, and it stays Nothing when the resources cannot be loaded.
    ''' </summary>
    Dim resMgr As System.Resources.ResourceManager = Nothing
    ''' <summary>
    ''' Shared by all instances and set once, on the first call to CreateLocalizedResources.
    ''' </summary>
    Shared CurCultureInfo As System.Globalization.CultureInfo = Nothing

    Public Sub New()
        MyBase.New()
        CreateLocalizedResources()
        Threading.Thread.CurrentThread.CurrentUICulture = CurCultureInfo
        ' Both checks read the same culture, so the layout flips exactly when that culture is
        ' right to left, and the invariant fallback keeps it left to right.
        If IsRightToLeftFromSettingOrCulture() AndAlso CurCultureInfo.TextInfo.IsRightToLeft Then
            Me.RightToLeft = Windows.Forms.RightToLeft.Yes
            Me.RightToLeftLayout = True
        End If
    End Sub

    ''' <summary>
    ''' Reads only the shared culture, so it depends on a form having been constructed first.
    ''' </summary>
    Public Shared Function IsRightToLeftFromSettingOrCulture() As Boolean
        Return CurCultureInfo.TextInfo.IsRightToLeft
    End Function

    Private Sub CreateLocalizedResources()

        If CurCultureInfo Is Nothing Then CurCultureInfo = GetCurrentCultureInfo()
        If resMgr Is Nothing Then
            Try
                ' The manager is kept only once it found its resources. Any failure is swallowed;
                ' while resMgr stays Nothing, lookups return an empty string.
                Dim mgr As New System.Resources.ResourceManager(Reflection.Assembly.GetEntryAssembly.GetName.Name & ".Global", Assembly.GetEntryAssembly)
                ' With tryParents set, a missing culture falls back to parent cultures. If no
                ' resources are found this throws, which leaves resMgr Nothing.
                mgr.GetResourceSet(CurCultureInfo, True, True)
                resMgr = mgr
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub ApplyRTL()

        For Each ctl In MyBase.Controls
            If TypeOf ctl Is System.Windows.Forms.Control Then
                DirectCast(ctl, System.Windows.Forms.Control).RightToLeft = Windows.Forms.RightToLeft.Inherit
                ' Recursion covers deeper descendants, while the mirroring below moves only direct
                ' children of containers.
                SetRTLRecursive(DirectCast(ctl, System.Windows.Forms.Control))
                If TypeOf ctl Is Panel OrElse TypeOf ctl Is GroupBox OrElse
                    ctl.GetType.IsSubclassOf(GetType(Panel)) Then
                    For Each ctrl As System.Windows.Forms.Control In ctl.Controls
                        ' Running ApplyRTL a second time mirrors the positions back.
                        ctrl.Location = CalculateRTL(ctrl.Location, ctl.Size, ctrl.Size)
                    Next
                End If
            Else
                If TypeOf ctl Is ToolStripDropDownItem Then
                    DirectCast(ctl, ToolStripDropDownItem).RightToLeft = Windows.Forms.RightToLeft.Inherit
                    SetRTLRecursive(DirectCast(ctl, ToolStripDropDownItem))
                End If
            End If
        Next
    End Sub

    Private Function CalculateRTL(ByVal currentPoint As Point, ByVal parentSize As Size, ByVal currentSize As Size) As Point
        ' A 50-wide child at X = 10 in a 200-wide panel moves to 200 - 50 - 10 = 140, and Y is
        ' unchanged.
        Return New Point(parentSize.Width - currentSize.Width - currentPoint.X, currentPoint.Y)
    End Function

    ''' <summary>
    ''' Walks the tree depth-first. A control that rejects the setting is skipped without stopping
    ''' the walk.
    ''' </summary>
    Private Sub SetRTLRecursive(ByVal ctl As System.Windows.Forms.Control)
        For Each c As System.Windows.Forms.Control In ctl.Controls
            Try
                c.RightToLeft = Windows.Forms.RightToLeft.Inherit
            Catch ex As Exception
            End Try

            If c.HasChildren Then
                SetRTLRecursive(c)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does the same for menu items through DropDownItems, because they are not in any Controls
    ''' collection.
    ''' </summary>
    Private Sub SetRTLRecursive(ByVal ctl As System.Windows.Forms.ToolStripDropDownItem)
        If ctl.HasDropDownItems Then
            For Each c As System.Windows.Forms.ToolStripDropDownItem In ctl.DropDownItems
                c.RightToLeft = Windows.Forms.RightToLeft.Inherit
                If c.HasDropDownItems Then
                    SetRTLRecursive(c)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' A missing, empty or unparsable culture name gives the invariant culture. Exceptions are
    ''' swallowed and caught by the fallback at the end.
    ''' </summary>
    Private Shared Function GetCurrentCultureInfo() As System.Globalization.CultureInfo
        Dim sCultureName As String
        Dim myCurrentCultureInfo As System.Globalization.CultureInfo = Nothing

        Try
            sCultureName = ""
            sCultureName = My.Settings("SelectedAppCulture")

            If String.IsNullOrEmpty(sCultureName) Then
                myCurrentCultureInfo = Globalization.CultureInfo.InvariantCulture
            Else
                myCurrentCultureInfo = New System.Globalization.CultureInfo(sCultureName)
            End If

        Catch ex As Exception
        End Try

        If myCurrentCultureInfo Is Nothing Then myCurrentCultureInfo = Globalization.CultureInfo.InvariantCulture
        Return myCurrentCultureInfo
    End Function

    Public Sub GetNameAndKeyforValue(ByVal sInputvalue As String, ByRef sKey As String, ByRef sValue As String, filePath As String, sourcelineNumber As Integer, ByRef bAddKeyValue As Boolean, ByRef sNewKeyValue As String)
        ' Only this flag is written, and sKey, sValue and sNewKeyValue are left as the caller
        ' passed them.
        bAddKeyValue = False
    End Sub

    ''' <summary>
    ''' Keeps only ASCII letters, digits and underscore, so "Save File!" becomes "SaveFile", and
    ''' accented letters are dropped too.
    ''' </summary>
    Public Shared Function RemoveSpecialCharacters(ByVal str As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In str
            If (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "A"c AndAlso c <= "Z"c) _
                    OrElse (c >= "a"c AndAlso c <= "z"c) OrElse c = "_"c Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Function GetLocalizedResource(ByVal sInput As String) As String

        CreateLocalizedResources()

        If resMgr Is Nothing Then
            ' Returns an empty string when no resources loaded. When the key is missing, GetString
            ' returns Nothing instead.
            Return ""
        Else
            Return resMgr.GetString(sInput, CurCultureInfo)
        End If
    End Function

    Public Shared Sub UpdateResourceFile(ByVal data As Hashtable, ByVal lstToRemove As List(Of String), ByVal path As String)

        Dim reader As System.Resources.ResXResourceReader
        Dim writer As System.Resources.ResXResourceWriter
        Dim typeRes As System.ComponentModel.Design.ITypeResolutionService = Nothing
        Dim dicOldEntries As New Hashtable

        ' The reader and writer share one path. Every existing entry is read and handed to the
        ' writer before Generate rewrites the file.
        reader = New System.Resources.ResXResourceReader(path)
        reader.UseResXDataNodes = True
        writer = New System.Resources.ResXResourceWriter(path)

        Dim ide As System.Collections.IDictionaryEnumerator
        Dim dicEntry As DictionaryEntry
        Dim val As String

        If reader IsNot Nothing Then
            ide = reader.GetEnumerator()
            Do While ide.MoveNext()
                dicEntry = CType(ide.Current, DictionaryEntry)
                val = ""
                If dicEntry.Value Is Nothing Then
                    ' Every existing key is recorded, including those being removed, so a key that
                    ' is both in data and in lstToRemove ends up dropped, not re-added.
                    dicOldEntries.Add(dicEntry.Key.ToString, "")
                Else
                    val = CType(dicEntry.Value, System.Resources.ResXDataNode).GetValue(typeRes).ToString()
                    dicOldEntries.Add(dicEntry.Key.ToString, val)
                End If


                If lstToRemove.Contains(dicEntry.Key.ToString) = False Then
                    Dim node As System.Resources.ResXDataNode = CType(dicEntry.Value, System.Resources.ResXDataNode)
                    ' The original node is copied, which keeps its type and comment.
                    writer.AddResource(node)
                End If

            Loop
            reader.Close()
        End If

        For Each sKey As String In data.Keys

            ' Keys already in the file are never overwritten, so a new value in data for an
            ' existing key is ignored. A Nothing value is written as an empty string.
            If dicOldEntries.ContainsKey(sKey) = False Then
                'add new value
                Dim sVal = data.Item(sKey)
                If sVal Is Nothing Then sVal = ""
                writer.AddResource(sKey, sVal.ToString)
            End If
        Next

        ' Generate writes the collected resources out, and Close then releases the file.
        writer.Generate()
        writer.Close()
    End Sub

End Class
