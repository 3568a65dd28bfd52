Imports Calvefen.Vision.Platform.Debtors.MassUpdate

Public Class DebtorsTests

    Private Shared Function Broken(wizard As CustomerMassUpdateWizard, propertyName As String) As String
        Dim rule = wizard.BrokenRulesCollection.GetFirstBrokenRule(propertyName)
        Return If(rule Is Nothing, Nothing, rule.Description)
    End Function

    <Fact>
    Public Sub CustomerMassUpdateChecksTheValueByTheFieldChosen()
        Dim wizard = CustomerMassUpdateWizard.GetObject()
        Assert.Equal("GroupId", wizard.PropertyToChange)
        Assert.Equal("There are no records to update.", Broken(wizard, "SourceList"))
        Assert.Null(Broken(wizard, "TaxStatusFilter"))

        wizard.PropertyToChange = "InterestRate"
        Assert.Equal(0, wizard.ValueToChange)
        Assert.Equal("The Interest Rate field is required.", Broken(wizard, "ValueToChange"))
        wizard.ValueToChange = 100.5D
        Assert.Equal("The field Interest Rate must be between 0 and 100.", Broken(wizard, "ValueToChange"))
        wizard.ValueToChange = 100D
        Assert.Null(Broken(wizard, "ValueToChange"))

        wizard.PropertyToChange = "PromptPaymentText"
        wizard.ValueToChange = New String("x"c, 51)
        Assert.Equal("The field Prompt Payment Text cannot exceed 50 characters", Broken(wizard, "ValueToChange"))

        wizard.PropertyToChange = "SortCodeId"
        wizard.ValueToChange = "0"
        Assert.Null(wizard.ValueToChange)
        Assert.Null(Broken(wizard, "ValueToChange"))

        wizard.TaxStatusFilter = ""
        Assert.Equal("At least 1 item must be selected.", Broken(wizard, "TaxStatusFilter"))
    End Sub

End Class
