' Works out unit prices for purchase, sale and contract labour lines by running a CSLA command
' that calls one of three stored procedures and wraps their outputs in a PriceInfo. Each public
' shared Get function builds a private PricingEngine holding the inputs of its case, with the
' others set to Nothing, zero or one, and hands it to GetPrice, which runs it through the data
' portal. DataPortal_Execute picks an Execute routine from PricingType. That routine reads the
' procedure's output parameters, chooses a pricing method from the returned flags and stores a
' PriceInfo in Result. PriceInfo then adds tax to get the inclusive price and rescales both prices
' by the exchange rates.
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations.PricingMethod

Namespace Core.Transaction

    ''' <summary>
    ''' Command object whose fields are set once by the private constructor and only read while it
    ''' executes. Callers never create it directly; they go through the shared Get functions, and
    ''' only Result is read back afterwards.
    ''' </summary>
    Public Class PricingEngine
        Inherits Csla.CommandBase

#Region " Business Properties "

        ''' <summary>
        ''' Immutable result of one pricing run. Every value is fixed in the constructor, and
        ''' callers read the exclusive and inclusive unit prices after any exchange-rate rescaling
        ''' done there.
        ''' </summary>
        Public Class PriceInfo

            ' Public Properties
            Public ReadOnly Property ExclusiveUnitPrice() As Decimal
                Get
                    ' Unit price without tax, after any rescaling applied in the constructor.
                    Return _price
                End Get
            End Property
            Public ReadOnly Property InclusiveUnitPrice() As Decimal
                Get
                    ' Exclusive price plus tax, rounded to the caller's precision before
                    ' rescaling, so after conversion it can carry more decimals than
                    ' PricePrecision.
                    Return _priceInc
                End Get
            End Property
            Public ReadOnly Property DiscountPercentage() As Decimal
                Get
                    ' Zero for purchase and labour prices. For sales it is the procedure's
                    ' discount rounded to two places.
                    Return _discount
                End Get
            End Property
            Public ReadOnly Property PricingMethod() As Core.Enumerations.PricingMethod
                Get
                    Return _pricingMethod
                End Get
            End Property
            Public ReadOnly Property PriceScaleCurrencyId() As Integer
                Get
                    ' Currency the procedure quoted the price in, or the company default currency
                    ' after forced conversion. The rescaling in the constructor does not change
                    ' it, so it can differ from the currency the prices end up in.
                    Return _priceScaleCurrencyId
                End Get
            End Property
            Public ReadOnly Property TaxCodeId As Integer
                Get
                    Return _TaxCodeId
                End Get
            End Property

            ' Private Members
            Private _price As Decimal
            Private _priceInc As Decimal
            Private _discount As Decimal
            Private _pricingMethod As Core.Enumerations.PricingMethod
            Private _priceScaleCurrencyId As Integer
            Private _TaxCodeId As Integer

            ' Constructors
            Friend Sub New(ByVal unitPrice As Decimal, _
                           ByVal discountPercentage As Decimal, _
                           ByVal pricingMethod As Core.Enumerations.PricingMethod, _
                           ByVal TaxCodeId As Integer, _
                           ByVal PriceScaleCurrencyId As Integer, _
                           ByVal PriceScaleExchangeRate As Decimal, _
                           ByVal PricePrecision As Integer, _
                           ByVal TransactionCurrencyId As Integer, _
                           ByVal TransactionExchangeRate As Decimal)

                ' The purchase routine passes unitPrice already rounded to PricePrecision; the
                ' sales and labour routines pass the procedure's value unrounded.
                Me._price = unitPrice
                Me._discount = discountPercentage
                Me._pricingMethod = pricingMethod
                ' Tax is computed on the unconverted exclusive price through TaxEngine with the
                ' given tax code, and the sum is rounded away from zero to PricePrecision; for
                ' example 10.00 plus 1.50 tax at precision 2 gives 11.50. This happens before the
                ' currency step so that both prices are rescaled by the same factor.
                Me._priceInc = Math.Round(Me._price + TaxEngine.CalculateExclusiveTax(Me._price, TaxCodeId, 28).TotalTax, PricePrecision, MidpointRounding.AwayFromZero)
                Me._priceScaleCurrencyId = PriceScaleCurrencyId

                'Do exchange rate conversions
                If TransactionCurrencyId <> PriceScaleCurrencyId AndAlso PriceScaleExchangeRate <> TransactionExchangeRate Then
                    ' The factor is transaction rate over price-scale rate. A price of 10 with
                    ' scale rate 2 and transaction rate 1.5 becomes 7.5, and the inclusive 11.50
                    ' becomes 8.625, which is not rounded again.
                    Me._price *= TransactionExchangeRate / PriceScaleExchangeRate
                    Me._priceInc *= TransactionExchangeRate / PriceScaleExchangeRate
                End If

            End Sub

        End Class

        ''' <summary>
        ''' Filled by whichever Execute routine runs and Nothing until then. GetPrice reads it from
        ''' the instance that the data portal returns.
        ''' </summary>
        Private Result As PricingEngine.PriceInfo = Nothing

        Private AlwaysUseSpecialPrices As Boolean
        ''' <summary>
        ''' When True, the purchase procedure is told not to use special prices even where the
        ''' licence allows them.
        ''' </summary>
        Private IngoreSpecialPrices As Boolean

        ''' <summary>
        ''' Selects the Execute routine that DataPortal_Execute runs; it is set only by the
        ''' constructor, from the calling factory.
        ''' </summary>
        Private PricingType As PricingEngineType
        ''' <summary>
        ''' Set only for purchase pricing. Its Id goes to the procedure, and its group's currency
        ''' serves as the transaction currency in PriceInfo.
        ''' </summary>
        Private _Supplier As SupplierDetailInfo
        Public ReadOnly Property Supplier() As SupplierDetailInfo
            Get
                Return _Supplier
            End Get
        End Property

        ''' <summary>
        ''' Set for sales and labour; the job overloads take it from the job's customer details. Its
        ''' group's currency serves as the transaction currency for those results.
        ''' </summary>
        Private _Customer As CustomerDetailInfo
        Public ReadOnly Property Customer() As CustomerDetailInfo
            Get
                Return _Customer
            End Get
        End Property

        ''' <summary>
        ''' Set by the job overloads. Together with ServiceItem, it turns on
        ''' ForceBaseCurrencyConversion.
        ''' </summary>
        Private _Job As JobDetailInfo
        Public ReadOnly Property Job() As JobDetailInfo
            Get
                Return _Job
            End Get
        End Property

        Private _ServiceItem As ServiceItemDetailInfo
        Public ReadOnly Property ServiceItem() As ServiceItemDetailInfo
            Get
                Return _ServiceItem
            End Get
        End Property

        ''' <summary>
        ''' Nothing for labour pricing; the purchase and sales routines read its Id, and the sales
        ''' routine also reads its group and sort code.
        ''' </summary>
        Private _Product As ProductDetailInfo
        Public ReadOnly Property Product() As ProductDetailInfo
            Get
                Return _Product
            End Get
        End Property

        ''' <summary>
        ''' Set only by the labour factories, and the labour routine reads its Id without a Nothing
        ''' check.
        ''' </summary>
        Private _LabourRate As LabourRateDetailInfo
        Public ReadOnly Property LabourRate As LabourRateDetailInfo
            Get
                Return _LabourRate
            End Get
        End Property

        Public ReadOnly Priority As PriorityDetailInfo

        Private _TransactionDate As Date
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return _TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' The labour factories fix this at 1.
        ''' </summary>
        Private _Quantity As Decimal
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return _Quantity
            End Get
        End Property

        ''' <summary>
        ''' Only the purchase procedure receives these two values; the sales and labour factories
        ''' pass 0 and a factor of 1.
        ''' </summary>
        Private _UnitOfMeasureId As Integer
        Public ReadOnly Property UnitOfMeasureId() As Integer
            Get
                Return _UnitOfMeasureId
            End Get
        End Property

        Private _UnitOfMeasureFactor As Decimal
        Public ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return _UnitOfMeasureFactor
            End Get
        End Property

        ''' <summary>
        ''' Passed unchanged to PriceInfo, which uses it to compute the inclusive price.
        ''' </summary>
        Private _TaxCodeId As Integer
        Public ReadOnly Property TaxCodeId As Integer
            Get
                Return _TaxCodeId
            End Get
        End Property

        ''' <summary>
        ''' Decimal places used for the purchase price and for the inclusive price in PriceInfo.
        ''' </summary>
        Private _PricePrecision As Integer
        Public ReadOnly Property PricePrecision() As Integer
            Get
                Return _PricePrecision
            End Get
        End Property

        Private _DiscountPercentage As Decimal
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return _DiscountPercentage
            End Get
        End Property

        ''' <summary>
        ''' Compared in PriceInfo with the rate returned by the procedure; the labour factories pass
        ''' 1.
        ''' </summary>
        Private _TransactionExchangeRate As Decimal
        Public ReadOnly Property TransactionExchangeRate() As Decimal
            Get
                Return _TransactionExchangeRate
            End Get
        End Property

        ''' <summary>
        ''' Read only by the sales routine, which converts the procedure's price to the company
        ''' default currency when this is True.
        ''' </summary>
        Private _ForceBaseCurrencyConversion As Boolean
        Public ReadOnly Property ForceBaseCurrencyConversion() As Boolean
            Get
                Return _ForceBaseCurrencyConversion
            End Get
        End Property

        ''' <summary>
        ''' Sent only to the purchase procedure; the other factories pass 0.
        ''' </summary>
        Private _LocationId As Integer
        Public ReadOnly Property LocationId As Integer
            Get
                Return _LocationId
            End Get
        End Property

