<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ListItemTests
    <Fact>
    Public Sub ItemsShowTheirNameAndAreFoundById()
        Using lst As New ListBox, cbo As New ComboBox
            lst.Items.AddRange({New ItemWithID("Paris", "7"), New ItemWithIDAndType("Rome", "9", "city")})
            ' ItemWithIDAndType shows as name, colon, type.
            Assert.Equal("Rome: city", lst.Items(1).ToString())
            ' Lookup by ID ignores the name, so an empty name still finds Rome at index 1.
            Assert.Equal(1, ItemWithID.GetListIdIndex(New ItemWithID("", "9"), lst))
            Assert.Equal(0, GetListIndexFromName(lst, "Paris"))
            cbo.Items.AddRange({New ItemWithID("Paris", "7"), New ItemWithID("Rome", "9")})
            ' The integer 9 matches the string ID "9".
            ItemWithID.SetComboEntry(cbo, 9)
            Assert.Equal("9", ItemWithID.GetComboIDValue(cbo))
        End Using
    End Sub

    <Fact>
    Public Sub IdsCompareWithStringsAndItemsIgnoringNames()
        Dim paris As New ItemWithID("Paris", "7")
        Assert.True(paris = "7")
        Assert.True(paris <> "8")
        Assert.True(paris = New ItemWithID("Other", "7"))
        Assert.True(paris <> New ItemWithID("Paris", "8"))
        ' A default ItemWithID carries the ID "-1".
        Assert.True(New ItemWithID() = "-1")
        Assert.Equal("Rome - Required", New ItemWithIDAndRequired("Rome", "1", True).ToString())
    End Sub

    <Fact>
    Public Sub MinusOneClearsTheComboUnlessInvalidIsSought()
        Using cbo As New ComboBox
            cbo.Items.AddRange({New ItemWithID("None", "-1"), New ItemWithID("Paris", "07")})
            ' 7 selects the item with ID "07", so the match is numeric rather than textual.
            ItemWithID.SetComboEntry(cbo, 7)
            Assert.Equal(1, cbo.SelectedIndex)
            ' -1 clears the selection even though an item has ID "-1"; only with True below is
            ' that item selected.
            ItemWithID.SetComboEntry(cbo, -1)
            Assert.Equal(-1, cbo.SelectedIndex)
            ' With nothing selected the ID is DBNull.Value unless a default is passed.
            Assert.Equal(DBNull.Value, ItemWithID.GetComboIDValue(cbo))
            Assert.Equal("x", ItemWithID.GetComboIDValue(cbo, "x"))
            ItemWithID.SetComboEntry(cbo, -1, True)
            Assert.Equal(0, cbo.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub EntryLookupsNeedIdAndName()
        Using lst As New ListBox
            lst.Items.AddRange({New ItemWithID("Paris", "7"), New ItemWithID("Rome", "7")})
            Assert.Equal(1, ItemWithID.GetListEntryIndex(New ItemWithID("Rome", "7"), lst))
            Assert.Equal(-1, ItemWithID.GetListEntryIndex(New ItemWithID("Rome", "8"), lst))
            ' Both items have ID 7; matching by ID alone selects the first.
            ItemWithID.SetComboEntryListBox(lst, 7)
            Assert.Equal(0, lst.SelectedIndex)
            ' Name lookup is case-sensitive: "paris" is not found.
            Assert.Equal(-1, GetListIndexFromName(lst, "paris"))
        End Using
        Using lst As New ListBox
            lst.Items.AddRange({New ListItemWithID("a", "1"), New ListItemWithID("b", "2")})
            Assert.Equal(1, ListItemWithID.GetListIdIndex(New ListItemWithID("", "2"), lst))
            ' A default ListItemWithID matches no entry.
            Assert.Equal(-1, ListItemWithID.GetListIdIndex(New ListItemWithID(), lst))
        End Using
    End Sub
End Class
