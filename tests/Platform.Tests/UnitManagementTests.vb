Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement

Public Class UnitManagementTests

    <Fact>
    Public Sub MassConvertsThroughPointMultipliersAndPrintsItsSymbol()
        Dim weight As New Mass With {.Value = 1D, .Measure = MassUnit.Kilogram}
        weight.Convert(MassUnit.Gram)
        Assert.Equal(1000D, weight.Value)
        Assert.Equal("1,000 gm", weight.ToString())
        Assert.NotEqual(New Mass With {.Value = 1D, .Measure = MassUnit.Kilogram}, weight)
    End Sub

    <Fact>
    Public Sub EqualMassesHashAlikeAndShortTonsKeepTheirOwnSymbol()
        Dim masses As New HashSet(Of Mass) From {New Mass With {.Value = 2D, .Measure = MassUnit.ShortTon}, New Mass With {.Value = 2D, .Measure = MassUnit.ShortTon}}
        Assert.Single(masses)
        Assert.NotEqual(New Mass With {.Value = 2D, .Measure = MassUnit.Stone}.ToString(), masses.Single().ToString())
    End Sub

End Class
