Imports Calvefen.Vision.Platform.Inventory.Transaction

Public Class InventoryTests

    <Fact>
    Public Sub MaterialsGroupOnlyWhenProductLocationUnitAndLineAllMatch()
        Dim key As New ProductLocationLineKey(5, 2, 1, 40)
        Assert.True(key = New ProductLocationLineKey(5, 2, 1, 40))
        Assert.True(key <> New ProductLocationLineKey(5, 2, 1, 41))
        Assert.True(key <> New ProductLocationLineKey(5, 2, 3, 40))
        Assert.Equal(2, {key, New ProductLocationLineKey(5, 2, 1, 40), New ProductLocationLineKey(5, 3, 1, 40)}.Distinct().Count())
    End Sub

End Class
