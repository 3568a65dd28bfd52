Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports Calvefen.Vision.Platform.Debtors.MassUpdate
Imports CrmLead = Calvefen.Vision.Platform.ContactManagement.Enquiry.LeadInfo
Imports CrmOpportunity = Calvefen.Vision.Platform.ContactManagement.Enquiry.OpportunityInfo
Imports DebtorLead = Calvefen.Vision.Platform.Debtors.Enquiry.LeadInfo
Imports DebtorOpportunity = Calvefen.Vision.Platform.Debtors.Enquiry.OpportunityInfo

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
        Assert.Null(Broken(wizard, "ValueToChange"))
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

    <Fact>
    Public Sub CustomerMassUpdateMovesFromTheTextFieldToCreditLimit()
        Dim wizard = CustomerMassUpdateWizard.GetObject()
        wizard.PropertyToChange = "PromptPaymentText"
        wizard.ValueToChange = "Net 30"
        wizard.PropertyToChange = "CreditLimit"
        Assert.Equal(0, wizard.ValueToChange)
        Assert.Null(Broken(wizard, "ValueToChange"))
    End Sub

    <Fact>
    Public Sub SpecialPriceImportLayoutTakesACurrencyCodeAndAValue()
        Dim layout = Calvefen.Vision.Platform.Debtors.SpecialPrice.NewObject().ImportLinesLayout()
        layout.Rows.Add("Account", "C001", "Product", "", "P001", "NZD", 1D, 9.5D)
        Assert.Equal(9.5D, layout.Rows(0)("Value"))
    End Sub

    ' One lead or opportunity history row, its columns named as in [crm].[SaleExpanded].
    Private Shared Function SaleRow() As ExtendedSafeDataReader
        Return JobCostingTests.Row("SaleId Code Description TerritoryId IndustryId CampaignId SalesCategoryId SalesProcessId SalesSourceId LeadStageId " &
                          "OpportunityStageId SalesRepresentativeId CampaignCode CampaignDescription SalesProcessCode SalesProcessDescription LeadStageCode " &
                          "LeadStageDescription OpportunityStageCode OpportunityStageDescription SalesRepresentativeCode SalesRepresentativeName OwnerName " &
                          "AssignedToName SalesSourceCode SalesSourceDescription TerritoryCode TerritoryDescription IndustryCode IndustryDescription Name " &
                          "NumberOfEmployees ForeignBudgetValue ForeignEstimatedValue ForeignActualValue LeadProbability OpportunityProbability " &
                          "EstimatedCompletion ClosedOn ConvertedOn WonOn LostOn CreatedOn HasDocument",
            "SaleId", 5, "Code", "L005", "Description", "Fit-out", "TerritoryId", 11, "IndustryId", 12, "CampaignId", 13, "SalesCategoryId", 14,
            "SalesProcessId", 15, "SalesSourceId", 16, "LeadStageId", 17, "OpportunityStageId", 18, "SalesRepresentativeId", 19)
    End Function

    <Fact>
    Public Sub LeadAndOpportunityHistoryRowsCarryTheirReferenceIds()
        Dim lead = Csla.DataPortal.FetchChild(Of CrmLead)(SaleRow())
        Assert.Equal({11, 12, 13, 14, 15, 16, 17, 18, 19}, {lead.Territory, lead.Industry, lead.Campaign, lead.SalesCategory, lead.SalesProcess,
                                                            lead.SalesSource, lead.LeadStage, lead.OpportunityStage, lead.SalesRepresentative})
        Dim opportunity = Csla.DataPortal.FetchChild(Of CrmOpportunity)(SaleRow())
        Assert.Equal({11, 12, 13, 14, 15, 16, 17, 18, 19}, {opportunity.Territory, opportunity.Industry, opportunity.Campaign, opportunity.SalesCategory,
                                                            opportunity.SalesProcess, opportunity.SalesSource, opportunity.LeadStage,
                                                            opportunity.OpportunityStage, opportunity.SalesRepresentative})

        Dim customerLead = Csla.DataPortal.FetchChild(Of DebtorLead)(SaleRow())
        Assert.Equal({11, 12, 13, 14, 15, 16, 17, 19}, {customerLead.Territory, customerLead.Industry, customerLead.Campaign, customerLead.SalesCategory,
                                                        customerLead.SalesProcess, customerLead.SalesSource, customerLead.LeadStage, customerLead.SalesRepresentative})
        Dim customerOpportunity = Csla.DataPortal.FetchChild(Of DebtorOpportunity)(SaleRow())
        Assert.Equal({11, 12, 13, 14, 15, 16, 17, 18, 19}, {customerOpportunity.Territory, customerOpportunity.Industry, customerOpportunity.Campaign,
                                                            customerOpportunity.SalesCategory, customerOpportunity.SalesProcess, customerOpportunity.SalesSource,
                                                            customerOpportunity.LeadStage, customerOpportunity.OpportunityStage, customerOpportunity.SalesRepresentative})
    End Sub

    <Fact>
    Public Sub CaseFileHistoryRowNamesItsEntityType()
        Dim row = JobCostingTests.Row("LinkType EntityType EntityTypeId EntityId CodeDescription", "LinkType", CInt(CaseFileActionsLinkType.Activity),
                                      "EntityType", "PhoneCall", "EntityTypeId", 6, "EntityId", 40, "CodeDescription", "PC0040 (Follow up)")
        Dim action = Csla.DataPortal.FetchChild(Of CaseFileActions)(row, False)
        Assert.Equal("Phone Call", action.EntityType)
        Assert.Equal("Linked phone call PC0040 (Follow up)", action.Actions)
        Assert.Equal(40, action.Id)
    End Sub

    <Fact>
    Public Sub StandaloneDepositDeliveryLineTakesItsChargeAndOrderQuantity()
        Dim line = CType(Activator.CreateInstance(GetType(Calvefen.Vision.Platform.Debtors.Transaction.DPSalesDeliveryLine), True), Calvefen.Vision.Platform.Debtors.Transaction.DPSalesDeliveryLine)
        Assert.True(line.CanWriteProperty("UnitChargeExclusive"))
        Assert.True(line.CanWriteProperty("QuantityOrder"))
        Assert.False(line.CanWriteProperty("QuantityDeliver"))
    End Sub

End Class
