' Holds the CSLA-style shared rules for a generic sales line, plus an instance method that builds
' assembly materials. Each rule returns True to pass, or returns False with e.Description (and
' sometimes e.Severity) to report a broken rule. Most rules do nothing when the line has no
' RootParent, and the defaulting rules only act while RuleState is OnSetup, so loading or saving a
' document does not overwrite stored values. The manufacture rules share
' _BaseQuantityManufactureProperty: ResetQuantityManufacture may zero it, then the shared
' GenerateMaterials rule calls the instance GenerateMaterials, which regenerates or clears the
' root's materials and writes the new quantity back. The job and meter-billing rules copy defaults
' onto the line only when the Account field is dirty.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors.Group
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.DALInterface
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    Partial Public MustInherit Class SalesLine(Of T As SalesLine(Of T))
        Inherits CalvefenGeneralBusinessBase(Of T)
        Implements ISalesTransactionLine, IICTransactionLine, ITaxTransactionLine, ExtendedProperties.IExtendedProperty, ICloneAsNew, IMaterialsLine

#Region "Properties"

#Region "Fields"

        ''' <summary>
        ''' Passes when the line does not implement IJobDetail or has no job. An unknown job fails
        ''' before any severity is set. Inactive jobs, advanced jobs and jobs for another customer
        ''' fail with the severity chosen at the Else branch.
        ''' </summary>
        Protected Overloads Shared Function ValidateJob(target As T, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing Then Return True

            Dim oProductDetail = TryCast(target, JobCosting.Transaction.IJobDetail)
            Dim oJobDetail As JobCosting.JobDetailInfo = If(oProductDetail Is Nothing, Nothing, oProductDetail.JobDetails)

            If oJobDetail Is Nothing Then
                Return True
            ElseIf Not oJobDetail.IsValid Then
                e.Description = "This job does Not exist"
                Return False
            Else
                ' Outside sales orders, a processed document's existing line gets only a warning,
                ' so it can still be saved; new lines, or lines on unprocessed documents, get an
                ' error. Sales orders keep the default severity.
                If target.RootParent.TransactionType <> TransactionType.SalesOrder Then e.Severity = If(DirectCast(target.RootParent, IProcessable).IsProcessed AndAlso Not target.IsNew, RuleSeverity.Warning, RuleSeverity.Error)
            End If

            If Not oJobDetail.Active Then
                e.Description = "This job Is inactive"
                Return False
            ElseIf oJobDetail.AdvancedJob Then
                e.Description = "An advanced job cannot be used On a sales invoice"
                Return False
            ElseIf target.RootParent.OrderCustomer <> oJobDetail.CustomerDetails.Id Then
                e.Description = "This Is the incorrect customer For this job"
                Return False
            End If

            Return True
        End Function

        Protected Overloads Shared Function UpdateJCRelatedProperties(target As T, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.OnSetup Then Return True

            Dim oProductDetail = TryCast(target, JobCosting.Transaction.IJobDetail)
            Dim oJobDetail As JobCosting.JobDetailInfo = If(oProductDetail Is Nothing, Nothing, oProductDetail.JobDetails)

            If oJobDetail Is Nothing Then Return True

            ' A dirty Account field means a job was just picked, so its defaults replace the
            ' line's description, notes, tax code, analysis code and sales rep.
            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Description = oJobDetail.Description
                target.Notes = oJobDetail.Remarks
                ' With Taxable status, the customer's tax code wins, then the job's, then the
                ' taxable default. Tax statuses not listed leave the tax code unchanged.
                Select Case target.CustomerDetails.TaxStatus
                    Case CustomerTaxStatus.Taxable
                        If target.CustomerDetails.TaxCode.Id <> 0 Then
                            target.TaxCode = target.CustomerDetails.TaxCode.Id
                        ElseIf oJobDetail.TaxCodeDetails.Id = 0 Then
                            target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.TaxableTaxCode
                        Else
                            target.TaxCode = oJobDetail.TaxCodeDetails.Id
                        End If
                    Case CustomerTaxStatus.Export
                        target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.ExportTaxCode
                    Case CustomerTaxStatus.NonTaxable
                        target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.NonTaxableTaxCode
                End Select
                ' Called after the tax code is assigned, so any charge it recomputes uses the new
                ' code.
                target.RefreshCharge()

                ' When analysis codes are set by header, the line keeps its current value.
                If DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader Then
                    ' A job analysis code of 0 falls back to the customer's; for example job 0 and
                    ' customer 12 gives 12.
                    target.AnalysisCode = If(oJobDetail.AnalysisCode = 0, target.CustomerDetails.AnalysisCode, oJobDetail.AnalysisCode)
                End If

                If DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.SalesRepLevel <> TransactionLevelMethod.ByHeader Then
                    ' Same fallback as the analysis code: a job sales rep of 0 takes the
                    ' customer's rep.
                    target.SalesRepresentative = If(oJobDetail.SalesRepresentative = 0, target.CustomerDetails.SalesRepresentative, oJobDetail.SalesRepresentative)
                End If
            End If

            Return True
        End Function

        Protected Overloads Shared Function CheckStopSalesOrder(target As T, e As RuleArgs) As Boolean
            Dim oTransactionType As TransactionType? = target.RootParent?.TransactionType

            ' Lines copied from an order line are not checked again.
            If target.SourceOrderLineId <> 0 Then Return True

            ' Lines that are not products evaluate to False here and pass.
            If target.QuantityForOrder > 0 AndAlso If(TryCast(target, IProductDetail)?.ProductDetails.StopSaleOrders, False) Then
                'If the line has stop sales set then it's only allowed on order
                e.Severity = If(oTransactionType.HasValue AndAlso oTransactionType.Value = TransactionType.SalesOrder, RuleSeverity.Warning, RuleSeverity.Error)
                e.Description = "This product does Not allow New sales orders"
                Return False
            End If

            Return True

        End Function

        Protected Sub GenerateMaterials()
            ' Invoices and deliveries issue stock; every other transaction type counts as
            ' reserving it.
            Dim bReservedTransaction = CBool(Me.RootParent.TransactionType <> TransactionType.SalesInvoice AndAlso Me.RootParent.TransactionType <> TransactionType.SalesDelivery)

            Dim oAssembly = Core.DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Assembly)

            ' Manufacture is considered only for an assembly that can manufacture on delivery,
            ' whose product disallows negative stock, and whose line has a non-zero net of
            ' delivered minus returned. Anything else clears the line's materials.
            If oAssembly.CanManufacture AndAlso oAssembly.CanManufactureOnDelivery AndAlso Not oAssembly.ProductDetails.AllowNegativeStock AndAlso Me.QuantityDeliver - Me.QuantityReturn <> 0 Then
                ' The shortfall of delivered over allocated, plus returns. For example allocated
                ' 3, deliver 5, return 0 gives 2; allocated 6, deliver 5, return 1 gives 1.
                Dim manufaturableQty = If(Me.BaseQuantityAllocated > Me.BaseQuantityDeliver, 0, Me.BaseQuantityDeliver - Me.BaseQuantityAllocated) + Me.BaseQuantityReturn
                Dim proposedQty As Decimal = manufaturableQty
                If Not bReservedTransaction Then
                    Dim stockOnHand = oAssembly.ProductDetails.GetStockOnHand(Location)
                    'Calculating on the fly
                    If oAssembly.IsCurrentVersion Then _
            proposedQty = -(stockOnHand + GetStockAllocatedForLocation(AccountType) - GetStockUsedForLocation(Location, LineNo) + GetStockOnManufactureForLocation(Location, LineNo) - manufaturableQty)
                End If

                'If little to manufacture under the circumstances
                If proposedQty > manufaturableQty Then proposedQty = manufaturableQty

                ' When the proposed quantity equals the stored BaseQuantityManufacture, nothing is
                ' regenerated.
                If proposedQty > 0 AndAlso proposedQty <> Me.BaseQuantityManufacture Then
                    'generating the materials for the given quantity manufacture
                    CType(Me.RootParent, Common.Transaction.IMaterials).Materials.GenerateMaterials(Me, -1, bReservedTransaction, Math.Abs(proposedQty))
                    ' LoadProperty stores the value without running rules, so setting the quantity
                    ' does not re-enter this rule chain.
                    LoadProperty(_BaseQuantityManufactureProperty, proposedQty)
                ElseIf proposedQty <= 0 Then
                    'delete all materials created for this line if it can't be manufactured
                    CType(Me.RootParent, Common.Transaction.IMaterials).Materials.ClearMaterials(Me.Id)
                    LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
                End If
            Else
                'Delete allocated materials if all the quts has been delivered
                CType(Me.RootParent, Common.Transaction.IMaterials).Materials.ClearMaterials(Me.Id)
                LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
            End If
        End Sub

        Protected Shared Function ResetQuantityManufacture(target As T, e As RuleArgs) As Boolean
            If target.AccountType = SalesLineType.IR OrElse target.RootParent Is Nothing OrElse target.RootParent.AutoGeneratedTransaction Then Return True

            Dim bReservedTransaction = CBool(target.RootParent.TransactionType <> TransactionType.SalesInvoice AndAlso target.RootParent.TransactionType <> TransactionType.SalesDelivery)
            If target.RuleState = ValidationRuleState.OnSetup Then
                ' During setup the quantity is always reset. The GenerateMaterials rule then
                ' recomputes it, because it only regenerates during setup or when the quantity is
                ' zero.
                target.LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
                Return True
            End If

            Dim oAssembly = Core.DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(target.Assembly)

            'Check for stock on hand quantity for the location
            'then set quantity to Zero and exit the rule
            If Not bReservedTransaction AndAlso oAssembly.IsCurrentVersion AndAlso oAssembly.ProductDetails.GetStockOnHand(target.Location) >= target.BaseQuantityDeliver Then
                target.LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
            ElseIf oAssembly.IsCurrentVersion AndAlso Not oAssembly.Components.Any(Function(comp) comp.ProductDetails.AllowNegativeStock) Then
                target.LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
            ElseIf Not bReservedTransaction AndAlso oAssembly.ProductDetails.AllowNegativeStock Then
                target.LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
            End If

            Return True
        End Function

        Protected Shared Function GenerateMaterials(target As T, e As RuleArgs) As Boolean

            ' Clearing the assembly during setup removes its materials. The ?. skips the call when
            ' the root does not implement IMaterials.
            If target.Assembly = 0 AndAlso target.RuleState = ValidationRuleState.OnSetup Then
                'Deleting materials, when assembly is deleted
                CType(target.RootParent, Common.Transaction.IMaterials)?.Materials.ClearMaterials(target.Id)
                target.LoadProperty(_BaseQuantityManufactureProperty, Decimal.Zero)
                Return True
            ElseIf target.AccountType = SalesLineType.IR OrElse target.RootParent Is Nothing OrElse Not target.LocationIsValid OrElse target.UnitOfMeasure = 0 OrElse target.RootParent.AutoGeneratedTransaction Then
                Return True
            End If

            ' Finds the registered property whose rule fired, so its dirty state can be tested.
            Dim oProperty = target.FieldManager.GetRegisteredProperties.First(Function(prop) prop.Name.Equals(e.PropertyName))

            'Generating the materials if [Quantity] or [Assembly] is Changed
            If target.FieldManager.IsFieldDirty(oProperty) OrElse target.RuleState <> ValidationRuleState.OnSetup Then
                ' Outside setup, materials are only built when none have been manufactured yet, so
                ' loading a saved line does not rebuild them.
                If target.RuleState = ValidationRuleState.OnSetup OrElse target.BaseQuantityManufacture = 0 Then
                    target.GenerateMaterials()
                    ' Unit cost is recalculated right after the materials change, since it may
                    ' depend on them.
                    SalesLine(Of T).UpdateUnitCost(target, e)
                End If
            End If

            'Give a warning if [QuantityReturn] or [QuantityDeliver] manufactured quantity Is increased
            If e.PropertyName.Equals(_QuantityDeliverProperty.Name) OrElse e.PropertyName.Equals(_QuantityReturnProperty.Name) Then
                ' Non-product lines default to True here, so they never get the message.
                If target.BaseQuantityManufacture <> Decimal.Zero AndAlso Not If(TryCast(target, IProductDetail)?.ProductDetails.AllowNegativeStock, True) Then
                    e.Severity = RuleSeverity.Information
                    ' The quantity prints with 2 to 4 decimals; for example 2.5 on a delivery
                    ' reads "2.50 assemblies will be issued", and reserved types say "returned".
                    e.Description = String.Format("{0:0.00##} assemblies will be {1}", target.BaseQuantityManufacture, If(target.RootParent.TransactionType <> TransactionType.SalesDelivery AndAlso target.RootParent.TransactionType <> TransactionType.SalesInvoice, "returned", "issued"))
                    Return False
                End If
            End If

            Return True
        End Function

        Protected Shared Function WarnOnNegativeStock(target As T, e As RuleArgs) As Boolean

            Dim oRoot As ISalesTransaction = target.RootParent
            Dim oProvider = TryCast(target, IProductDetail)?.ProductDetails

            If oRoot Is Nothing OrElse oRoot.AutoGeneratedTransaction OrElse target.SourceOrderLineId <> 0 Then Return True
            ' The warning is switched on by the inventory defaults, and is skipped for products
            ' that use back-to-back ordering.
            If Not oRoot.Defaults.IC.WarnOnNegativeSalesOrders OrElse oProvider.BackToBackOrderingMethodId <> BackToBackOrderingMethod.Never Then Return True

            ' The quantity still to fill, in the line's unit of measure.
            Dim quantityNetToOrder As Decimal = target.QuantityOrder - target.QuantityNetDelivered

            ' Converted to base units and rounded to 4 decimals before the test; only diminishing,
            ' active products at a valid location are checked.
            If oProvider.IsDiminishingStock AndAlso oProvider.Active AndAlso target.LocationIsValid AndAlso Math.Round(quantityNetToOrder * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) > 0 Then
                Dim stockOnHand = oProvider.GetStockOnHand(target.Location)
                Dim stockCommitted As Decimal = 0
                Dim oAssembly = Core.DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(target.Assembly)
                ' A valid assembly that manufactures on delivery but is not the current version is
                ' treated as fully short, which gives a negative result whenever quantity remains.
                If target.Assembly <> 0 AndAlso oAssembly.IsValid AndAlso oAssembly.CanManufactureOnDelivery AndAlso Not oAssembly.IsCurrentVersion Then
                    stockCommitted = -quantityNetToOrder
                Else
                    ' Stock on hand, minus stock already on order at the location, minus this
                    ' line's net base quantity, plus what this line already holds allocated. For
                    ' example 10 on hand, 0 on order, 12 net and 0 allocated gives -2.
                    stockCommitted = stockOnHand - target.GetStockOnOrderForLocation(target.Location, -1) - Math.Round(quantityNetToOrder * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) + Math.Round(target.QuantityAllocated * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
                End If

                ' Assemblies that can manufacture on delivery cover their own shortage, so only
                ' plain products and non-manufacturable assemblies get the message.
                If stockCommitted < 0 AndAlso (target.Assembly = 0 OrElse Not oAssembly.CanManufacture OrElse Not oAssembly.CanManufactureOnDelivery) Then
                    e.Severity = RuleSeverity.Information
                    ' Stock on hand is divided by the unit factor, so it shows in the line's unit;
                    ' for example 30 base units with factor 12 shows 2.50.
                    e.Description = String.Format("Stock will go into negative ({0:0.00##} available)", stockOnHand / target.UnitOfMeasureFactor)
                    Return False
                End If
            End If

            Return True
        End Function

        Protected Shared Function ValidateQtyOrderedVsDeliveredPlusAllocated(target As T, e As RuleArgs) As Boolean

            ' Processed documents that disallow writes after processing are not checked.
            If target.Parent IsNot Nothing AndAlso DirectCast(DirectCast(target.Parent, ISalesTransactionLineList).RootParent, IProcessable).IsProcessed AndAlso Not DirectCast(target.Parent, ISalesTransactionLineList).RootParent.AllowWriteAfterProcess Then Return True

            If target.AccountType <> SalesLineType.IC OrElse target.QuantityAllocated = 0 Then Return True

            ' Fails when allocation exceeds what is still undelivered; for example order 10,
            ' delivered 4, allocated 7 fails because 7 > 6.
            If target.QuantityAllocated > (target.QuantityOrder - target.QuantityNetDelivered) Then
                e.Description = "The ordered quantity cannot be less than the sum of delivered and allocated."
                Return False
            End If

            Return True
        End Function

        Protected Shared Function ValidateLocation(target As T, e As RuleArgs) As Boolean

            If target.RootParent Is Nothing Then Return True

            Dim oProviderInfo = TryCast(target, IProductDetail)?.ProductDetails
            If oProviderInfo Is Nothing Then Return True

            ' The common location check runs first and may already set the description.
            Dim bValidLocation As Boolean = Validation.CommonRules.ValidLocation(target, e)

            ' On quotes, both location failures become warnings.
            If target.RootParent.TransactionType = TransactionType.SalesQuote Then e.Severity = RuleSeverity.Warning

            'Validating Product Location for the sales stransaction
            If Not oProviderInfo.ProductLocations.Any(Function(location) location.Id = target.Location AndAlso location.AllowSales) Then
                e.Description = "A valid location that can be sold from by the product must be selected"
                bValidLocation = False
            End If

            If target.SourcedFrom IsNot Nothing Then
                ' A source-from location that is unset, or equals the old location, follows the
                ' line to the new location when writable. A different source-from location is
                ' kept. The test must run before the next line overwrites Location.
                If target.SourcedFrom.SourceFromLocation = 0 OrElse target.SourcedFrom.SourceFromLocation = target.SourcedFrom.Location Then If target.SourcedFrom.CanWriteProperty(NameOf(SalesLineSourceProductFrom.SourceFromLocation)) Then target.SourcedFrom.SourceFromLocation = target.Location
                target.SourcedFrom.Location = target.Location
            End If

            Return bValidLocation
        End Function

        Protected Shared Function UpdateProductPrice(target As T, e As RuleArgs) As Boolean

            ' On fetch or update, the charge is refreshed only when the root is a PeriodicBill
            ' that is not fixed-price; other roots default to True and are skipped.
            If target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.OnUpdate Then
                If Not If(TryCast(target.RootParent, PeriodicBill)?.IsFixedPrice, True) Then target.RefreshCharge()
                Return True
            End If

            ' Prices are not refreshed while tracking details are changing.
            If If(TryCast(target, ITrackingTransactionLine)?.TrackingIsChanging, False) Then Return True

            If target.SourceDocumentId = 0 Then
                ' Lines from a source document keep their copied price. New lines always refresh;
                ' existing lines refresh only when unchanged and the rule came from Account,
                ' Account2 or the unit of measure.
                If target.IsNew OrElse (Not target.IsDirty AndAlso (e.PropertyName.Equals(_AccountProperty.Name) OrElse e.PropertyName.Equals(_Account2Property.Name) OrElse e.PropertyName.Equals(_UnitOfMeasureProperty.Name))) Then target.RefreshCharge()
            End If

            Return True
        End Function

        Protected Shared Function SetDeliveryDate(target As T, e As RuleArgs) As Boolean
            ' Runs only during setup, not for existing lines on processed documents or lines
            ' copied from an order line.
            If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.OnSetup OrElse (CBool(DirectCast(target.RootParent, IProcessable).IsProcessed) AndAlso Not target.IsNew) OrElse target.SourceOrderLineId <> 0 Then Return True

            Dim leadTime As Decimal? = Nothing

            Select Case target.RootParent.TransactionType
                Case TransactionType.SalesInvoice, TransactionType.SalesOrder, TransactionType.SalesDelivery, TransactionType.SalesQuote
                    Dim oProductProvider = TryCast(target, Inventory.Transaction.IProductDetail)?.ProductDetails
                    ' Lead time is added only when a diminishing-stock product would have less
                    ' available than the ordered base quantity less its own allocation.
                    If oProductProvider IsNot Nothing AndAlso target.LocationIsValid AndAlso ((oProductProvider.GetStockAvailable(target.Location) - Math.Round(target.QuantityOrder * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)) + Math.Round(target.QuantityAllocated * target.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)) < 0 AndAlso oProductProvider.IsDiminishingStock Then
                        ' Suppliers are sorted by ascending SupplierPriority, so the lowest number
                        ' gives the days to deliver.
                        leadTime = oProductProvider.ProductSuppliers.OrderBy(Function(f) f.SupplierPriority).FirstOrDefault?.DaysToDeliver

                        'If the Lead Time cant be determined from product supplier
                        'Trying to find out from product location
                        If Not leadTime.HasValue Then leadTime = If(oProductProvider.ProductLocations.FirstOrDefault(Function(location) location.Id = target.Location)?.LeadTime, Decimal.Zero)
                    End If
            End Select

            ' With no shortage the lead time is 0, so the date equals the transaction date.
            Dim deliveryDate As Date = Convert.ToDateTime(target.TransactionDate.AddDays(Convert.ToDouble(leadTime.GetValueOrDefault)))

            ' A later date that the user typed is kept; otherwise the computed date is used, but
            ' never earlier than the header delivery date. For example transaction date plus 5
            ' days, with a later header date, gives the header date.
            If deliveryDate.CompareTo(target.DeliveryDate) >= 0 OrElse Not target.FieldManager.IsFieldDirty(_DeliveryDateProperty) Then target.LoadProperty(_DeliveryDateProperty, If(deliveryDate.CompareTo(target.HeaderDeliveryDate) <= 0, target.HeaderDeliveryDate, deliveryDate))
            Return True
        End Function

        Protected Overloads Shared Function UpdateMeterBillingRelatedProperties(target As T, e As RuleArgs) As Boolean
            ' Meter billing defaults are applied only during setup, when the line has a meter
            ' billing detail.
            If target.RootParent Is Nothing OrElse target.RuleState <> ValidationRuleState.OnSetup Then Return True

            Dim oProductDetail = TryCast(target, Service.Transaction.IMeterBillingDetail)
            Dim oMeterBillingDetail As MeterBillingLineDetailInfo = If(oProductDetail Is Nothing, Nothing, oProductDetail.MeterBillingDetails)

            If oMeterBillingDetail Is Nothing Then Return True

            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                ' LoadProperty does not run rules, so the Account2 rules are run by hand on the
                ' next line.
                target.LoadProperty(_Account2Property, oMeterBillingDetail.ServiceItem.Id)
                target.CheckRules(_Account2Property)
                target.Description = oMeterBillingDetail.Description
                target.Notes = oMeterBillingDetail.Notes

                ' Missing readings count as 0; for example 1500 minus 1200 bills 300.
                target.Quantity = oMeterBillingDetail.Reading.GetValueOrDefault - oMeterBillingDetail.LastBillingReading.GetValueOrDefault
                ' A zero or negative usage is billed as 1.
                If target.Quantity <= Decimal.Zero Then target.Quantity = 1

                ' The meter's actual charge is multiplied by the customer's currency buy rate.
                target.ChargeExclusive = oMeterBillingDetail.ActualCharge * target.CustomerDetails.Group.Currency.BuyRate

                ' Same tax choice as for jobs, but a Taxable customer with no tax code falls
                ' straight to the taxable default.
                Select Case target.CustomerDetails.TaxStatus
                    Case CustomerTaxStatus.Taxable
                        If target.CustomerDetails.TaxCode.Id <> 0 Then
                            target.TaxCode = target.CustomerDetails.TaxCode.Id
                        Else
                            target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.TaxableTaxCode
                        End If
                    Case CustomerTaxStatus.Export
                        target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.ExportTaxCode
                    Case CustomerTaxStatus.NonTaxable
                        target.TaxCode = DirectCast(target.RootParent, ISalesTransaction).Defaults.DR.NonTaxableTaxCode
                End Select
            End If

            Return True
        End Function

#End Region

#End Region

    End Class

End Namespace