#End Region

#Region " Constructors/Factory "

        ''' <summary>
        ''' Stores every input without validation; each factory decides which references are
        ''' Nothing.
        ''' </summary>
        Private Sub New(ByVal pricingType As PricingEngineType, ByVal serviceItem As ServiceItemDetailInfo, ByVal job As JobDetailInfo, ByVal supplier As SupplierDetailInfo, ByVal customer As CustomerDetailInfo, ByVal product As ProductDetailInfo, ByVal labourRate As LabourRateDetailInfo, ByVal priority As PriorityDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal pricePrecision As Integer, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer, ByVal unitOfMeasureId As Integer, ByVal unitOfMeasureFactor As Decimal, ByVal ignoreSpecialPricing As Boolean, ByVal discountPercentage As Decimal, ByVal alwaysUseSpecialPrice As Boolean, ByVal locationId As Integer)
            Me.PricingType = pricingType
            Me._ServiceItem = serviceItem
            Me._Job = job
            Me._Supplier = supplier
            Me._Customer = customer
            Me._Product = product
            Me._LabourRate = labourRate
            Me._TransactionDate = transactionDate
            Me.Priority = priority
            Me._Quantity = quantity
            Me._PricePrecision = pricePrecision
            Me._DiscountPercentage = discountPercentage
            Me._TransactionExchangeRate = transactionExchangeRate
            Me._TaxCodeId = taxCodeId
            Me._UnitOfMeasureId = unitOfMeasureId
            Me._UnitOfMeasureFactor = unitOfMeasureFactor
            Me.IngoreSpecialPrices = ignoreSpecialPricing
            Me.AlwaysUseSpecialPrices = alwaysUseSpecialPrice
            Me._DiscountPercentage = discountPercentage

            'Force conversion if a service item or job is supplied, as a product price is condensed to one scale for the company.
            Me._ForceBaseCurrencyConversion = (serviceItem IsNot Nothing OrElse job IsNot Nothing)

            Me._LocationId = locationId
        End Sub

        <System.Obsolete()> Public Shared Function GetPurchasePrice(ByVal supplier As SupplierDetailInfo, ByVal product As ProductDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal unitOfMeasureId As Integer, ByVal unitOfMeasureFactor As Decimal, ByVal pricePrecision As Integer, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer, ByVal ignoreSpecialPricing As Boolean) As PricingEngine.PriceInfo
            Return PricingEngine.GetPurchasePrice(supplier, product, transactionDate, quantity, unitOfMeasureId, unitOfMeasureFactor, pricePrecision, transactionExchangeRate, taxCodeId, ignoreSpecialPricing, 0)
        End Function

        ''' <summary>
        ''' Purchase pricing: no discount, no always-use-special flag, and the caller's
        ''' special-price opt-out passed through.
        ''' </summary>
        Public Shared Function GetPurchasePrice(ByVal supplier As SupplierDetailInfo, ByVal product As ProductDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal unitOfMeasureId As Integer, ByVal unitOfMeasureFactor As Decimal, ByVal pricePrecision As Integer, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer, ByVal ignoreSpecialPricing As Boolean, ByVal locationId As Integer) As PricingEngine.PriceInfo
            Return GetPrice(New PricingEngine(PricingEngineType.Purchase, Nothing, Nothing, supplier, Nothing, product, Nothing, Nothing, transactionDate, quantity, pricePrecision, transactionExchangeRate, taxCodeId, unitOfMeasureId, unitOfMeasureFactor, ignoreSpecialPricing, Decimal.Zero, False, locationId))
        End Function

        ''' <summary>
        ''' Customer sales price with unit of measure 0, factor 1 and special prices not ignored.
        ''' With no job or service item, ForceBaseCurrencyConversion is False and the price stays in
        ''' the procedure's currency.
        ''' </summary>
        Public Shared Function GetSalesPrice(ByVal customer As CustomerDetailInfo, ByVal product As ProductDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal discountPercentage As Decimal, ByVal pricePrecision As Integer, ByVal alwaysUseSpecialPrice As Boolean, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer) As PricingEngine.PriceInfo
            Return GetPrice(New PricingEngine(PricingEngineType.Sale, Nothing, Nothing, Nothing, customer, product, Nothing, Nothing, transactionDate, quantity, pricePrecision, transactionExchangeRate, taxCodeId, 0, 1, False, discountPercentage, alwaysUseSpecialPrice, 0))
        End Function

        ''' <summary>
        ''' Takes the customer from the job; because a job is given, the sales routine converts the
        ''' price to the company default currency.
        ''' </summary>
        Public Shared Function GetSalesPrice(ByVal job As JobDetailInfo, ByVal product As ProductDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal discountPercentage As Decimal, ByVal pricePrecision As Integer, ByVal alwaysUseSpecialPrice As Boolean, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer, ByVal ignoreSpecialPricing As Boolean) As PricingEngine.PriceInfo
            Return GetPrice(New PricingEngine(PricingEngineType.Sale, Nothing, job, Nothing, job.CustomerDetails, product, Nothing, Nothing, transactionDate, quantity, pricePrecision, transactionExchangeRate, taxCodeId, 0, 1, ignoreSpecialPricing, discountPercentage, alwaysUseSpecialPrice, 0))
        End Function

        ''' <summary>
        ''' Gets a sales price for a service item (Does NOT charge the customer discount percentage to the product price)
        ''' </summary>
        Public Shared Function GetSalesPrice(ByVal serviceItem As ServiceItemDetailInfo, ByVal customer As CustomerDetailInfo, ByVal product As ProductDetailInfo, ByVal priority As PriorityDetailInfo, ByVal transactionDate As Date, ByVal quantity As Decimal, ByVal discountPercentage As Decimal, ByVal pricePrecision As Integer, ByVal alwaysUseSpecialPrice As Boolean, ByVal transactionExchangeRate As Decimal, ByVal taxCodeId As Integer) As PricingEngine.PriceInfo

            ' A service item is given, so forced base conversion applies as it does for jobs, and
            ' the priority is passed on as @PriorityId.
            Return GetPrice(New PricingEngine(PricingEngineType.Sale, serviceItem, Nothing, Nothing, customer, product, Nothing, priority, transactionDate, quantity, pricePrecision, transactionExchangeRate, taxCodeId, 0, 1, False, discountPercentage, alwaysUseSpecialPrice, 0))
        End Function

        ''' <summary>
        ''' Labour for a job: quantity and transaction exchange rate are both fixed at 1, and the
        ''' customer comes from the job.
        ''' </summary>
        Public Shared Function GetContractLabourPrice(ByVal job As JobDetailInfo, ByVal labourRate As LabourRateDetailInfo, ByVal transactionDate As Date, ByVal pricePrecision As Integer, ByVal taxCodeId As Integer) As PricingEngine.PriceInfo
            '20110525 - Quantity, Exchange Rate and Labour Rates are not affected by UoM (they are always hours)
            ' - set labour rates to use currency/company.
            Return GetPrice(New PricingEngine(PricingEngineType.Labour, Nothing, job, Nothing, job.CustomerDetails, Nothing, labourRate, Nothing, transactionDate, 1, pricePrecision, 1, taxCodeId, 0, 1, True, Decimal.Zero, False, 0))
        End Function

        ''' <summary>
        ''' Same as the job form, but keyed by service item, an explicit customer and an optional
        ''' priority.
        ''' </summary>
        Public Shared Function GetContractLabourPrice(ByVal serviceItem As ServiceItemDetailInfo, ByVal customer As CustomerDetailInfo, ByVal labourRate As LabourRateDetailInfo, ByVal priority As PriorityDetailInfo, ByVal transactionDate As Date, ByVal pricePrecision As Integer, ByVal taxCodeId As Integer) As PricingEngine.PriceInfo
            '20110525 - Quantity, Exchange Rate and Labour Rates are not affected by UoM (they are always hours)
            Return GetPrice(New PricingEngine(PricingEngineType.Labour, serviceItem, Nothing, Nothing, customer, Nothing, labourRate, priority, transactionDate, 1, pricePrecision, 1, taxCodeId, 0, 1, True, Decimal.Zero, False, 0))
        End Function

        Private Shared Function GetPrice(ByVal command As PricingEngine) As PricingEngine.PriceInfo
            ' The data portal hands back the executed command, which need not be the instance
            ' passed in, so the parameter is replaced before Result is read.
            command = Csla.DataPortal.Execute(Of PricingEngine)(command)
            Return command.Result
        End Function

