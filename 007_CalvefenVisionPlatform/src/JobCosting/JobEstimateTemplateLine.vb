Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.JobCosting.Transaction

Namespace JobCosting

    ''' <summary>
    '''   Represents a single line in a job estimate template
    ''' </summary>
    <Serializable()>
    Public Class JobEstimateTemplateLine
        Inherits CalvefenGeneralBusinessBase(Of JobEstimateTemplateLine)
        Implements ITransactionLine, IForeignExchange, IExtendedProperty

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of JobLineType)
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _MarkupProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean)
        Protected Shared ReadOnly _SystemExchangeRateProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _BaseUnitCostProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList)

        ''' <summary>
        '''   Gets the ID of this job estimate template line
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the type of account this job estimate template line represents
        ''' </summary>
        <Required>
        Public Property AccountType As JobLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(value As JobLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the ID of the account the line represents.
        ''' </summary>
        ''' <remarks>
        '''   This is determined by the type selected.
        ''' </remarks>
        Public Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the ID of the second account the line represents.
        ''' </summary>
        ''' <remarks>
        '''   Suppliers are the only account that can trigger a second account, that being a product
        ''' </remarks>
        Public Overridable Property Account2 As Integer
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(value As Integer)
                SetProperty(_Account2Property, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets the ordinal position of this line in the parent list
        ''' </summary>
        ''' <remarks>Numbers start at 1, not 0.</remarks>
        Public ReadOnly Property LineNo As Integer
            Get
                ' An unattached line sorts after every attached one. A line missing from its
                ' parent gives 0, because IndexOf returns -1.
                If Parent Is Nothing Then Return Integer.MaxValue
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the miscellaneous notes on the job estimate template line
        ''' </summary>
        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the total charge amount
        ''' </summary>
        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the line markup as a percentage
        ''' </summary>
        <Range(-100, Decimal.MaxValue)>
        Public Property Markup As Decimal
            Get
                Return GetProperty(_MarkupProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_MarkupProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the line total cost
        ''' </summary>
        Public Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(value As Decimal)
                ' Charge rounds to base currency decimals and Cost to line currency decimals. The
                ' two differ only when CurrencyDetails is overridden.
                SetProperty(_CostProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the ID of the cost centre for the job estimate template line
        ''' </summary>
        Public Property CostCentre As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CostCentreProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the ID of the stage for this job estimate template line
        ''' </summary>
        Public Property Stage As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
            Set(value As Integer)
                SetProperty(_StageProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the labour rate ID for this job estimate template line. Only used for the Labour line type.
        ''' </summary>
        Public Property LabourRate As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Detail information for the labour rate against this line
        ''' </summary>
        Public ReadOnly Property LabourRateDetails As LabourRateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(LabourRate)
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the labour type for this job estimate template line. Only used for the Labour line type.
        ''' </summary>
        Public Property LabourType As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Detail information for the labour type against this line. If no labour type is set the fefault costing type
        ''' is used as a fallback.
        ''' </summary>
        Public ReadOnly Property LabourTypeDetails As LabourTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourTypeDetailInfo)(LabourType)
            End Get
        End Property

        ''' <summary>
        '''   Detail information for the cost category against this line.
        ''' </summary>
        Public ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(CostCategory)
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the description of this job estimate template line.
        ''' </summary>
        <Required>
        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the ID of the location for this job estimate template line.
        ''' </summary>
        Public Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the unit of measure ID for this job estimate template line.
        ''' </summary>
        Public Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets the Id of the project that this job estimate template line belongs to.
        ''' </summary>
        Public ReadOnly Property Project As Integer
            Get
                ' Nothing converts to 0 for an Integer, so a line without a template parent
                ' reports project 0.
                If Not TypeOf Parent Is JobEstimateTemplateLineList Then Return Nothing

                Return DirectCast(Parent, JobEstimateTemplateLineList).RootParent.JobDetails.ProjectId
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the quantity in the UOM selected
        ''' </summary>
        Public Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets the base quantity, e.g. quantity in the base unit of measure.
        ''' </summary>
        Public ReadOnly Property BaseQuantity As Decimal
            Get
                ' Quantity 2.5 with a factor of 12 would give 30.0000. The factor here is always
                ' 1, so only derived classes change the result.
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        '''   Gets the uom factor to apply against the quantity for working out the base quantity
        ''' </summary>
        Public Overridable ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return Decimal.One
            End Get
        End Property

        ''' <summary>
        '''   Gets tax total amount.
        ''' </summary>
        ''' <remarks>Tax calculations are done in the rules.</remarks>
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the tax code id of this job estimate template line.
        ''' </summary>
        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the transaction number as per the header
        ''' </summary>
        <StringLength(25)>
        Public Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the user defined reference for the group
        ''' </summary>
        <StringLength(50)>
        Public Property GroupReference As String
            Get
                Return GetProperty(_GroupReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the user defined reference for the transaction
        ''' </summary>
        <StringLength(25)>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the cost category id of this job estimate template line.
        ''' </summary>
        Public Property CostCategory As Integer
            Get
                Return GetProperty(_CostCategoryProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CostCategoryProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the unit charge amount
        ''' </summary>
        <PositiveRange>
        Public Property UnitCharge As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the unit cost amount
        ''' </summary>
        <PositiveRange>
        Public Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the source document ID
        ''' </summary>
        Public Property SourceDocumentId As Integer
            Get
                Return GetProperty(_SourceDocumentIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceDocumentIdProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the source document type
        ''' </summary>
        Public Property SourceDocumentType As String
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_SourceDocumentTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the source document number
        ''' </summary>
        Public Property SourceDocumentNumber As String
            Get
                Return GetProperty(_SourceDocumentNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_SourceDocumentNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the source line ID
        ''' </summary>
        Public Property SourceLineId As Integer
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SourceLineIdProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets the currency ID used by this job estimate template line.
        ''' </summary>
        Public ReadOnly Property Currency As Integer
            Get
                Return CurrencyDetails.Id
            End Get
        End Property

        ''' <summary>
        '''   Detailed information on the base currency details for this company
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the currency details represented by this job estimate template line.
        ''' </summary>
        ''' <remarks>Since job costing estimates do not directly relate to a supplier, there is no way of determining 
        ''' the currency used for the estimate as such. Because of this, base currency is returned 
        ''' in all cases, with this property overridable to allow client modules to do the required work 
        ''' to return the correct currency information.</remarks>
        Public ReadOnly Overridable Property CurrencyDetails As CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        ''' <summary>
        '''   Gets or sets the exchange rate used by this job estimate template line.
        ''' </summary>
        Public Property ExchangeRate As Decimal
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the boolean value specifying if the exchange rate is locked against currency
        ''' </summary>
        Public Property ExchangeRateIsFixed As Boolean
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                ' A write denied by authorization is ignored silently instead of throwing.
                SetProperty(_ExchangeRateIsFixedProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property


        ''' <summary>
        '''   Gets or sets the system exchange rate for the line at created date
        ''' </summary>
        Public Property SystemExchangeRate As Decimal
            Get
                Return GetProperty(_SystemExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_SystemExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        '''  The base category types allowed to be set at line level for this exe
        ''' </summary>
        ''' <return>IEnumerable list of base cost category</return>
        Public ReadOnly Overridable Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
            Get
                ' A new list is built on each call. Derived classes override this to allow other
                ' base categories.
                Return New List(Of BaseCostCategory) From {
                    BaseCostCategory.Equipment,
                    BaseCostCategory.Purchases,
                    BaseCostCategory.Subcontractor
                }
            End Get
        End Property

#Region "Transcation Line Data Calculated against base currency"

        ''' <summary>
        '''   Gets the base tax calculated against the base currency
        ''' <remarks>For Sundry lines, input amounts are considered inclusive of any tax, 
        ''' therefore need to gross up tax to record correctly.
        ''' </remarks>
        ''' </summary>
        Friend ReadOnly Property BaseTax As Decimal
            Get
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        ''' <summary>
        '''   The base tax for the entire row
        ''' </summary>
        Friend ReadOnly Property BaseTaxTotal As Decimal
            Get
                If Quantity < 0 Then Return BaseTax * Decimal.MinusOne

                Return BaseTax
            End Get
        End Property

        ''' <summary>
        '''   Gets the unit cost against the base currency
        ''' </summary>
        Friend ReadOnly Property BaseUnitCost As Decimal
            Get
                Return GetProperty(_BaseUnitCostProperty)
            End Get
        End Property

        ''' <summary>
        '''   Gets the total cost against the base currency
        ''' </summary>
        Public ReadOnly Property BaseCost As Decimal
            Get
                ' ExchangeRate must not be 0. Cost 150 at rate 1.5 with 2 base decimals gives
                ' 100.00.
                Return Decimal.Round(Cost / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        '''   Gets the value of inventory items transferred, written off or stocktake against base currency
        ''' </summary>
        Friend ReadOnly Property StockValue As Decimal
            Get
                Return GetProperty(_StockValueProperty)
            End Get
        End Property

        ''' <summary>
        '''   Quick reference back to the root parent object
        ''' </summary>
        Protected ReadOnly Property RootParent As JobEstimateTemplate
            Get
                If Not TypeOf Parent Is JobEstimateTemplateLineList Then Return Nothing
                Return DirectCast(Parent, JobEstimateTemplateLineList).RootParent
            End Get
        End Property

        ''' <summary>
        '''   Default value for UseForeignExchange in job estimate template lines is current based on whether the currency is not the base currency
        ''' </summary>
        Public Overridable ReadOnly Property UseForeignExchange As Boolean
            Get
                ' A currency that is invalid or is the base currency means no foreign exchange.
                Return CurrencyDetails.IsValid AndAlso Not CurrencyDetails.IsBaseCurrency
            End Get
        End Property


#End Region

#Region "Readonly Properties"

        ''' <summary>
        '''   Gets the cost centre detail information.
        ''' </summary>
        Public ReadOnly Property CostCentreDetails As CostCentreDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCentreDetailInfo)(CostCentre)
            End Get
        End Property

        ''' <summary>
        '''   Gets the stage detail information.
        ''' </summary>
        Public ReadOnly Property StageDetails As StageDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StageDetailInfo)(Stage)
            End Get
        End Property

        ''' <summary>
        '''	    Gets the extended properties that can be recorded against this line.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region "Work Properities"

        ''' <summary>
        '''   Use a local variable for tax calculations so that ParentLine does not become dirty
        ''' </summary>
        Dim vTaxResult As TaxResult = New TaxResult

        ''' <summary>
        '''   Depending on the account type selected, return a string displaying the code and the description.
        ''' </summary>
        Public ReadOnly Property AccountCode As String
            Get
                Select Case AccountType
                    Case JobLineType.IC
                        ' Product and staff codes only appear when the line also implements
                        ' IProductDetail or IStaffDetail. Otherwise an empty string is returned.
                        Dim _product = TryCast(Me, IProductDetail)?.ProductDetails

                        Return If(_product Is Nothing, String.Empty, $"{_product.Code} ({_product.Description})")
                    Case JobLineType.LB
                        Dim _staff = TryCast(Me, IStaffDetail)?.StaffDetails

                        Return If(_staff Is Nothing, String.Empty, $"{_staff.Code} ({_staff.FirstName} {_staff.LastName})")
                    Case JobLineType.CR ' Supplier
                        Dim _supplier = DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Account)

                        Return If(_supplier Is Nothing, String.Empty, $"{_supplier.Code} ({_supplier.Name})")
                    Case Else
                        Return String.Empty
                End Select

            End Get
        End Property

        ''' <summary>
        '''   Depending on the account type selected, return a string displaying the code and the description.
        ''' </summary>
        Public ReadOnly Property Account2Code As String
            Get
                Select Case AccountType
                    Case JobLineType.CR
                        Dim _product = TryCast(Me, IProductDetail)?.ProductDetails

                        Return If(_product Is Nothing, String.Empty, $"{_product.Code} ({_product.Description})")
                    Case Else
                        Return String.Empty
                End Select

            End Get
        End Property

        ''' <summary>
        '''     Method to return a clone in relation to this document item currency
        ''' </summary>
        ''' <returns></returns>
        Public Function GetClonedForeignExchangeObject() As ForeignExchange
            Return ForeignExchange.GetObject(Me)
        End Function

#End Region

#Region "Methods"

        ''' <summary>
        ''' Checks every rule in the OnFetch state. Broken rules are reported, while the
        ''' recalculating rules, which act only when RuleState is 0, leave the amounts alone.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        '''   Filter for the CanWrite rules
        ''' </summary>
        ''' <param name="propertyName">The property name</param>
        ''' <returns>True if the rule can write</returns>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Tax, TaxCode, Location, UnitOfMeasure, the references, labour rate and type, and
            ' Account2 are never writable at this level. Derived classes can allow them by
            ' overriding this. Because Tax is refused here, CalculateTax returns before doing any
            ' work unless a derived class allows Tax to be written.
            If propertyName.Equals(_TransactionNumberProperty.Name) _
              OrElse propertyName.Equals(_ReferenceProperty.Name) _
              OrElse propertyName.Equals(_LocationProperty.Name) _
              OrElse propertyName.Equals(_TaxCodeProperty.Name) _
              OrElse propertyName.Equals(_TaxProperty.Name) _
              OrElse propertyName.Equals(_GroupReferenceProperty.Name) _
              OrElse propertyName.Equals(_LabourRateProperty.Name) _
              OrElse propertyName.Equals(_LabourTypeProperty.Name) Then
                Return False

            ElseIf propertyName.Equals(_LocationProperty.Name) _
              OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then

                Return False

            ElseIf propertyName.Equals(_TransactionNumberProperty.Name) _
              OrElse propertyName.Equals(_GroupReferenceProperty.Name) _
              OrElse propertyName.Equals(_ReferenceProperty.Name) Then

                Return False

            ElseIf propertyName.Equals(_TaxCodeProperty.Name) Then

                Return False

            ElseIf propertyName.Equals(_Account2Property.Name) Then

                Return False

            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CostUpdated is related to UnitCostProperty, through cost / quanitity 
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CostUpdated, _CostProperty, 0)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf UnitCostUpdated, _UnitCostProperty, 0)

            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf ChargeUpdated, _ChargeProperty, 0)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf MarkupUpdated, _MarkupProperty, 0)

            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf UnitChargeUpdated, _UnitChargeProperty, 0)

            ' Calc Totals
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CalculateTotals, _QuantityProperty, 0)

            ' Labour rate or type refresh based on the rate card
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf UnitCostUpdated, _LabourRateProperty, 0)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf UnitCostUpdated, _LabourTypeProperty, 0)

            ' CostCentre and Stage
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf ValidCostCentre, _CostCentreProperty, 0)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf ValidStage, _StageProperty, 0)

            ' Cost category change (includes foreign exchange rate) > Charge > UnitCharge
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CostCategoryChanged, _ExchangeRateProperty, 5)
            ' CostCategoryChanged runs at priority 2, after ValidCostCategory at priority 1, so
            ' the category is checked before a charge is priced from it. It is also hooked to
            ' ExchangeRate at priority 5, because pricing uses BaseCost, which divides Cost by
            ' ExchangeRate.
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CostCategoryChanged, _CostCategoryProperty, 2)

            ' Need cost price increase to be picked up here.
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CostCategoryChanged, _CostProperty, 2)

            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf ValidCostCategory, _CostCategoryProperty, 1)

            ' Tax calculations
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CalculateTax, _TaxCodeProperty)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CalculateTax, _QuantityProperty)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CalculateTax, _CostProperty)
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CalculateTax, _UnitCostProperty)

            ' Validate sign of the quantity matches sign of the cost
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CheckSign, _CostProperty, -1)
            ' Priority -1 puts the sign check ahead of the recalculation rules on Cost and Charge.
            ' A failure sets StopProcessing, so a cost or charge whose sign disagrees with the
            ' quantity is not carried into unit prices or markup.
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf CheckSign, _ChargeProperty, -1)

            'AccountId
            ValidationRules.AddRule(Of JobEstimateTemplateLine)(AddressOf Validation.CommonRules.ValidJobLabourRate, _LabourRateProperty, 0)
        End Sub

        Private Shared Function CalculateTotals(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            ' Recalculates only when RuleState is 0, which is the user-edit state. Charge and Cost
            ' are both rebuilt from the unit prices at base currency decimals. For example,
            ' UnitCharge 12.3456 x Quantity 3 = 37.0368, which is stored as 37.04.
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                target.LoadProperty(_ChargeProperty, Decimal.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                target.LoadProperty(_CostProperty, Decimal.Round(target.UnitCost * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' LoadProperty runs no rules, so the dependent rules are checked here in the
                ' OnFetch state. The recalculating rules skip their work in that state, and only
                ' checks such as the sign rule report.
                target.CheckRules(ValidationRuleState.OnFetch, _ChargeProperty)
                target.CheckRules(ValidationRuleState.OnFetch, _CostProperty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Applies only to labour lines during a user edit with a parent template. Unit and total
        ''' cost come from the rate card unless the edit was to UnitCost or Cost, so a typed cost is
        ''' kept.
        ''' </summary>
        Protected Shared Function LabourRateOrTypeChanged(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.RootParent Is Nothing Then Return True
            If target.AccountType = JobLineType.LB Then

                Dim contractPriceApplied As Boolean
                Dim coefficient As Decimal = Decimal.One
                coefficient = target.LabourTypeDetails.Coefficient

                If Not e.PropertyName.Equals(_UnitCostProperty.Name) AndAlso Not e.PropertyName.Equals(_CostProperty.Name) Then

                    target.LoadProperty(_UnitCostProperty, target.LabourRateDetails.CostRate * coefficient)
                    target.LoadProperty(_CostProperty, target.UnitCost * target.Quantity)
                End If

                ' Unit charge is the rate's charge rate times the labour type coefficient. The job
                ' pricing is given that value divided back by the coefficient, and its result is
                ' multiplied again. For example, ChargeRate 40 with coefficient 1.5 gives
                ' UnitCharge 60, priced as 40 per unit.
                target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.LabourRateDetails.ChargeRate * coefficient, 4, MidpointRounding.AwayFromZero))
                target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails, target.RootParent.JobDetails, target.LabourRateDetails, target.BaseCurrencyDetails, UserDefaultManager.GetManager.CM.SystemDate, target.Quantity, Decimal.Round(target.UnitCharge.SafeDivide(coefficient), 4, MidpointRounding.AwayFromZero), target.BaseCost, Nothing, If(target.Quantity < 0, -target.BaseQuantity, target.BaseQuantity), contractPriceApplied) * coefficient)

                target.LoadProperty(_MarkupProperty, JobDetailInfo.CalculateChargeMargin(target.CostCategoryDetails, target.RootParent.JobDetails))

                RefreshOrMarkupUpdated(target, e, True, contractPriceApplied)

                ' If the unit charge no longer reproduces the charge at currency decimals, it is
                ' rederived as Charge / Quantity.
                If Decimal.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) <> target.Charge Then
                    target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero))
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reads the property named by the rule, so the same rule serves both Cost and Charge. A
        ''' zero quantity or a zero value always passes; Quantity -2 with Cost 10 fails. The
        ''' description is set every time but is only shown when the rule fails.
        ''' </summary>
        Private Shared Function CheckSign(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            Dim valueToCheck As Decimal = Convert.ToDecimal(CallByName(target, e.PropertyName, CallType.Get))

            Dim result = (target.Quantity <= 0 AndAlso valueToCheck <= 0) OrElse
                         (target.Quantity >= 0 AndAlso valueToCheck >= 0)

            e.StopProcessing = Not result
            e.Description = "Value must match quantity sign"

            Return result
        End Function

        Private Shared Function CostUpdated(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            ' Unit cost is derived from the new total to 4 places: Cost 100 over Quantity 3 gives
            ' 33.3333. Charge then follows the markup, unless RefreshOrMarkupUpdated treats the
            ' charge as fixed.
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                'user changed cost, so change the units accordingly
                target.LoadProperty(_UnitCostProperty, Decimal.Round(target.Cost.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero))

                RefreshOrMarkupUpdated(target, e, False, False)
            End If

            Return True
        End Function

        Private Shared Function UnitCostUpdated(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                ' LoadProperty skips the Cost setter, so the total here keeps 4 decimal places
                ' rather than the currency's: UnitCost 33.3333 x Quantity 3 = 99.9999.
                target.LoadProperty(_CostProperty, Decimal.Round(target.UnitCost * target.Quantity, 4, MidpointRounding.AwayFromZero))

                ' When this rule fires for LabourRate or LabourType, the charge is only refreshed.
                ' A direct UnitCost edit passes refreshOnly False, so the charge is repriced from
                ' the markup.
                RefreshOrMarkupUpdated(target, e, Not e.PropertyName.Equals(_UnitCostProperty.Name), False)
            End If

            Return True
        End Function

        Private Shared Function MarkupUpdated(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            'Do not recalc in OnFetch state
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then

                ' Charge = Cost x (1 + Markup / 100). Cost 200 with Markup 25 gives 250.00.
                target.LoadProperty(_ChargeProperty, Decimal.Round(target.Cost * (1 + (target.Markup / 100)), target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' UnitCharge is only rederived when it no longer reproduces Charge, so a unit
                ' price that already rounds to the total is kept. For example, 3 x 83.3333 =
                ' 249.9999 rounds to 250.00, which leaves UnitCharge alone.
                If Decimal.Round(target.Quantity * target.UnitCharge, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) <> target.Charge Then
                    target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero))
                End If
            End If

            Return True
        End Function

        Private Shared Function ChargeUpdated(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            'Do not recalc in OnFetch state
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then

                target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero))
                ' Markup = (Charge / Cost - 1) x 100, or 0 when Cost is 0 so there is no division
                ' by zero. Charge 250 over Cost 200 gives 25.00.
                target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))

            End If

            Return True
        End Function

        Private Shared Function UnitChargeUpdated(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            'Do not recalc in OnFetch state
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then

                target.LoadProperty(_ChargeProperty, Decimal.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                If e.PropertyName.Equals(_UnitChargeProperty.Name) Then
                    ' This markup keeps 4 places, because LoadProperty bypasses the Markup setter
                    ' that would round to 2.
                    target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 4, MidpointRounding.AwayFromZero))
                End If
            End If

            Return True
        End Function


        Private Shared Function ValidCostCentre(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            ' A line not attached to a template has no job to check against, so it passes.
            If target.RootParent Is Nothing Then
                Return True
            End If

            ' Set before any check, so every failure here is a warning. In CSLA a warning does not
            ' make the object invalid and does not block a save.
            e.Severity = RuleSeverity.Warning

            If target.CostCentre = 0 Then
                ' 0 means no cost centre. That is flagged when the job has any cost centres or
                ' posts by cost centre.
                If target.RootParent.JobDetails.CostCentres.Count <> 0 OrElse target.RootParent.JobDetails.PostingMethod = JobPostByMethod.CostCentre Then
                    e.Description = "A cost centre should be provided"
                    ' Never allow a blank centre if a project has cost centres against it
                    Return False
                End If
            End If
            If target.CostCentre <> 0 Then
                Dim costCentre As JobCostCentreDetailInfo = target.RootParent.JobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre)

                If costCentre Is Nothing Then
                    e.Description = "This cost centre cannot be used with this job"
                    Return False
                End If
                ' A blocked cost centre is accepted only when the template allows writing after
                ' processing.
                If Not target.RootParent.AllowWriteAfterProcess AndAlso costCentre.Blocked Then
                    e.Description = "This cost centre is blocked"
                    Return False
                End If
            End If

            Return True
        End Function

        Private Shared Function ValidStage(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing Then
                Return True
            End If

            ' As in ValidCostCentre, every failure is a warning, 0 means no stage, and a blocked
            ' stage passes only when writing after processing is allowed.
            e.Severity = RuleSeverity.Warning

            If target.Stage = 0 Then
                If target.RootParent.JobDetails.Stages.Count <> 0 OrElse target.RootParent.JobDetails.PostingMethod = JobPostByMethod.Stage Then
                    e.Description = "A stage should be provided"
                    ' Never allow a blank stage if a project has stages against it
                    Return False
                End If
            End If
            If target.Stage <> 0 Then
                Dim stage As JobStageDetailInfo = target.RootParent.JobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage)

                If stage Is Nothing Then
                    e.Description = "This stage cannot be used with this job"
                    Return False
                End If
                If Not target.RootParent.AllowWriteAfterProcess AndAlso stage.Blocked Then
                    e.Description = "This stage is blocked"
                    Return False
                End If
            End If

            Return True
        End Function

        Protected Shared Function CostCategoryChanged(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean

            ' Does nothing outside user edits or without a parent template, since pricing needs
            ' the job details.
            If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.RootParent Is Nothing Then Return True

            Dim _product As IProductDetail = TryCast(target, IProductDetail)
            Dim productDetail As ProductDetailInfo = Nothing
            If Not _product Is Nothing Then productDetail = _product.ProductDetails

            Dim contractPriceApplied As Boolean

            ' The job prices the charge from the category, rate card, product and quantity. The
            ' quantity passed is made non-negative; with the unit factor of 1 used here, Quantity
            ' -4 is passed as 4.
            target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount(CostCategoryDetailInfo.GetObject(target.CostCategory), target.RootParent.JobDetails, target.LabourRateDetails, target.BaseCurrencyDetails, UserDefaultManager.GetManager.CM.SystemDate, target.Quantity, target.UnitCharge, target.BaseCost, productDetail, If(target.Quantity >= 0, target.BaseQuantity, -target.BaseQuantity), contractPriceApplied))
            target.LoadProperty(_MarkupProperty, JobDetailInfo.CalculateChargeMargin(target.CostCategoryDetails, target.RootParent.JobDetails))

            ' Called with refreshOnly True, so the priced charge is never overwritten from the old
            ' markup. Only a fixed-charge markup is recomputed from it.
            RefreshOrMarkupUpdated(target, e, True, contractPriceApplied)
            ' UnitCharge is always rederived from the priced charge: Charge 250 over Quantity 3
            ' gives 83.3333.
            target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero))
            Return True

        End Function

        Private Shared Function ValidCostCategory(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            ' If the default rule passes, determine if the cost category selected belongs to an allowable base cost category
            If Not Validation.CommonRules.ValidCostCategory(target, e) Then Return False
            Dim _costCategory As CostCategoryDetailInfo = CostCategoryDetailInfo.GetObject(target.CostCategory)

            ' provide the user with a message
            e.Description = String.Format("The {0} base category is not allowed on this line", [Enum].GetName(GetType(BaseCostCategory), _costCategory.BaseCategory))

            ' The description is set before the test, so it is shown whenever the base category is
            ' not in AllowedBaseCostCategories.
            Return target.AllowedBaseCostCategories.Contains(_costCategory.BaseCategory)

        End Function

        ''' <summary>
        '''   Calculate the tax for the line.
        ''' </summary>
        ''' <param name="target">Target business rules object</param>
        ''' <param name="e">Rules arguments</param>
        ''' <returns>True/False the rules passes</returns>
        Protected Shared Function CalculateTax(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean

            ' If doing an onUpdate, dont do anything
            If target.RuleState = ValidationRuleState.OnUpdate _
            OrElse Not target.CanWriteProperty(_TaxProperty.Name) _
            Then Return True

            Dim decimalPlaces As Integer = target.BaseCurrencyDetails.Decimals

            If target.AccountType = JobLineType.CR OrElse target.AccountType = JobLineType.CB Then
                ' use the transaction foreign currency decimals for tax
                decimalPlaces = target.CurrencyDetails.Decimals
            End If

            ' Tax is only calculated for a positive account Id. Otherwise Tax and BaseTax keep
            ' their previous values.
            If target.Account > 0 Then

                ' Do foreign tax calcs First
                target.vTaxResult = CalculateExclusiveTax(target.Cost, target.TaxCode, target.CurrencyDetails.Decimals)
                ' The foreign figure from Cost goes to Tax, and the base figure from BaseCost goes
                ' to BaseTax. vTaxResult is left holding the base result.
                target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)


                ' Do base Tax Calcs Next
                target.vTaxResult = CalculateExclusiveTax(target.BaseCost, target.TaxCode, target.CurrencyDetails.Decimals)
                target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)

            End If
            Return True

        End Function

        ''' <summary>
        '''   Routine to verify the value is populated and not empty
        ''' </summary>
        ''' <param name="target">The object being validated</param>
        ''' <param name="e">Event data for the validation process</param>
        ''' <returns>True/False validation passes</returns>
        Protected Shared Function ValueRequired(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            Dim _req As New RequiredAttribute
            e.Description = _req.ErrorMessage

            Return _req.IsValid(CallByName(target, e.PropertyName, CallType.Get))
        End Function

        ''' <summary>
        ''' Counts other purchase invoices for this supplier that share the same non-blank
        ''' reference, excluding the one whose Id equals this line's Id. An empty reference is not
        ''' checked, and a match is only a warning.
        ''' </summary>
        Protected Shared Function WarnOnDuplicateReference(target As JobEstimateTemplateLine, e As RuleArgs) As Boolean
            If Not String.IsNullOrEmpty(target.Reference) Then
                Dim exists = ScalarCommand.Execute(Of Integer)("SELECT COUNT(*) FROM [cr].[PurchaseInvoice] WHERE SupplierId = @SupplierId AND Reference = @Reference AND RTRIM(Reference) <> '' AND PurchaseInvoiceId <> @TransactionId",
                    New Dictionary(Of String, Object) From {
                    {"@SupplierId", target.Account},
                    {"@Reference", target.Reference},
                    {"@TransactionId", target.Id}
                    })

                If exists > 0 Then
                    e.Description = "The reference used on the purchase invoice for this supplier has been used before "
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If
            End If

            Return True
        End Function


        Protected Shared Sub RefreshOrMarkupUpdated(target As JobEstimateTemplateLine, e As RuleArgs, refreshOnly As Boolean, IsContractPrice As Boolean)
            ' The charge is treated as fixed, and the markup is derived from it, in these cases:
            ' labour lines whose rate has no variable charge, labour lines with zero markup,
            ' product lines whose category enforces a zero markup or whose job has zero material
            ' markup, and any contract price. In every other case the charge is repriced from the
            ' markup unless refreshOnly is set.
            If (target.AccountType = JobLineType.LB AndAlso (Not target.LabourRateDetails.ChargeVariable OrElse target.Markup = 0 OrElse IsContractPrice)) OrElse
                (target.AccountType = JobLineType.IC AndAlso
                 ((target.CostCategoryDetails.EnforceMarkUp AndAlso target.CostCategoryDetails.MarkUp = 0) OrElse
                  (Not target.RootParent Is Nothing AndAlso target.RootParent.JobDetails.MaterialMarkUp = 0) OrElse
                  IsContractPrice)) Then
                target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))
            Else
                ' With refreshOnly set, neither charge nor markup changes on this path.
                If Not refreshOnly Then MarkupUpdated(target, e)
            End If
        End Sub

#End Region

#Region "Create"

        Protected Sub New()
            ' Turns off CSLA's IEditableObject handling, so data binding does not call BeginEdit,
            ' CancelEdit or EndEdit on this line.
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Creates a line that inherits cost centre, stage and cost category from another line. If
        ''' the source category's base category is not allowed here, the default category is used
        ''' instead.
        ''' </summary>
        Protected Sub Child_Create(source As JobEstimateTemplateLine)
            LoadProperty(_CostCentreProperty, source.CostCentre)
            LoadProperty(_StageProperty, source.Stage)
            Dim _costCategory As CostCategoryDetailInfo = CostCategoryDetailInfo.GetObject(source.CostCategory)

            If AllowedBaseCostCategories.Contains(_costCategory.BaseCategory) Then
                LoadProperty(_CostCategoryProperty, source.CostCategory)
            Else
                SetDefaultCostCategory()
            End If

            ' Parent Id 0 is used because the line has not been saved yet.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateTemplateLine).Name, 0))

            RunLineValidationRefreshRules()
        End Sub

        Protected Sub Child_Create()
            ' This Id is sent as the in/out parameter on first save and replaced by the value the
            ' procedure returns.
            LoadProperty(_IdProperty, GetNextId)

            LoadProperty(_QuantityProperty, Decimal.One)

            ' An exchange rate of 1 keeps BaseCost equal to Cost and keeps BaseCost from dividing
            ' by zero.
            LoadProperty(_ExchangeRateProperty, Decimal.One)
            LoadProperty(_SystemExchangeRateProperty, Decimal.One)
            LoadProperty(_ExchangeRateIsFixedProperty, True)

            SetDefaultCostCategory()

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateTemplateLine).Name, 0))

            ' Rules are checked in the OnFetch state, so the defaults are validated without being
            ' recalculated.
            RunLineValidationRefreshRules()
        End Sub

#End Region

#Region "Fetch"

        Protected Sub OnFetch(edr As ExtendedSafeDataReader, AccountType As JobLineType)

            LoadProperty(_IdProperty, edr.GetInteger("JobEstimateTemplateLineId"))
            LoadProperty(_AccountTypeProperty, AccountType)

            ' The account column read depends on the line type. Types not listed leave Account at
            ' 0.
            Select Case AccountType
                Case JobLineType.GL
                    LoadProperty(_AccountProperty, edr.GetInteger("AccountId"))
                Case JobLineType.LB
                    LoadProperty(_AccountProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
                    LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
                Case JobLineType.IC
                    LoadProperty(_AccountProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))

                Case JobLineType.CR

                    LoadProperty(_AccountProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_Account2Property, edr.GetInteger("ProductId"))
                    ' Tax is only loaded for supplier lines; other types start at 0.
                    LoadProperty(_TaxProperty, edr.GetDecimal("ForeignTax"))
                    LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            End Select

            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_GroupReferenceProperty, edr.GetString("GroupReference"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            ' Only the foreign cost columns are read. The base cost, unit cost and tax saved
            ' alongside them are not loaded back.
            LoadProperty(_UnitCostProperty, edr.GetDecimal("ForeignUnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("ForeignCost"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_CostCentreProperty, edr.GetInteger("CostCentreId"))
            LoadProperty(_StageProperty, edr.GetInteger("StageId"))
            LoadProperty(_ExchangeRateIsFixedProperty, edr.GetBoolean("ExchangeRateIsFixed"))
            LoadProperty(_ExchangeRateProperty, edr.GetDecimal("ExchangeRate"))
            LoadProperty(_SystemExchangeRateProperty, edr.GetDecimal("SystemExchangeRate"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_CostCategoryProperty, edr.GetInteger("CostCategoryId"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            ' Markup is not read from the row but derived from the loaded amounts: Charge 115 over
            ' Cost 100 gives 15.00.
            LoadProperty(_MarkupProperty, Decimal.Round(If(Me.Cost = 0, 0, ((Me.Charge / Me.Cost) - 1) * 100), 2, MidpointRounding.AwayFromZero))

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateTemplateLine).Name, Me.Id))

            ' refreshOnly True keeps the stored charge; at most the markup is recomputed from it.
            RefreshOrMarkupUpdated(Me, New RuleArgs(_UnitCostProperty), True, False)
        End Sub

#End Region

#Region "Insert, Update"

        Protected Sub OnInsertUpdate(parent As JobEstimateTemplate)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobEstimateTemplateLine]"

                    With cmd.Parameters
                        ' The merge procedure both inserts and updates. The Id is in/out so that a
                        ' new line gets its database Id back.
                        Dim idParam = .AddWithValue("@JobEstimateTemplateLineId", Id)
                        idParam.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@JobEstimateTemplateId", parent.Id)
                        .AddWithValue("@JobLineTypeId", AccountType)

                        Select Case AccountType
                            Case JobLineType.LB
                                .AddWithValue("@StaffId", Account)
                                .AddWithValue("@LabourRateId", LabourRate)
                                .AddWithValue("@LabourTypeId", LabourType)
                            Case JobLineType.GL, JobLineType.CB
                                .AddWithValue("@AccountId", Account)
                            Case JobLineType.IC
                                .AddWithValue("@ProductId", Account)
                            Case JobLineType.CR
                                ' A zero supplier or product is sent as NULL rather than as Id 0.
                                .AddWithValue("@SupplierId", IIf(Account = 0, DBNull.Value, Account))
                                .AddWithValue("@ProductId", IIf(Account2 = 0, DBNull.Value, Account2))
                        End Select

                        ' LineNo is the current position in the parent list, so saving numbers the
                        ' lines in list order.
                        .AddWithValue("@LineNo", LineNo)

                        .AddWithValue("@TransactionNumber", TransactionNumber)
                        .AddWithValue("@GroupReference", GroupReference)
                        .AddWithValue("@Reference", Reference)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .AddWithValue("@Quantity", Quantity)
                        .AddWithValue("@UnitCharge", UnitCharge)
                        .AddWithValue("@TaxCodeId", TaxCode)
                        .AddWithValue("@CurrencyId", [Currency])

                        .AddWithValue("@Charge", Charge)

                        ' The plain cost and tax parameters carry base currency values; the
                        ' Foreign ones carry the line currency values.
                        .AddWithValue("@UnitCost", BaseUnitCost)
                        .AddWithValue("@Cost", BaseCost)
                        .AddWithValue("@Tax", BaseTax)

                        .AddWithValue("@ForeignUnitCost", UnitCost)
                        .AddWithValue("@ForeignCost", Cost)
                        .AddWithValue("@ForeignTax", Tax)
                        .AddWithValue("@ExchangeRate", ExchangeRate)
                        .AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)

                        .AddWithValue("@CostCentreId", CostCentre)
                        .AddWithValue("@StageId", Stage)

                        .AddWithValue("@CostCategoryId", CostCategory)

                        .AddWithValue("@Notes", Notes)

                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    End With

                    cmd.ExecuteNonQuery()

                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@JobEstimateTemplateLineId").Value))
                    End If

                    ' Children are saved after the new Id has been loaded, so they receive this
                    ' line with its database Id.
                    FieldManager.UpdateChildren(Me)
                End Using
            End Using
        End Sub

#End Region

#Region "Delete Self"

        Protected Sub OnDeleteSelf(parent As JobEstimateTemplate)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobEstimateTemplateLine]"

                    With cmd.Parameters
                        .AddWithValue("@JobEstimateTemplateLineId", Me.[Id])
                    End With

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        '''   Pick up the default cost category for the intstallation
        ''' </summary>
        ''' <remarks>Ordered by code, pick up the first in the list that is also in the AllowedTypes list and is active.</remarks>
        Protected Sub SetDefaultCostCategory()
            ' Make sure we get the first available active sorted by code
            Dim _costCategory As CostCategoryLookupInfo =
                CostCategoryLookupInfoList.GetList.OrderBy(Function(o) o.Code).
                                                  FirstOrDefault(Function(o) AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active)

            If Not _costCategory Is Nothing Then
                LoadProperty(_CostCategoryProperty, _costCategory.Id)
            Else
                ' 0 when no active category of an allowed base type exists.
                LoadProperty(_CostCategoryProperty, 0)
            End If
        End Sub

#End Region

#Region "Interface Implementation Calls"

#Region "ITransactionLine"

        Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            ' Need to generate a new id, since copy is valid only of the line type is not new
            Dim res As JobEstimateTemplateLine = Clone()
            ' LoadProperty runs no rules, so the copy keeps the source's Cost, Charge and unit
            ' prices while its quantity is zero.
            res.LoadProperty(_IdProperty, GetNextId)

            ' Clear the qty
            res.LoadProperty(_QuantityProperty, Decimal.Zero)

            Return res
        End Function

        Overridable Sub DoProcess() Implements ITransactionLine.DoProcess
            ' nothing here to process otherwise
        End Sub

        Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' for interface implementation only
            MarkDirty(True)
        End Sub

#End Region

#Region "IForeignExchange"

        Private Property ExchangeRateIsFixed1 As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return ExchangeRateIsFixed
            End Get
            Set(value As Boolean)
                ExchangeRateIsFixed = value
            End Set
        End Property

        Private Property ExchangeRate1 As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return ExchangeRate
            End Get
            Set(value As Decimal)
                ExchangeRate = value
            End Set
        End Property

        Private ReadOnly Property CurrencyDetails1 As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                Return CurrencyDetails
            End Get
        End Property
        Private ReadOnly Property UseForeignExchange1 As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return UseForeignExchange
            End Get
        End Property

        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
