' Represents a stock-product line on a sales template. The line stores only ids for product
' (Account), location and unit of measure, and each of these resolves to full details through the
' shared detail cache on every access. When the account changes, a business rule fills in
' description, location, unit of measure, tax code and zeroed unit charges from the product and
' customer. Dependent-property links then re-run the location and unit checks against the new
' product. Factory methods build, copy or fetch the line through the data portal with the line
' type set to IR, and persistence is handed to base-class helpers.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable()> _
    Public NotInheritable Class IRSalesTemplateLine
        Inherits SalesTemplateLine
        Implements Inventory.Transaction.IProductDetail

#Region " Public Properties "

        ''' <summary>
        ''' The cache is queried on every access using the current Account id, so the result follows
        ''' the account as soon as it changes.
        ''' </summary>
        Public ReadOnly Property ProductDetails As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As Inventory.UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' The factor is looked up for the current UnitOfMeasure id inside the current product's
        ''' unit list, so it depends on both Account and UnitOfMeasure being set.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

#End Region

#Region " Overridden Properties "

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority 1 means this defaulting rule runs after the default-priority rules on
            ' Account, including ValidProduct below.
            ValidationRules.AddRule(Of IRSalesTemplateLine)(AddressOf UpdateProductRelatedProperties, SalesTemplateLine._AccountProperty, 1)
            ValidationRules.AddRule(Of IRSalesTemplateLine)(AddressOf Platform.Validation.CommonRules.ValidProduct, SalesTemplateLine._AccountProperty)
            ValidationRules.AddRule(Of IRSalesTemplateLine)(AddressOf IsValidLocation, SalesTemplateLine._LocationProperty)
            ValidationRules.AddRule(Of IRSalesTemplateLine)(AddressOf IsValidUoM, SalesTemplateLine._UnitOfMeasureProperty)

            ' Linking Location and UnitOfMeasure to Account re-runs IsValidLocation and IsValidUoM
            ' whenever the account changes, so the defaults set by UpdateProductRelatedProperties
            ' are checked against the new product.
            ValidationRules.AddDependentProperty(SalesTemplateLine._AccountProperty, SalesTemplateLine._LocationProperty)
            ValidationRules.AddDependentProperty(SalesTemplateLine._AccountProperty, SalesTemplateLine._UnitOfMeasureProperty)
        End Sub

        ''' <summary>
        ''' Changes property values as a side effect and always returns True, so it never adds a
        ''' broken rule itself.
        ''' </summary>
        Private Shared Function UpdateProductRelatedProperties(ByVal target As IRSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Nothing is defaulted while the line's RuleState flag is set.
            If target.RuleState Then Return True

            ' Runs only when the account field is dirty, so a line whose account has not been
            ' changed keeps its stored location, unit and tax code.
            If target.FieldManager.IsFieldDirty(SalesTemplateLine._AccountProperty) Then
                target.UnitChargeExclusive = Decimal.Zero
                target.UnitChargeInclusive = Decimal.Zero

                target.Description = target.ProductDetails.Description

                ' Takes the first product location that allows sales, and falls back to 0 when
                ' there is none.
                Dim productLocation = target.ProductDetails.ProductLocations.FirstOrDefault(Function(obj) obj.AllowSales)
                target.Location = If(productLocation Is Nothing, 0, productLocation.Id)

                ' A sellable base unit is preferred. Otherwise the last sellable unit in list
                ' order is used, then 0. For example, with units Each (base, not sellable), Box
                ' (sellable) and Pallet (sellable), the result is Pallet.
                Dim defaultUnitOfMeasure = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanSell AndAlso obj.Base)
                Dim unitOfMeasure = If(defaultUnitOfMeasure IsNot Nothing, defaultUnitOfMeasure, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell))
                target.UnitOfMeasure = If(unitOfMeasure Is Nothing, 0, unitOfMeasure.Id)

                ' Tax status decides the tax code. Any status other than the three handled here
                ' leaves TaxCode unchanged.
                Select Case target.CustomerDetails.TaxStatus
                    Case Global.Calvefen.Vision.Platform.Core.Enumerations.CustomerTaxStatus.Taxable
                        ' When the customer has no tax code of its own (Id 0), the order is: the
                        ' product price entry matching the customer's price scale, then the
                        ' product's sales tax code, then the company taxable default. For example,
                        ' with price scale 2, a price entry 2 with TaxCode 0 and SalesTaxCodeId 5,
                        ' the result is 5.
                        If target.CustomerDetails.TaxCode.Id = 0 Then
                            Dim prod_pri = target.ProductDetails.ProductPrices.FirstOrDefault(Function(o) o.Id = target.CustomerDetails.PriceScale)
                            If prod_pri IsNot Nothing AndAlso prod_pri.TaxCode <> 0 Then
                                ' Uses the same predicate as prod_pri, so First finds the same
                                ' entry that was just checked.
                                target.TaxCode = target.ProductDetails.ProductPrices.First(Function(o) o.Id = target.CustomerDetails.PriceScale).TaxCode
                            ElseIf (target.ProductDetails.SalesTaxCodeId <> 0) Then
                                target.TaxCode = target.ProductDetails.SalesTaxCodeId
                            Else
                                ' DirectCast requires the line's Parent to be a
                                ' SalesTemplateLineList and throws InvalidCastException otherwise.
                                ' The same holds for the two cases below.
                                target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.TaxableTaxCode
                            End If
                        Else
                            target.TaxCode = target.CustomerDetails.TaxCode.Id
                        End If
                    Case Global.Calvefen.Vision.Platform.Core.Enumerations.CustomerTaxStatus.NonTaxable
                        target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.NonTaxableTaxCode
                    Case Global.Calvefen.Vision.Platform.Core.Enumerations.CustomerTaxStatus.Export
                        target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ExportTaxCode
                End Select
            End If

            Return True

        End Function

        ''' <summary>
        ''' The checks run in order: the common location rule, then membership in the product's
        ''' locations, then AllowSales. The first failure sets the message and stops.
        ''' </summary>
        Private Shared Function IsValidLocation(ByVal target As IRSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not Platform.Validation.CommonRules.ValidLocation(target, e) Then
                Return False
            ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
                e.Description = "A valid location used by the product must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowSales) Then
                e.Description = "A valid location that can be sold from by the product must be selected"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors IsValidLocation: the common rule first, then membership in the product's units,
        ''' then CanSell.
        ''' </summary>
        Private Shared Function IsValidUoM(ByVal target As IRSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not Platform.Validation.CommonRules.ValidUnitOfMeasure(target, e) Then
                Return False
            ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanSell) Then
                e.Description = "A valid unit of measure that can be sold must be selected"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Kept protected so that instances come only through the factory methods and the data
        ''' portal.
        ''' </summary>
        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As IRSalesTemplateLine
            ' Passes the IR line type together with the reader and currency into Child_Fetch.
            Return DataPortal.FetchChild(Of IRSalesTemplateLine)(New Object() {edr, Core.Enumerations.SalesLineType.IR, currencyDetails})
        End Function

        Protected Friend Shared Function NewObject() As IRSalesTemplateLine
            Return DataPortal.CreateChild(Of IRSalesTemplateLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As SalesTemplateLine) As IRSalesTemplateLine
            Return DataPortal.CreateChild(Of IRSalesTemplateLine)(New Object() {source})
        End Function

        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.IR)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Quantity is always copied. Account, description, location, unit and tax code are copied
        ''' only when the source is a product line. LoadProperty bypasses business rules, so the
        ''' copied values are not overwritten by the account defaulting rule.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As SalesTemplateLine)
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.IR)
            LoadProperty(_QuantityProperty, source.Quantity)

            'Is it a product detail? Copy product details
            If TypeOf source Is Inventory.Transaction.IProductDetail Then
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            ' The base class runs after the IR-specific fields are loaded.
            MyBase.Child_Create(source)

        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As Core.Enumerations.SalesLineType, ByVal currencyDetails As Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one path, OnInsertUpdate.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As SalesTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesTemplate)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
