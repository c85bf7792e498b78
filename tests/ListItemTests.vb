<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ListItemTests
    <Fact>
    Public Sub ItemsShowTheirNameAndAreFoundById()
        Using lst As New ListBox, cbo As New ComboBox
            lst.Items.AddRange({New ItemWithID("Paris", "7"), New ItemWithIDAndType("Rome", "9", "city")})
            Assert.Equal("Rome: city", lst.Items(1).ToString())
            Assert.Equal(1, ItemWithID.GetListIdIndex(New ItemWithID("", "9"), lst))
            Assert.Equal(0, GetListIndexFromName(lst, "Paris"))
            cbo.Items.AddRange({New ItemWithID("Paris", "7"), New ItemWithID("Rome", "9")})
            ItemWithID.SetComboEntry(cbo, 9)
            Assert.Equal("9", ItemWithID.GetComboIDValue(cbo))
        End Using
    End Sub
End Class
