' Pairs a display name with a string ID for list and combo controls, raising PropertyChanged on
' each change, and marks both values for DataContract serialization. The shared helpers find or
' select entries by ID and read each control item as an ItemWithID, so every item in those
' controls must be one. The equality operators compare IDs only, which lets an item be tested
' directly against an ID string.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract>
Public Class ItemWithID
    Implements INotifyPropertyChanged
    Sub New()
        Name = ""
        ID = -1
    End Sub
    Sub New(sDisplayValue As String, sID As String)
        Name = sDisplayValue
        ID = sID
    End Sub
    Private m_sName As String = ""
    Private m_sID As String = ""
    <DataMember>
    Public Property Name As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            ' Raised on every assignment, even when the new value equals the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property
    <DataMember>
    Public Property ID As String
        Get
            Return m_sID
        End Get
        Set(value As String)
            m_sID = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' Controls show this text for the item, and a Nothing name shows as blank.
        Return If(Name Is Nothing, "", Name)
    End Function

#Region "Handle string to ItemWithID relational compares"
    ''' <summary>
    ''' Name plays no part here: two items with equal IDs and different names are equal. A Nothing
    ''' left operand throws when its ID is read.
    ''' </summary>
    Public Shared Operator =(ByVal item1 As ItemWithID, ByVal item2 As String) As Boolean
        Return item1.ID = item2
    End Operator
    Public Shared Operator <>(ByVal item1 As ItemWithID, ByVal item2 As String) As Boolean
        Return item1.ID <> item2
    End Operator
    Public Shared Operator =(ByVal item1 As ItemWithID, ByVal item2 As ItemWithID) As Boolean
        Return item1.ID = item2.ID
    End Operator
    Public Shared Operator <>(ByVal item1 As ItemWithID, ByVal item2 As ItemWithID) As Boolean
        Return item1.ID <> item2.ID
    End Operator

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
    ''' <summary>
    ''' Returns the first index whose ID matches, or -1 when none does or the list is empty.
    ''' </summary>
    Public Shared Function GetListIdIndex(iID As ItemWithID, lst As ListBox) As Integer
        GetListIdIndex = -1
        Dim lbi As ItemWithID
        For i As Integer = 0 To lst.Items.Count - 1
            lbi = lst.Items(i)
            If iID.ID = lbi.ID Then Return i
        Next
    End Function
    Public Shared Function GetListEntryIndex(iID As ItemWithID, lst As ListBox) As Integer
        GetListEntryIndex = -1
        Dim lbi As ItemWithID
        For i As Integer = 0 To lst.Items.Count - 1
            lbi = lst.Items(i)
            ' Both fields must match, so an item with the same ID but a changed name is not found.
            If iID.ID = lbi.ID And iID.Name = lbi.Name Then Return i
        Next
    End Function
    ''' <summary>
    ''' Reads ID from the selected item by late binding. With nothing selected and no default, the
    ''' result is DBNull.Value rather than Nothing.
    ''' </summary>
    Public Shared Function GetComboIDValue(cbo As ComboBox, Optional oDefault As Object = Nothing) As Object
        If cbo.SelectedIndex >= 0 Then
            Return (cbo.Items(cbo.SelectedIndex)).ID
        Else
            If oDefault Is Nothing Then Return DBNull.Value
            Return oDefault
        End If
    End Function
    Public Shared Sub SetComboEntry(ByRef cbo As ComboBox, iItemWithID As Integer, Optional bIgnoreINVALID As Boolean = False)
        Dim index As Integer = -1
        Dim lbi As ItemWithID
        Try
            ' An ID of -1 means no entry and clears the selection, unless bIgnoreINVALID is set to
            ' search for an item whose ID is "-1". Each ID is converted to a number for the
            ' comparison: asked for 5 with item IDs "3" and "5", index becomes 1.
            If bIgnoreINVALID Or iItemWithID <> -1 Then
                For i As Integer = 0 To cbo.Items.Count - 1
                    lbi = cbo.Items(i)
                    If iItemWithID = lbi.ID Then
                        index = i
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        ' A non-numeric ID throws during the search, and the empty Catch ends it with index still
        ' -1. Assigning -1 clears the selection.
        Try
            cbo.SelectedIndex = index
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub SetComboEntryListBox(ByRef lb As ListBox, iItemWithID As Integer, Optional bIgnoreINVALID As Boolean = False)
        Dim index As Integer = -1
        Dim lbi As ItemWithID
        Try
            If bIgnoreINVALID Or iItemWithID <> -1 Then
                For i As Integer = 0 To lb.Items.Count - 1
                    lbi = lb.Items(i)
                    If iItemWithID = lbi.ID Then
                        index = i
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Unlike SetComboEntry, a failed search is shown to the user before the selection is
            ' cleared.
            MsgBox(ex.Message)
        End Try
        Try
            lb.SelectedIndex = index
        Catch ex As Exception

        End Try
    End Sub

End Class