#End Region

#Region " Enumerations "

        ''' <summary>
        ''' One value per pricing routine; stored in PricingType to choose the branch in
        ''' DataPortal_Execute.
        ''' </summary>
        Private Enum PricingEngineType
            Purchase
            Sale
            Labour
        End Enum

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Each of the three enum values has its own branch, so Result is set unless the procedure
        ''' call throws.
        ''' </summary>
        Protected Overrides Sub DataPortal_Execute()
            If PricingType = PricingEngineType.Purchase Then
                Me.ExecutePurchasePrice()
            ElseIf PricingType = PricingEngineType.Sale Then
                Me.ExecuteSalePrice()
            ElseIf PricingType = PricingEngineType.Labour Then
                Me.ExecuteLabourPrice()
            End If
        End Sub

        Private Sub ExecutePurchasePrice()

            ' Both Using blocks dispose the command and the connection manager even if the
            ' procedure call throws.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getPurchasePrice]"

                    cmd.Parameters.AddWithValue("@SupplierId", Supplier.Id)

                    cmd.Parameters.AddWithValue("@ProductId", Product.Id)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)

                    ' Special prices are requested only when the licence has the feature and the
                    ' caller did not ask to ignore them.
                    cmd.Parameters.AddWithValue("@UseSpecialPrice", (LicenseRights.FeatureRights.HasSpecialPrices AndAlso Not (Me.IngoreSpecialPrices)))

                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasureId)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)

                    ' Licence flag for structured stock; the sales routine sends the same flag.
                    cmd.Parameters.AddWithValue("@UseStructuredStock", LicenseRights.ModuleRights.HasStructuredStock)

                    cmd.Parameters.AddWithValue("@LocationId", Me.LocationId)

                    ' The output parameters return the price, whether a special or system price
                    ' was used, and the currency and rate the price is quoted in. The values given
                    ' here are only starting values.
                    Dim cmd_Price As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@Price", Decimal.Zero) With {.Direction = ParameterDirection.Output, .DbType = DbType.Currency})
                    Dim cmd_IsSpecialPrice As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@IsSpecialPrice", False) With {.Direction = ParameterDirection.Output, .DbType = DbType.Boolean})
                    Dim cmd_IsSystemPrice As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@IsSystemPrice", False) With {.Direction = ParameterDirection.Output, .DbType = DbType.Boolean})
                    Dim cmd_CurrencyId As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@CurrencyId", 1) With {.Direction = ParameterDirection.Output, .DbType = DbType.Int32})
                    Dim cmd_ExchangeRate As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@ExchangeRate", Decimal.One) With {.Direction = ParameterDirection.Output, .DbType = DbType.Decimal, .Precision = 13, .Scale = 8})


                    ' The output values can be read only after this call returns.
                    cmd.ExecuteNonQuery()

                    Dim pricingMethod As Core.Enumerations.PricingMethod
                    ' A special price takes precedence over a system price; when neither flag is
                    ' set, the method is Custom.
                    If Convert.ToBoolean(cmd_IsSpecialPrice.Value) Then
                        pricingMethod = Core.Enumerations.PricingMethod.SpecialPrice
                    ElseIf Convert.ToBoolean(cmd_IsSystemPrice.Value) Then
                        pricingMethod = Core.Enumerations.PricingMethod.System
                    Else
                        pricingMethod = Core.Enumerations.PricingMethod.Custom
                    End If

                    ' The price is rounded away from zero to PricePrecision before PriceInfo adds
                    ' tax, so 12.345 at precision 2 becomes 12.35. The discount is zero, and the
                    ' supplier group's currency is treated as the transaction currency.
                    Result = New PriceInfo(Math.Round(Convert.ToDecimal(cmd_Price.Value), Me.PricePrecision, MidpointRounding.AwayFromZero), Decimal.Zero, pricingMethod, TaxCodeId, Convert.ToInt32(cmd_CurrencyId.Value), Convert.ToDecimal(cmd_ExchangeRate.Value), Me.PricePrecision, Supplier.Group.Currency.Id, TransactionExchangeRate)

                End Using
            End Using
        End Sub

        Private Sub ExecuteSalePrice()
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getSalesPrice]"

                    ' The procedure receives the customer and the product, each with its group and
                    ' sort code, plus the customer's price scale.
                    cmd.Parameters.AddWithValue("@CustomerId", Customer.Id)
                    cmd.Parameters.AddWithValue("@CustomerGroupId", Customer.Group.Id)
                    cmd.Parameters.AddWithValue("@CustomerSortCodeId", Customer.SortCode.Id)

                    cmd.Parameters.AddWithValue("@ProductId", Product.Id)

                    cmd.Parameters.AddWithValue("@ProductGroupId", Product.Group.Id)
                    cmd.Parameters.AddWithValue("@ProductSortCodeId", Product.SortCode.Id)

                    cmd.Parameters.AddWithValue("@PriceScaleId", Customer.PriceScale)

                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)

                    ' Only the licence flag is sent here; the caller's always-use choice goes in a
                    ' separate parameter.
                    cmd.Parameters.AddWithValue("@UseSpecialPrice", LicenseRights.FeatureRights.HasSpecialPrices)
                    cmd.Parameters.AddWithValue("@AlwaysUseSpecialPrices", Me.AlwaysUseSpecialPrices)

                    cmd.Parameters.AddWithValue("@UseStructuredStock", LicenseRights.ModuleRights.HasStructuredStock)

                    ' A missing job, service item or priority is sent as 0.
                    cmd.Parameters.AddWithValue("@JobId", If(Job Is Nothing, 0, Job.Id))
                    cmd.Parameters.AddWithValue("@ServiceItemId", If(ServiceItem Is Nothing, 0, ServiceItem.Id))
                    cmd.Parameters.AddWithValue("@PriorityId", If(Priority Is Nothing, 0, Priority.Id))

                    Dim cmd_ExchangeRate As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@ExchangeRate", Decimal.One) With {.Direction = ParameterDirection.Output, .DbType = DbType.Decimal, .Precision = 13, .Scale = 8})
                    ' The sales price comes back as decimal(18,5) and is not rounded before it
                    ' reaches PriceInfo.
                    Dim cmd_Price As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@Price", Decimal.Zero) With {.Direction = ParameterDirection.Output, .DbType = DbType.Decimal, .Precision = 18, .Scale = 5})
                    ' In-out parameter: the caller's discount goes in, and whatever the procedure
                    ' leaves in it becomes the result's discount.
                    Dim cmd_Discount As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@Discount", DiscountPercentage) With {.Direction = ParameterDirection.InputOutput, .DbType = DbType.Currency})

                    Dim cmd_CurrencyId As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@CurrencyId", 1) With {.Direction = ParameterDirection.Output, .DbType = DbType.Int32})

                    Dim cmd_IsSpecialPrice As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@IsSpecialPrice", False) With {.Direction = ParameterDirection.Output, .DbType = DbType.Boolean})
                    Dim cmd_IsContractPrice As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@IsContractPrice", False) With {.Direction = ParameterDirection.Output, .DbType = DbType.Boolean})

                    cmd.ExecuteNonQuery()

                    Dim pricingMethod As Core.Enumerations.PricingMethod
                    ' A special price takes precedence over a contract price; when neither flag is
                    ' set, the method is System.
                    If Convert.ToBoolean(cmd_IsSpecialPrice.Value) Then
                        pricingMethod = Core.Enumerations.PricingMethod.SpecialPrice
                    ElseIf Convert.ToBoolean(cmd_IsContractPrice.Value) Then
                        pricingMethod = Core.Enumerations.PricingMethod.Contract
                    Else
                        pricingMethod = Core.Enumerations.PricingMethod.System
                    End If

                    Dim currencyId As Integer = Convert.ToInt32(cmd_CurrencyId.Value)
                    Dim exchangeRate As Decimal = Convert.ToDecimal(cmd_ExchangeRate.Value)

                    ' For a job or service item, a price quoted in another currency is divided by
                    ' its rate and rounded to four places, then relabelled as the default currency
                    ' with rate 1. For example, 50 at rate 1.25 becomes 40.0000.
                    If ForceBaseCurrencyConversion Then
                        Dim defaultCurrency As CurrencyDetailInfo = UserDefaultManager.GetManager.CM.Currency
                        If currencyId <> defaultCurrency.Id Then
                            currencyId = defaultCurrency.Id
                            cmd_Price.Value = Decimal.Round(Convert.ToDecimal(cmd_Price.Value) / exchangeRate, 4, MidpointRounding.AwayFromZero)
                            exchangeRate = 1
                        End If
                    End If

                    ' The discount is rounded to two places away from zero, so 12.345 becomes
                    ' 12.35. The price is passed unrounded, and the customer group's currency is
                    ' the transaction currency.
                    Result = New PriceInfo(Convert.ToDecimal(cmd_Price.Value), Math.Round(Convert.ToDecimal(cmd_Discount.Value), 2, MidpointRounding.AwayFromZero), pricingMethod, TaxCodeId, currencyId, exchangeRate, Me.PricePrecision, Customer.Group.Currency.Id, TransactionExchangeRate)

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Contract labour pricing; unlike the other routines, the procedure returns no currency or
        ''' exchange rate.
        ''' </summary>
        Private Sub ExecuteLabourPrice()
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getContractLabourPrice]"

                    'One or the other will be nothing
                    cmd.Parameters.AddWithValue("@CustomerId", If(Customer IsNot Nothing, Customer.Id, 0))
                    ' Whichever of job or service item is missing is sent as 0, and the same
                    ' applies to a missing customer.
                    cmd.Parameters.AddWithValue("@JobId", If(Job IsNot Nothing, Job.Id, 0))
                    cmd.Parameters.AddWithValue("@ServiceItemId", If(ServiceItem IsNot Nothing, ServiceItem.Id, 0))

                    ' The labour rate must be supplied, because its Id is read without a Nothing
                    ' check.
                    cmd.Parameters.AddWithValue("@LabourRateId", LabourRate.Id)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    cmd.Parameters.AddWithValue("@PriorityId", If(Priority IsNot Nothing, Priority.Id, 0))

                    ' The procedure returns only the price and whether a contract price was used.
                    Dim price As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@Price", Decimal.Zero) With {.Direction = ParameterDirection.Output, .DbType = DbType.Decimal, .Precision = 18, .Scale = 5})
                    Dim isContractPrice As SqlClient.SqlParameter = cmd.Parameters.Add(New SqlClient.SqlParameter("@IsContractPrice", False) With {.Direction = ParameterDirection.Output, .DbType = DbType.Boolean})

                    cmd.ExecuteNonQuery()

                    Dim pricingMethod As Core.Enumerations.PricingMethod
                    ' Contract if flagged, otherwise System. The result is then built in the
                    ' company default currency with rate 1. The labour factories also pass a
                    ' transaction rate of 1, so PriceInfo's rate test fails and no rescaling
                    ' happens, even when the customer group's currency differs.
                    If Convert.ToBoolean(isContractPrice.Value) Then
                        pricingMethod = Core.Enumerations.PricingMethod.Contract
                    Else
                        pricingMethod = Core.Enumerations.PricingMethod.System
                    End If

                    'New Pricing Method works in units of HOURS
                    'LabourRateId + UnitType would indicate Hours
                    Result = New PriceInfo(Convert.ToDecimal(price.Value), Decimal.Zero, pricingMethod, TaxCodeId, UserDefaultManager.GetManager().CM.Currency.Id, 1, PricePrecision, Customer.Group.Currency.Id, TransactionExchangeRate)
                End Using
            End Using
        End Sub

#End Region

    End Class


End Namespace
