' Holds a read-only snapshot of one supplier record, loaded through the CSLA data portal from the
' [cr].[SupplierExpanded] view. Callers get an instance from one of the GetObject overloads, by
' numeric id or by supplier code, and both lead into DataPortal_Fetch. The fetch copies scalar
' columns into registered managed properties and keeps the sort code, group, tax code and trading
' term ids in private fields. It also loads both addresses straight away. The related detail
' objects, branch accounts and delivery methods are fetched only when first read and then cached
' in the field manager, so those getters rely on the fetch having run first; IsValid reports
' whether the fetch found a row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Common

Namespace Creditors
  ''' <summary>
  ''' The constructor is private, so instances come only from the shared GetObject functions. Every
  ''' property is read-only, so values change only inside DataPortal_Fetch or the lazy-loading
  ''' getters.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class SupplierDetailInfo
    Inherits CalvefenReadOnlyBase(Of SupplierDetailInfo)

#Region " Properties "

    ''' <summary>
    ''' Get the Id for the supplier.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        ' The value comes from the SupplierId column. It is the key passed to the address,
        ' delivery method and branch account lookups, so all of those use whatever was loaded
        ' here.
        Return Me.GetProperty(_IdProperty)
      End Get
    End Property
    ''' <summary>
    ''' Each shared PropertyInfo registers a managed property with the field manager, and the lambda
    ''' ties it to the matching public property. GetProperty and LoadProperty use it as the key. A
    ''' field that was never loaded reads as its registered default, so a fetch that finds no row
    ''' leaves Id at 0.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
                             RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Gets the code for the supplier.
    ''' </summary>
    Public ReadOnly Property Code() As String
      Get
        ' Holds the same Code column that GetObject(String) searches, so a supplier fetched by
        ' code returns that same text here.
        Return Me.GetProperty(_CodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Code)

    ''' <summary>
    ''' Gets the name for the supplier.
    ''' </summary>
    Public ReadOnly Property Name() As String
      Get
        Return Me.GetProperty(_NameProperty)
      End Get
    End Property
    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Name)

    ''' <summary>
    ''' Gets the trading name for the supplier.
    ''' </summary>
    Public ReadOnly Property TradingName() As String
      Get
        Return Me.GetProperty(_TradingNameProperty)
      End Get
    End Property
    Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.TradingName)


    ''' <summary>
    ''' Holds the raw SortCodeId column value. It is used only to fetch the sort code detail the
    ''' first time SortCode is read, so DataPortal_Fetch must set it before that read.
    ''' </summary>
    Private _SortCodeId As Integer

    ''' <summary>
    ''' Get the sort code detail that is associated with the supplier detail. 
    ''' </summary>
    Public ReadOnly Property SortCode As SortCodeDetailInfo
      Get
        ' FieldExists stays False until LoadProperty stores a value, so the lookup below runs at
        ' most once per instance and later reads return the cached object.
        If FieldManager.FieldExists(_SortCodeProperty) = False Then
          ' The lookup uses _SortCodeId exactly as the fetch stored it. When no row was read, the
          ' field is still 0 and that id is passed on unchanged.
          LoadProperty(_SortCodeProperty, SortCodeDetailInfo.GetObject(_SortCodeId))
        End If

        Return GetProperty(_SortCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of SortCodeDetailInfo) =
                             RegisterProperty(Of SortCodeDetailInfo)(Function(c) c.SortCode)

    ''' <summary>
    ''' Gets whether the supplier is active.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean
      Get
        Return Me.GetProperty(_ActiveProperty)
      End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.Active)

    ''' <summary>
    ''' Holds the GroupId column value for the lazy Group lookup. MinimumOrder and
    ''' MinimumFreeFreightOrder also depend on it indirectly, because they read Group.Currency.
    ''' </summary>
    Private _GroupId As Integer

    ''' <summary>
    ''' Gets the group detail that is associated with the supplier detail.
    ''' </summary>
    Public ReadOnly Property [Group]() As SupplierGroupDetailInfo
      Get
        ' Uses the same load-once pattern as SortCode. Reading MinimumOrder or
        ' MinimumFreeFreightOrder also reaches this branch when Group has not been loaded yet.
        If FieldManager.FieldExists(_GroupProperty) = False Then
          LoadProperty(_GroupProperty, SupplierGroupDetailInfo.GetObject(_GroupId))
        End If

        Return Me.GetProperty(_GroupProperty)
      End Get
    End Property
    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of SupplierGroupDetailInfo) =
                             RegisterProperty(Of SupplierGroupDetailInfo)(Function(c) c.Group)

    ''' <summary>
    ''' Get whether a reference is required on transactions for the supplier.
    ''' </summary>
    Public ReadOnly Property ReferenceRequired As Boolean
      Get
        ' Loaded from the ReferenceNumberRequired column, whose name differs from the property
        ' name.
        Return GetProperty(_ReferenceRequiredProperty)
      End Get
    End Property
    Private Shared ReadOnly _ReferenceRequiredProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.ReferenceRequired)

    ''' <summary>
    ''' Gets the credit limit value for the supplier.
    ''' </summary>
    Public ReadOnly Property CreditLimit() As Decimal
      Get
        ' The fetch reads this with GetInteger and converts it with CDec, so it is always a whole
        ' number; for example, 2500 becomes 2500D.
        Return Me.GetProperty(_CreditLimitProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreditLimitProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)

    ''' <summary>
    ''' Gets the tax number value for the supplier.
    ''' </summary>
    Public ReadOnly Property TaxNumber() As String
      Get
        Return GetProperty(_TaxNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) =
                              RegisterProperty(Of String)(Function(c) c.TaxNumber)

    ''' <summary>
    ''' Gets the tax status for the supplier.
    ''' </summary>
    Public ReadOnly Property TaxStatus() As Enumerations.SupplierTaxStatus
      Get
        Return GetProperty(_TaxStatusProperty)
      End Get
    End Property
    ''' <summary>
    ''' The third argument is the default returned before LoadProperty runs, so TaxStatus reads
    ''' Taxable when no row was fetched. A fetched row always replaces it with the TaxStatusId
    ''' value.
    ''' </summary>
    Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of Enumerations.SupplierTaxStatus) =
                             RegisterProperty(Of Enumerations.SupplierTaxStatus)(Function(c) c.TaxStatus,
                                                                                 "TaxStatus",
                                                                                 Enumerations.SupplierTaxStatus.Taxable)

    ''' <summary>
    ''' Holds the TaxCodeId column value, used only by the lazy TaxCode lookup below.
    ''' </summary>
    Private _TaxCodeId As Integer

    ''' <summary>
    ''' Gets the tax code detail that is associated with the supplier detail.
    ''' </summary>
    Public ReadOnly Property TaxCode As TaxCodeDetailInfo
      Get
        ' Uses the same load-once pattern as SortCode: the first read fetches by _TaxCodeId and
        ' later reads return the cached detail.
        If FieldManager.FieldExists(_TaxCodeProperty) = False Then
          LoadProperty(_TaxCodeProperty, TaxCodeDetailInfo.GetObject(_TaxCodeId))
        End If

        Return GetProperty(_TaxCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of TaxCodeDetailInfo) =
                             RegisterProperty(Of TaxCodeDetailInfo)(Function(c) c.TaxCode)


    ''' <summary>
    ''' Gets the remarks value for the supplier.
    ''' </summary>
    Public ReadOnly Property Remarks() As String
      Get
        Return Me.GetProperty(_RemarksProperty)
      End Get
    End Property
    Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Remarks)

    ''' <summary>
    ''' Gets the physical address that is associated with the supplier detail.
    ''' </summary>
    Public ReadOnly Property PhysicalAddress As AddressDetailInfo
      Get
        ' This branch runs only when the field is absent. DataPortal_Fetch already loads both
        ' addresses, so it is skipped for a fetched object. The lookup is keyed by the supplier Id
        ' plus an address type, not by a stored address id.
        If Not FieldManager.FieldExists(_PhysicalAddressProperty) Then
          LoadProperty(_PhysicalAddressProperty, AddressDetailInfo.GetObject(Id, Enumerations.AddressType.Physical))
        End If

        Return Me.GetProperty(_PhysicalAddressProperty)
      End Get
    End Property
    Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of AddressDetailInfo) =
                             RegisterProperty(Of AddressDetailInfo)(Function(c) c.PhysicalAddress)

    ''' <summary>
    ''' Gets the postal address that is associated with the supplier detail.
    ''' </summary>
    Public ReadOnly Property PostalAddress As AddressDetailInfo
      Get
        ' Mirrors PhysicalAddress, using the Postal address type with the same supplier Id.
        If Not FieldManager.FieldExists(_PostalAddressProperty) Then
          LoadProperty(_PostalAddressProperty, AddressDetailInfo.GetObject(Id, Enumerations.AddressType.Postal))
        End If

        Return Me.GetProperty(_PostalAddressProperty)
      End Get
    End Property
    Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of AddressDetailInfo) =
                             RegisterProperty(Of AddressDetailInfo)(Function(c) c.PostalAddress)

    ''' <summary>
    ''' Gets the web site value for the supplier.
    ''' </summary>
    Public ReadOnly Property WebSite() As String
      Get
        Return Me.GetProperty(_WebSiteProperty)
      End Get
    End Property
    Private Shared ReadOnly _WebSiteProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.WebSite)

    ''' <summary>
    ''' Gets the telephone1 value for the supplier.
    ''' </summary>
    Public ReadOnly Property Telephone1() As String
      Get
        Return Me.GetProperty(_Telephone1Property)
      End Get
    End Property
    Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Telephone1)

    ''' <summary>
    ''' Gets the telephone2 value for the supplier.
    ''' </summary>
    Public ReadOnly Property Telephone2() As String
      Get
        Return Me.GetProperty(_Telephone2Property)
      End Get
    End Property
    Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Telephone2)

    ''' <summary>
    ''' Gets the fax value for the supplier.
    ''' </summary>
    Public ReadOnly Property Fax() As String
      Get
        Return Me.GetProperty(_FaxProperty)
      End Get
    End Property
    Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Fax)

    ''' <summary>
    ''' Gets the email value for the supplier.
    ''' </summary>
    Public ReadOnly Property Email() As String
      Get
        Return Me.GetProperty(_EmailProperty)
      End Get
    End Property
    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.Email)

    ''' <summary>
    ''' Holds the TradingTermId column value (singular in the column name), used by the lazy
    ''' TradingTerms lookup.
    ''' </summary>
    Private _TradingTermsId As Integer

    ''' <summary>
    ''' Gets the trading term that is associated with the supplier detail.
    ''' </summary>
    Public ReadOnly Property TradingTerms As TradingTermDetailInfo
      Get
        ' Uses the same load-once pattern: TradingTermDetailInfo.GetObject runs on the first read
        ' only, with the id the fetch stored.
        If Not FieldManager.FieldExists(_TradingTermsProperty) Then
          LoadProperty(_TradingTermsProperty, TradingTermDetailInfo.GetObject(_TradingTermsId))
        End If

        Return GetProperty(_TradingTermsProperty)
      End Get
    End Property
    Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of TradingTermDetailInfo) =
                             RegisterProperty(Of TradingTermDetailInfo)(Function(c) c.TradingTerms)


    ''' <summary>
    ''' Gets the accounting method value for the supplier.
    ''' </summary>
    Public ReadOnly Property AccountingMethod() As Enumerations.AccountingMethod
      Get
        ' The fetch maps this from the AccountingMethodId column with GetEnum.
        Return Me.GetProperty(_AccountingMethodProperty)
      End Get
    End Property
    Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of Enumerations.AccountingMethod) =
                             RegisterProperty(Of Enumerations.AccountingMethod)(Function(c) c.AccountingMethod)

    ''' <summary>
    ''' Gets the prompt payment discount for the supplier.
    ''' </summary>
    Public ReadOnly Property PromptPaymentDiscount() As Decimal
      Get
        ' Loaded from the PromptPaymentDiscount column as stored; no logic here links it to
        ' PromptPaymentText.
        Return Me.GetProperty(_PromptPaymentDiscountProperty)
      End Get
    End Property
    Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)

    ''' <summary>
    ''' Gets the prompt payment text value for the supplier.
    ''' </summary>
    Public ReadOnly Property PromptPaymentText() As String
      Get
        Return Me.GetProperty(_PromptPaymentTextProperty)
      End Get
    End Property
    Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.PromptPaymentText)

    ''' <summary>
    ''' Gets a value that determines whether the voluntary amount withheld range is used
    ''' on this supplier.
    ''' </summary>
    Public ReadOnly Property VoluntaryAmountWithheldUsed() As Boolean
      Get
        ' Loaded from the VoluntaryUsed column. The voluntary rate and thresholds below are loaded
        ' whatever this flag says, and this class does not apply any of them.
        Return Me.GetProperty(_VoluntaryAmountWithheldUsedProperty)
      End Get
    End Property
    Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)

    ''' <summary>
    ''' Gets the voluntary amount withheld rate for this supplier
    ''' </summary>
    Public ReadOnly Property VoluntaryAmountWithheldRate As Decimal
      Get
        Return GetProperty(_VoluntaryAmountWithheldRateProperty)
      End Get
    End Property
    Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)

    ''' <summary>
    ''' Gets the voluntary amount withheld minimum threshold for this supplier.
    ''' </summary>
    Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold As Decimal
      Get
        Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
      End Get
    End Property
    Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)

    ''' <summary>
    ''' Gets the voluntary amount withheld maximum threshold for this supplier.
    ''' </summary>
    Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold As Decimal
      Get
        Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
      End Get
    End Property
    Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)

    ''' <summary>
    ''' Gets the withholding amount withheld method for this supplier.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMethod As Enumerations.WithholdingAmountWithheldMethod
      Get
        ' Comes from the WithholdingMethodId column. The withholding rate and both thresholds are
        ' passed through exactly as stored, with no comparison between minimum and maximum.
        Return GetProperty(_WithholdingAmountWithheldMethodProperty)
      End Get
    End Property
    Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of Enumerations.WithholdingAmountWithheldMethod) =
                             RegisterProperty(Of Enumerations.WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)

    ''' <summary>
    ''' Gets the withholding amount withheld rate for this supplier.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldRate As Decimal
      Get
        Return GetProperty(_WithholdingAmountWithheldRateProperty)
      End Get
    End Property
    Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)

    ''' <summary>
    ''' Gets the withholding amount withheld minimum threshold for this supplier.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold As Decimal
      Get
        Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
      End Get
    End Property
    Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)

    ''' <summary>
    ''' Gets the withholding amount withheld maximum threshold for this supplier.
    ''' </summary>
    Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold As Decimal
      Get
        Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
      End Get
    End Property
    Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)

    ''' <summary>
    ''' Gets the analysis code for this supplier.
    ''' </summary>
    Public ReadOnly Property AnalysisCode As Integer
      Get
        ' Holds the AnalysisCodeId column as a plain integer id; no related object is loaded for
        ' it.
        Return GetProperty(_AnalysisCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) =
                             RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)

    ''' <summary>
    ''' Gets the purchase location for this supplier.
    ''' </summary>
    Public ReadOnly Property PurchaseLocation As Integer
      Get
        ' Holds the PurchaseLocationId column as a plain integer id, with no lazy lookup behind
        ' it.
        Return GetProperty(_PurchaseLocationProperty)
      End Get
    End Property
    Private Shared ReadOnly _PurchaseLocationProperty As PropertyInfo(Of Integer) =
                             RegisterProperty(Of Integer)(Function(c) c.PurchaseLocation)

#Region " IsValid "

    ''' <summary>
    ''' Starts False and becomes True only in DataPortal_Fetch when the reader returns a row. That
    ''' lets callers tell a real supplier from the empty object returned for an unknown id or code.
    ''' </summary>
    Private _isValid As Boolean = False

    ''' <summary>
    ''' Gets a value indicating whether this object is in a valid state.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return _isValid
      End Get
    End Property

#End Region

    ''' <summary>
    ''' True when the Notes column was not DBNull at fetch time. The notes text itself is not kept
    ''' on this object.
    ''' </summary>
    Public ReadOnly Property NotesPresent As Boolean
      Get
        Return GetProperty(_NotesPresentProperty)
      End Get
    End Property
    Private Shared ReadOnly _NotesPresentProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.NotesPresent)

    ''' <summary>
    ''' True when the fetched ReminderCount was non-zero; for example, 3 gives True and 0 gives
    ''' False. The count itself is not exposed.
    ''' </summary>
    Public ReadOnly Property RemindersPresent As Boolean
      Get
        Return GetProperty(_RemindersPresentProperty)
      End Get
    End Property
    Private Shared ReadOnly _RemindersPresentProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.RemindersPresent)

    ''' <summary>
    ''' Bank Account Account Number associated with this supplier
    ''' </summary>
    Public ReadOnly Property BankAccountAccountNumber() As String
      Get
        ' This and the other three bank account values are copied unchanged from like-named
        ' columns in the fetch.
        Return Me.GetProperty(_BankAccountAccountNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)

    ''' <summary>
    ''' Bank Account Account Name associated with this supplier
    ''' </summary>
    Public ReadOnly Property BankAccountAccountName() As String
      Get
        Return Me.GetProperty(_BankAccountAccountNameProperty)
      End Get
    End Property
    Private Shared ReadOnly _BankAccountAccountNameProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.BankAccountAccountName)

    ''' <summary>
    ''' Bank Account Branch Number associated with this supplier
    ''' </summary>
    Public ReadOnly Property BankAccountBankBranchNumber() As String
      Get
        Return Me.GetProperty(_BankAccountBankBranchNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)

    ''' <summary>
    ''' Bank Account Payee Reference associated with this supplier
    ''' </summary>
    Public ReadOnly Property BankAccountPayeeReference() As String
      Get
        Return Me.GetProperty(_BankAccountPayeeReferenceProperty)
      End Get
    End Property
    Private Shared ReadOnly _BankAccountPayeeReferenceProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.BankAccountPayeeReference)

    ''' <summary>
    ''' Delivery Instructions associated with this supplier
    ''' </summary>
    Public ReadOnly Property DeliveryInstructions() As String
      Get
        Return Me.GetProperty(_DeliveryInstructionsProperty)
      End Get
    End Property
    Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) =
                             RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)

    ''' <summary>
    ''' Block Invoice Payments associated with this supplier
    ''' </summary>
    Public ReadOnly Property BlockInvoicePayments() As Boolean
      Get
        Return Me.GetProperty(_BlockInvoicePaymentsProperty)
      End Get
    End Property
    Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) =
                             RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayments)

    ''' <summary>
    ''' Holds the HeadOfficeId column. BranchAccounts works the other way round and lists the
    ''' suppliers whose HeadOfficeId equals this supplier's Id.
    ''' </summary>
    Public ReadOnly Property HeadOffice As Integer
      Get
        Return GetProperty(_HeadOfficeProperty)
      End Get
    End Property
    Private Shared ReadOnly _HeadOfficeProperty As PropertyInfo(Of Integer) =
                             RegisterProperty(Of Integer)(Function(c) c.HeadOffice)

    Public ReadOnly Property BranchAccounts As List(Of Integer)
      Get
        ' The list is built once per instance and cached. Later reads return the same List
        ' instance, so any change a caller makes to it is seen by every later read of this
        ' property.
        If FieldManager.FieldExists(_BranchAccountsProperty) = False Then
          ' The variable holds the query result, not SQL text. FOR XML PATH('') joins ',' plus
          ' SupplierId for each supplier whose HeadOfficeId is this Id, and STUFF removes the
          ' leading comma, so branches 12 and 15 give ',12,15' and then '12,15'. With no matching
          ' rows the subquery yields NULL.
          Dim SQL = ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT ',' + CAST({0} AS VARCHAR(10)) FROM {1} WHERE {2} = @HeadOfficeId FOR XML PATH('')), 1, 1, '' )", "SupplierId", "[cr].[Supplier]", "HeadOfficeId"),
                                                             "@HeadOfficeId", Id)

          ' A null or empty result becomes an empty list. Otherwise each comma-separated part is
          ' parsed with Integer.Parse, so '12,15' gives a list holding 12 and 15.
          LoadProperty(_BranchAccountsProperty, If(Not String.IsNullOrEmpty(SQL), _
                                                  SQL.Split(","c).Select(Function(i) Integer.Parse(i)).ToList(),
                                                  New List(Of Integer)))
        End If

        Return GetProperty(_BranchAccountsProperty)
      End Get
    End Property
    Private Shared ReadOnly _BranchAccountsProperty As PropertyInfo(Of List(Of Integer)) =
                             RegisterProperty(Of List(Of Integer))(Function(c) c.BranchAccounts)

    Public ReadOnly Property MinimumOrder As Decimal
      Get
        ' Rounds on every read to the group currency's decimal places, using AwayFromZero. For
        ' example, 12.345 with 2 decimals gives 12.35, not the 12.34 that banker's rounding would
        ' give; the stored value stays unrounded. Decimal.Round throws unless Decimals is between
        ' 0 and 28, and reading this loads Group if it is not yet loaded.
        Return Decimal.Round(GetProperty(_MinimumOrderProperty), Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property
    Private Shared ReadOnly _MinimumOrderProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.MinimumOrder)

    Public ReadOnly Property MinimumFreeFreightOrder As Decimal
      Get
        ' Uses the same rounding as MinimumOrder; for example, 99.995 with 2 decimals becomes
        ' 100.00.
        Return Decimal.Round(GetProperty(_MinimumFreeFreightOrderProperty), Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property
    Private Shared ReadOnly _MinimumFreeFreightOrderProperty As PropertyInfo(Of Decimal) =
                             RegisterProperty(Of Decimal)(Function(c) c.MinimumFreeFreightOrder)

    ''' <summary>
    ''' Delivery Methods associated with this supplier
    ''' </summary>
    Public ReadOnly Property DeliveryMethods() As SupplierDeliveryMethodInfoList
      Get
        ' Loaded once from SupplierDeliveryMethodInfoList.GetList and then cached, unlike
        ' GetSupplierDeliveryMethods below, which fetches again on every call.
        If FieldManager.FieldExists(_DeliveryMethodProperty) = False Then
          LoadProperty(_DeliveryMethodProperty, SupplierDeliveryMethodInfoList.GetList(Me.Id))
        End If

        Return GetProperty(_DeliveryMethodProperty)
      End Get
    End Property
    Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of SupplierDeliveryMethodInfoList) =
                              RegisterProperty(Of SupplierDeliveryMethodInfoList)(Function(c) c.DeliveryMethods)


    ''' <summary>
    ''' Delivery Methods associated with this supplier
    ''' </summary>
    Public Function GetSupplierDeliveryMethods() As SupplierDeliveryMethodInfoList

      ' Skips the cached DeliveryMethods field, so each call returns a newly fetched list and
      ' leaves the cached one as it was.
      Return SupplierDeliveryMethodInfoList.GetList(Me.Id)

    End Function
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that instances come only from the data portal, through GetObject.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    Public Shared Function GetObject(ByVal Id As Integer) As SupplierDetailInfo

      ' Wraps the id in a SingleCriteria so the data portal sends the call to DataPortal_Fetch,
      ' which receives the same id as criteria.Value.
      Return DataPortal.Fetch(Of SupplierDetailInfo)(New SingleCriteria(Of SupplierDetailInfo, Integer)(Id))

    End Function

    Public Shared Function GetObject(ByVal code As String) As SupplierDetailInfo
      ' Looks up SupplierId by Code with a parameterised query, then hands the id to the Integer
      ' overload. An unmatched code returns Nothing, which GetValueOrDefault turns into 0, so the
      ' result is whatever fetching id 0 produces; check IsValid to see whether a supplier was
      ' found.
      Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @code", "SupplierId", "[cr].[Supplier]", "Code"), "@code", code).GetValueOrDefault(0))
    End Function

    ''' <summary>
    ''' Loads the detail from the database.
    ''' </summary>
    ''' <param name="criteria">The criteria object to use when loading the object.</param>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierDetailInfo, Integer))

      ' The Using blocks dispose the connection manager and the command only after the address
      ' lookups at the end have also run.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Only fixed table and column names are formatted into the text. The id goes in through
          ' the @SupplierId parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierId", "[cr].[SupplierExpanded]", "SupplierId")
          cmd.Parameters.AddWithValue("@SupplierId", criteria.Value)
          ' Wraps the raw reader so columns can be read by name with typed getters such as
          ' GetInteger and GetEnum. It is disposed before the address lookups below.
          Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader)
            With reader
              ' Only the first returned row is read. If there is none, every managed property
              ' keeps its registered default and the four id fields stay 0.
              If .Read Then
                _isValid = True

                ' The related ids go into plain fields rather than loading the related objects
                ' now, so each lookup happens only if SortCode, Group, TradingTerms or TaxCode is
                ' actually read.
                _SortCodeId = .GetInteger("SortCodeId")
                _GroupId = .GetInteger("GroupId")

                _TradingTermsId = .GetInteger("TradingTermId")
                _TaxCodeId = .GetInteger("TaxCodeId")

                ' LoadProperty stores each value straight into the field manager, which is how
                ' properties with no setter get filled.
                LoadProperty(_IdProperty, reader.GetInteger("SupplierId"))
                LoadProperty(_CodeProperty, reader.GetString("Code"))
                LoadProperty(_NameProperty, reader.GetString("Name"))
                LoadProperty(_TradingNameProperty, .GetString("TradingName"))

                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                LoadProperty(_CreditLimitProperty, CDec(.GetInteger("CreditLimit")))

                ' GetEnum converts the stored id column to the enum type. TaxStatusId and
                ' AccountingMethodId below are handled the same way.
                LoadProperty(_WithholdingAmountWithheldMethodProperty, .GetEnum(Of Enumerations.WithholdingAmountWithheldMethod)("WithholdingMethodId"))
                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                LoadProperty(_TaxStatusProperty, .GetEnum(Of Enumerations.SupplierTaxStatus)("TaxStatusId"))

                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                LoadProperty(_WebSiteProperty, .GetString("Website"))
                LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                LoadProperty(_FaxProperty, .GetString("Fax"))
                LoadProperty(_EmailProperty, .GetString("Email"))

                LoadProperty(_AccountingMethodProperty, .GetEnum(Of Enumerations.AccountingMethod)("AccountingMethodId"))
                LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_PurchaseLocationProperty, .GetInteger("PurchaseLocationId"))

                ' Records only whether Notes is DBNull; the text itself is not loaded.
                LoadProperty(_NotesPresentProperty, Not .IsDBNull("Notes"))
                ' Any non-zero ReminderCount, positive or negative, makes RemindersPresent True.
                LoadProperty(_RemindersPresentProperty, .GetInteger("ReminderCount") <> 0)

                LoadProperty(_BankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                LoadProperty(_BankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                LoadProperty(_ReferenceRequiredProperty, .GetBoolean("ReferenceNumberRequired"))

                LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))

                ' HeadOfficeId is stored as it is. BranchAccounts runs its own query keyed by this
                ' supplier's Id instead of using this value.
                LoadProperty(_HeadOfficeProperty, .GetInteger("HeadOfficeId"))
                ' Both order minimums are stored unrounded; their getters round them to the group
                ' currency when read.
                LoadProperty(_MinimumOrderProperty, .GetDecimal("MinimumOrder"))
                LoadProperty(_MinimumFreeFreightOrderProperty, .GetDecimal("MinimumFreeFreightOrder"))

              End If
            End With
          End Using

          ' Runs after the reader is disposed, whether or not a row was found, using Id as loaded
          ' above. Loading both addresses here sets their fields, so the lazy branches in
          ' PhysicalAddress and PostalAddress are skipped for fetched objects.
          LoadProperty(_PhysicalAddressProperty, AddressDetailInfo.GetObject(Id, Enumerations.AddressType.Physical))
          LoadProperty(_PostalAddressProperty, AddressDetailInfo.GetObject(Id, Enumerations.AddressType.Postal))
        End Using
      End Using

    End Sub

#End Region

  End Class
End Namespace
