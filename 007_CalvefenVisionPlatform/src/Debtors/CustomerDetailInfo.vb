Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors
    ''' <summary>
    ''' Read-only CSLA object for one customer account. Scalar fields come from one row of the
    ''' expanded view. Related objects and lists, except the two addresses, are loaded on first
    ''' property read and then cached for the life of the instance.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CustomerDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of CustomerDetailInfo)

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _idProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' GetProperty returns the value CSLA holds for this field. The same value is the
                ' key the lazy getters below pass to their lookups, so on an instance whose fetch
                ' read no row they all query with 0.
                Return GetProperty(_idProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Code column of the expanded view. The string overload of GetObject
        ''' matches this same value against the Code column of the customer table to find the
        ''' CustomerId it then fetches.
        ''' </summary>
        Private Shared ReadOnly _codeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_codeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name and TradingName are separate columns and both are loaded as read; this class does
        ''' not fall back from one to the other when either is empty.
        ''' </summary>
        Private Shared ReadOnly _nameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_nameProperty)
            End Get
        End Property

        Private Shared ReadOnly _tradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingName)
        Public ReadOnly Property TradingName() As String
            Get
                Return GetProperty(_tradingNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set in DataPortal_Fetch. It stays 0 when no row was read, and 0 is then what gets passed
        ''' to SortCodeDetailInfo.GetObject.
        ''' </summary>
        Private _SortCodeId As Integer
        ''' <summary>
        ''' DataPortal_Fetch never loads this field. It is first filled by the getter below, from
        ''' the id copied out of the row, so it stays absent until something reads SortCode.
        ''' </summary>
        Private Shared ReadOnly _sortCodeProperty As PropertyInfo(Of SortCodeDetailInfo) = RegisterProperty(Of SortCodeDetailInfo)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode() As SortCodeDetailInfo
            Get
                ' Lazy-load pattern used by the getters below. FieldExists stays False until
                ' LoadProperty runs, so the related object is fetched at most once per instance.
                ' Later reads return that same copy even if the database has changed.
                If Not FieldManager.FieldExists(_sortCodeProperty) Then
                    LoadProperty(_sortCodeProperty, SortCodeDetailInfo.GetObject(_SortCodeId))
                End If
                ' After the first read this returns the cached object, whatever
                ' SortCodeDetailInfo.GetObject returned for that id.
                Return GetProperty(_sortCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _activeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_activeProperty)
            End Get
        End Property

        Private Shared ReadOnly _isProspectiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProspective)
        Public ReadOnly Property IsProspective() As Boolean
            Get
                Return GetProperty(_isProspectiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Plain field rather than a managed property, copied from the GroupId column during the
        ''' fetch. It is 0 when no row was read, and 0 is then the id handed to
        ''' CustomerGroupDetailInfo.GetObject.
        ''' </summary>
        Private _GroupId As Integer
        Private Shared ReadOnly _groupProperty As PropertyInfo(Of CustomerGroupDetailInfo) = RegisterProperty(Of CustomerGroupDetailInfo)(Function(c) c.Group)
        Public ReadOnly Property Group() As CustomerGroupDetailInfo
            Get
                If Not FieldManager.FieldExists(_groupProperty) Then
                    ' Same fetch-once pattern as SortCode: the group is looked up by the stored id
                    ' only on the first read of Group.
                    LoadProperty(_groupProperty, CustomerGroupDetailInfo.GetObject(_GroupId))
                End If
                Return GetProperty(_groupProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded directly from the CreditLimit column. Nothing in this class compares it with the
        ''' balance properties, so any credit check has to combine the two itself.
        ''' </summary>
        Private Shared ReadOnly _creditLimitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CreditLimit)
        Public ReadOnly Property CreditLimit() As Decimal
            Get
                Return GetProperty(_creditLimitProperty)
            End Get
        End Property

        ''' <summary>
        ''' One aging record backs every balance property. All balances read from one instance
        ''' therefore come from the same load, and the first balance read triggers it.
        ''' </summary>
        Private Shared ReadOnly _TransactionAgingDetailProperty As PropertyInfo(Of TransactionAgingDetailInfo) = RegisterProperty(Of TransactionAgingDetailInfo)(Function(c) c.TransactionAgingDetail)
        ''' <summary>
        ''' Being private, the aging record is reached only through the balance properties. It is
        ''' keyed by the customer Id rather than by an id copied from the row, so it needs no field
        ''' of its own.
        ''' </summary>
        Private ReadOnly Property TransactionAgingDetail As TransactionAgingDetailInfo
            Get
                If Not FieldManager.FieldExists(_TransactionAgingDetailProperty) Then
                    ' Uses Id, which is 0 when the fetch read no row. The aging lookup then runs
                    ' for id 0 rather than being skipped.
                    LoadProperty(_TransactionAgingDetailProperty, TransactionAgingDetailInfo.GetObject(Id))
                End If
                ' ReadProperty skips the CSLA read-authorization check that GetProperty makes. The
                ' public balance properties are the only way this private value is exposed.
                Return ReadProperty(_TransactionAgingDetailProperty)
            End Get
        End Property

        Public ReadOnly Property CurrentBalance As Decimal
            Get
                ' Plain pass-through of the Current bucket. Reading any balance property first
                ' loads the shared aging record, so the first balance read costs a database call
                ' and later reads do not.
                Return TransactionAgingDetail.Current
            End Get
        End Property


        Public ReadOnly Property Age1Balance As Decimal
            Get
                ' Age1 through Age4 are returned exactly as the aging record holds them; this
                ' class does no further aging or rounding.
                Return TransactionAgingDetail.Age1
            End Get
        End Property

        Public ReadOnly Property Age2Balance As Decimal
            Get
                Return TransactionAgingDetail.Age2
            End Get
        End Property


        Public ReadOnly Property Age3Balance As Decimal
            Get
                Return TransactionAgingDetail.Age3
            End Get
        End Property


        Public ReadOnly Property Age4Balance As Decimal
            Get
                Return TransactionAgingDetail.Age4
            End Get
        End Property

        ''' <summary>
        ''' Future is neither in NonCurrentBalance nor added into OutstandingBalance here. Any
        ''' relation between the buckets and Total comes from TransactionAgingDetailInfo, not from
        ''' this class.
        ''' </summary>
        Public ReadOnly Property FutureBalance As Decimal
            Get
                Return TransactionAgingDetail.Future
            End Get
        End Property

        ''' <summary>
        ''' Taken directly from Total and not computed from the buckets in this class.
        ''' </summary>
        Public ReadOnly Property OutstandingBalance As Decimal
            Get
                ' Because Total is read rather than summed here, code that needs the buckets to
                ' agree with the outstanding figure should not assume this class checks it.
                Return TransactionAgingDetail.Total
            End Get
        End Property

        ''' <summary>
        ''' Sum of the four aged buckets only; Current and Future are left out. For example, Age1
        ''' 100, Age2 50, Age3 0 and Age4 25 give 175.
        ''' </summary>
        Public ReadOnly Property NonCurrentBalance As Decimal
            Get
                ' Each operand goes through its own getter, and every getter reads
                ' TransactionAgingDetail, but only the first of those reads can load the record.
                ' The other three reuse the cached instance, so the sum comes from one snapshot.
                Return Age1Balance + Age2Balance + Age3Balance + Age4Balance
            End Get
        End Property

        ''' <summary>
        ''' Declared as Decimal, but the fetch fills it from an integer column. A stored rate of 12
        ''' reads back as 12D and never as 12.5D.
        ''' </summary>
        Private Shared ReadOnly _interestRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InterestRate)
        Public ReadOnly Property InterestRate() As Decimal
            Get
                Return GetProperty(_interestRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _taxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxNumber)
        Public ReadOnly Property TaxNumber() As String
            Get
                Return GetProperty(_taxNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _remarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_remarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Although this getter has the lazy-load branch, DataPortal_Fetch already loads the
        ''' physical address after reading the row, so on a fetched instance FieldExists is already
        ''' True and the branch does not run.
        ''' </summary>
        Private Shared ReadOnly _physicalAddressProperty As PropertyInfo(Of AddressDetailInfo) = RegisterProperty(Of AddressDetailInfo)(Function(c) c.PhysicalAddress)
        Public ReadOnly Property PhysicalAddress As AddressDetailInfo
            Get
                If Not FieldManager.FieldExists(_physicalAddressProperty) Then
                    ' The lookup keys on the customer Id together with AddressType.Physical. The
                    ' postal getter uses the same Id with AddressType.Postal, so the two addresses
                    ' are separate records of one customer.
                    LoadProperty(_physicalAddressProperty, AddressDetailInfo.GetObject(Me.Id, AddressType.Physical))
                End If
                Return GetProperty(_physicalAddressProperty)
            End Get
        End Property

        Private Shared ReadOnly _postalAddressProperty As PropertyInfo(Of AddressDetailInfo) = RegisterProperty(Of AddressDetailInfo)(Function(c) c.PostalAddress)
        Public ReadOnly Property PostalAddress As AddressDetailInfo
            Get
                If Not FieldManager.FieldExists(_postalAddressProperty) Then
                    ' As with the physical address, DataPortal_Fetch has already loaded this
                    ' value, so the branch only runs when that load left no field behind.
                    LoadProperty(_postalAddressProperty, AddressDetailInfo.GetObject(Me.Id, AddressType.Postal))
                End If
                Return GetProperty(_postalAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the two addresses, delivery addresses are a list and are not loaded by
        ''' DataPortal_Fetch. They are fetched on the first read of DeliveryAddress.
        ''' </summary>
        Private Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of DeliveryAddressDetailInfoList) = RegisterProperty(Of DeliveryAddressDetailInfoList)(Function(c) c.DeliveryAddress)
        Public ReadOnly Property DeliveryAddress As DeliveryAddressDetailInfoList
            Get
                If Not FieldManager.FieldExists(_DeliveryAddressProperty) Then
                    ' GetList keys only on the customer Id; the list is cached with the rest of
                    ' the object and not refreshed.
                    LoadProperty(_DeliveryAddressProperty, DeliveryAddressDetailInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_DeliveryAddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Free text loaded from the DeliveryInstructions column. It is separate from the
        ''' DeliveryAddress list and is not tied to any one address in it.
        ''' </summary>
        Private Shared ReadOnly _deliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryInstructions)
        Public ReadOnly Property DeliveryInstructions() As String
            Get
                Return GetProperty(_deliveryInstructionsProperty)
            End Get
        End Property

        Private Shared ReadOnly _webSiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WebSite)
        Public ReadOnly Property WebSite() As String
            Get
                Return GetProperty(_webSiteProperty)
            End Get
        End Property

        ''' <summary>
        ''' The contact text fields (Telephone1, Telephone2, Fax, Email, WebSite) are returned as
        ''' the reader gave them, with no format checking in this class.
        ''' </summary>
        Private Shared ReadOnly _telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)
        Public ReadOnly Property Telephone1() As String
            Get
                Return GetProperty(_telephone1Property)
            End Get
        End Property

        Private Shared ReadOnly _telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)
        Public ReadOnly Property Telephone2() As String
            Get
                Return GetProperty(_telephone2Property)
            End Get
        End Property

        Private Shared ReadOnly _faxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)
        Public ReadOnly Property Fax() As String
            Get
                Return GetProperty(_faxProperty)
            End Get
        End Property

        Private Shared ReadOnly _emailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_emailProperty)
            End Get
        End Property

        ''' <summary>
        ''' The Taxable default only shows when no row was read, because a fetched row always
        ''' overwrites it.
        ''' </summary>
        Private Shared ReadOnly _taxStatusProperty As PropertyInfo(Of CustomerTaxStatus) = RegisterProperty(Of CustomerTaxStatus)(Function(c) c.TaxStatus, NameOf(TaxStatus), defaultValue:=CustomerTaxStatus.Taxable)
        ''' <summary>
        ''' Filled by GetEnum from the TaxStatusId column, so a stored id is turned straight into a
        ''' CustomerTaxStatus member.
        ''' </summary>
        Public ReadOnly Property TaxStatus() As CustomerTaxStatus
            Get
                Return GetProperty(_taxStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' Copied from the TaxCodeId column. Like the other id fields, it is only used when TaxCode
        ''' is first read.
        ''' </summary>
        Private _TaxCodeId As Integer
        Private Shared ReadOnly _taxCodeProperty As PropertyInfo(Of TaxCodeDetailInfo) = RegisterProperty(Of TaxCodeDetailInfo)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As TaxCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_taxCodeProperty) Then
                    ' TaxCode is resolved separately from TaxStatus. This class does not check
                    ' that the two agree.
                    LoadProperty(_taxCodeProperty, TaxCodeDetailInfo.GetObject(_TaxCodeId))
                End If
                Return GetProperty(_taxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the PriceScaleId value as an integer, not a loaded price scale object.
        ''' </summary>
        Private Shared ReadOnly _priceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScale)
        Public Readonly Property PriceScale As Integer
            Get
                Return GetProperty(_priceScaleProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the TradingTermId column, whose name is singular although the property is
        ''' TradingTerms.
        ''' </summary>
        Private _TradingTermsId As Integer
        Private Shared ReadOnly _tradingTermsProperty As PropertyInfo(Of TradingTermDetailInfo) = RegisterProperty(Of TradingTermDetailInfo)(Function(c) c.TradingTerms)
        Public ReadOnly Property TradingTerms() As TradingTermDetailInfo
            Get
                If Not FieldManager.FieldExists(_tradingTermsProperty) Then
                    ' Same fetch-once pattern. A trading-terms change made after the first read is
                    ' not seen by this instance.
                    LoadProperty(_tradingTermsProperty, TradingTermDetailInfo.GetObject(_TradingTermsId))
                End If
                Return GetProperty(_tradingTermsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Converted by GetEnum from the AccountingMethodId column, like TaxStatus and the
        ''' withholding method.
        ''' </summary>
        Private Shared ReadOnly _accountingMethodProperty As PropertyInfo(Of AccountingMethod) = RegisterProperty(Of AccountingMethod)(Function(c) c.AccountingMethod)
        Public ReadOnly Property AccountingMethod() As AccountingMethod
            Get
                Return GetProperty(_accountingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' PromptPaymentDiscount and PromptPaymentText are loaded side by side from their columns.
        ''' Nothing here applies the discount to a balance.
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PromptPaymentDiscount)
        Public Readonly Property PromptPaymentDiscount As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
        End Property

        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PromptPaymentText)
        Public Readonly Property PromptPaymentText As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
        End Property

        ''' <summary>
        ''' Plain field, left False for a missing customer. GetObject returns an object with default
        ''' values in that case instead of failing, so callers must check this flag.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                ' Reads the plain field directly, not through GetProperty, so no CSLA
                ' authorization rule applies to IsValid.
                Return Me._isValid
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the ReferenceNumberRequired column; the property name drops "Number".
        ''' </summary>
        Private Shared ReadOnly _referenceRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReferenceRequired)
        Public ReadOnly Property ReferenceRequired As Boolean
            Get
                Return GetProperty(_referenceRequiredProperty)
            End Get
        End Property


        ''' <summary>
        ''' The four Voluntary properties come from the VoluntaryUsed, VoluntaryRate,
        ''' VoluntaryMinimumThreshold and VoluntaryMaximumThreshold columns. This class neither
        ''' applies the rate nor checks that the minimum is below the maximum.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.VoluntaryAmountWithheldUsed)
        Public ReadOnly Property VoluntaryAmountWithheldUsed As Boolean
            Get
                Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldRate)
        Public ReadOnly Property VoluntaryAmountWithheldRate As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMinimumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.VoluntaryAmountWithheldMaximumThreshold)
        Public ReadOnly Property VoluntaryAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(c) c.WithholdingAmountWithheldMethod)
        ''' <summary>
        ''' The withholding group has no Used flag. The method enum, read from WithholdingMethodId,
        ''' is the only selector this class loads for it.
        ''' </summary>
        Public ReadOnly Property WithholdingAmountWithheldMethod As WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Rate and the two thresholds for withholding are stored exactly as read. Any calculation
        ''' that uses them lives outside this class.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldRate)
        Public ReadOnly Property WithholdingAmountWithheldRate As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMinimumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
        End Property

        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WithholdingAmountWithheldMaximumThreshold)
        Public ReadOnly Property WithholdingAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
        End Property

        ''' <summary>
        ''' These integers hold the raw ids from the matching *Id columns; no related objects are
        ''' loaded for them.
        ''' </summary>
        Private Shared ReadOnly _analysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Loaded from AnalysisCodeId. The property name says Code, but the value is the id from
        ''' that column.
        ''' </summary>
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_analysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _salesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' SalesRepresentative, SalesLocation, Industry and Territory each hold the raw id from the
        ''' column of the same name plus "Id". A consumer that needs names must look them up itself.
        ''' </summary>
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_salesRepresentativeProperty)
            End Get
        End Property

        Private Shared ReadOnly _salesLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesLocation)
        Public ReadOnly Property SalesLocation() As Integer
            Get
                Return GetProperty(_salesLocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _industryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)
        Public ReadOnly Property Industry() As Integer
            Get
                Return GetProperty(_industryProperty)
            End Get
        End Property

        Private Shared ReadOnly _territoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)
        Public ReadOnly Property Territory() As Integer
            Get
                Return GetProperty(_territoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _notesPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.NotesPresent)
        ''' <summary>
        ''' Derived in the fetch from whether Notes is NULL, so this is the only trace of the notes
        ''' that the object keeps.
        ''' </summary>
        Public ReadOnly Property NotesPresent() As Boolean
            Get
                Return GetProperty(_notesPresentProperty)
            End Get
        End Property

        Private Shared ReadOnly _remindersPresentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RemindersPresent)
        ''' <summary>
        ''' Derived from ReminderCount in the fetch. The count itself is not kept, only whether it
        ''' was non-zero.
        ''' </summary>
        Public ReadOnly Property RemindersPresent() As Boolean
            Get
                Return GetProperty(_remindersPresentProperty)
            End Get
        End Property

        Private Shared ReadOnly _bankAccountAccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountName)
        ''' <summary>
        ''' The four bank account values are separate strings from their matching columns. Account
        ''' number and branch number are kept as text, so leading zeros are preserved and no numeric
        ''' check is made here.
        ''' </summary>
        Public ReadOnly Property BankAccountAccountName() As String
            Get
                Return GetProperty(_bankAccountAccountNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _bankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)
        Public ReadOnly Property BankAccountAccountNumber() As String
            Get
                Return GetProperty(_bankAccountAccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _bankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)
        Public ReadOnly Property BankAccountBankBranchNumber() As String
            Get
                Return GetProperty(_bankAccountBankBranchNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _bankAccountPayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountPayeeReference)
        Public ReadOnly Property BankAccountPayeeReference() As String
            Get
                Return GetProperty(_bankAccountPayeeReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _stopOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopOrders)
        ''' <summary>
        ''' The five stop flags are independent booleans, each from its own column. This class does
        ''' not combine them, and none of them depends on CreditHoldReason.
        ''' </summary>
        Public ReadOnly Property StopOrders() As Boolean
            Get
                Return GetProperty(_stopOrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _stopDeliveriesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopDeliveries)
        Public ReadOnly Property StopDeliveries() As Boolean
            Get
                Return GetProperty(_stopDeliveriesProperty)
            End Get
        End Property

        Private Shared ReadOnly _stopInvoicesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopInvoices)
        Public ReadOnly Property StopInvoices() As Boolean
            Get
                Return GetProperty(_stopInvoicesProperty)
            End Get
        End Property

        Private Shared ReadOnly _stopJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopJobs)
        Public ReadOnly Property StopJobs() As Boolean
            Get
                Return GetProperty(_stopJobsProperty)
            End Get
        End Property

        Private Shared ReadOnly _stopServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopService)
        Public ReadOnly Property StopService() As Boolean
            Get
                Return GetProperty(_stopServiceProperty)
            End Get
        End Property

        Private Shared ReadOnly _creditHoldReasonProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreditHoldReason)
        ''' <summary>
        ''' Text loaded from CreditHoldReason. It is not cleared or checked against the stop flags,
        ''' so it can be non-empty while every stop flag is False.
        ''' </summary>
        Public ReadOnly Property CreditHoldReason() As String
            Get
                Return GetProperty(_creditHoldReasonProperty)
            End Get
        End Property

        ''' <summary>
        ''' The HeadOfficeId column as read. BranchAccounts answers the reverse question of which
        ''' customers point at this one.
        ''' </summary>
        Private Shared ReadOnly _headOfficeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeadOffice)
        Public ReadOnly Property HeadOffice() As Integer
            Get
                ' Holds the raw HeadOfficeId. No head-office customer object is loaded from it,
                ' and this class does not check that it differs from Id.
                Return GetProperty(_headOfficeProperty)
            End Get
        End Property

        Private Shared ReadOnly _deliveryAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeliveryAccountRequired)
        ''' <summary>
        ''' DeliveryAccountRequired and InvoiceAccountRequired are plain flags from their columns;
        ''' nothing here checks them against BranchAccounts or HeadOffice.
        ''' </summary>
        Public ReadOnly Property DeliveryAccountRequired() As Boolean
            Get
                Return GetProperty(_deliveryAccountRequiredProperty)
            End Get
        End Property

        Private Shared ReadOnly _invoiceAccountRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.InvoiceAccountRequired)
        Public ReadOnly Property InvoiceAccountRequired() As Boolean
            Get
                Return GetProperty(_invoiceAccountRequiredProperty)
            End Get
        End Property

        ''' <summary>
        ''' Ids of customers whose HeadOfficeId equals this customer's Id. This is the reverse of
        ''' HeadOffice.
        ''' </summary>
        Private Shared ReadOnly _BranchAccountsProperty As PropertyInfo(Of List(Of Integer)) = RegisterProperty(Of List(Of Integer))(Function(c) c.BranchAccounts)
        Public ReadOnly Property BranchAccounts As List(Of Integer)
            Get
                If Not FieldManager.FieldExists(_BranchAccountsProperty) Then
                    ' STUFF strips the leading comma that FOR XML PATH('') leaves when it joins
                    ' the ids. For example, branches with ids 12 and 15 give ",12,15" and then
                    ' "12,15". With no branch rows the query returns no text, and the list is left
                    ' empty. There is no ORDER BY, so the order of the ids is not fixed.
                    Dim strList As String = ScalarCommand.Execute(Of String)("SELECT STUFF((SELECT ',' + CAST(CustomerId AS VARCHAR(10)) FROM dr.Customer WHERE HeadOfficeId = @HeadOfficeId FOR XML PATH('')), 1, 1, '' )", "@HeadOfficeId", Me.Id)
                    ' Declared without a value and assigned in exactly one of the two branches
                    ' below, so it is set before LoadProperty either way.
                    Dim LoadedList As List(Of Integer)
                    If Not String.IsNullOrEmpty(strList) Then
                        ' The text is split on commas only, with no trimming, so every piece must
                        ' parse as an Integer or the getter throws.
                        LoadedList = strList.Split(","c).Select(Function(i) Integer.Parse(i)).ToList
                    Else
                        ' A fresh empty list rather than Nothing, so callers can iterate
                        ' BranchAccounts without a null check when there are no branches.
                        LoadedList = New List(Of Integer)
                    End If
                    ' The same List instance is returned on every later read. Anything a caller
                    ' adds or removes stays in this object's cached value.
                    LoadProperty(_BranchAccountsProperty, LoadedList)
                End If
                ' Returns the cached list; BranchAccounts is only queried once per instance, so
                ' branches added later are not seen.
                Return GetProperty(_BranchAccountsProperty)
            End Get
        End Property

        Private Shared ReadOnly _primaryContactProperty As PropertyInfo(Of ContactDetailInfo) = RegisterProperty(Of ContactDetailInfo)(Function(c) c.PrimaryContact)
        ''' <summary>
        ''' Keyed on the customer Id together with the Customer contact type, so the same Id is not
        ''' mixed up with contacts of other types.
        ''' </summary>
        Public ReadOnly Property PrimaryContact() As ContactDetailInfo
            Get
                If Not FieldManager.FieldExists(_primaryContactProperty) Then
                    ' Looks up the contact for this Id as a Customer contact and, like the other
                    ' lazy fields, reads it only once.
                    LoadProperty(_primaryContactProperty, ContactDetailInfo.GetObject(Me.Id, ContactList.ContactType.Customer))
                End If
                Return GetProperty(_primaryContactProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of CustomerContractDetailInfoList) = RegisterProperty(Of CustomerContractDetailInfoList)(Function(c) c.Contracts)
        ''' <summary>
        ''' Contract list loaded by customer Id on first read and then cached, like the other lazy
        ''' lists.
        ''' </summary>
        Public ReadOnly Property Contracts As CustomerContractDetailInfoList
            Get
                If Not FieldManager.FieldExists(_ContractsProperty) Then
                    LoadProperty(_ContractsProperty, CustomerContractDetailInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ContractsProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of CustomerDeliveryMethodInfoList) = RegisterProperty(Of CustomerDeliveryMethodInfoList)(Function(c) c.DeliveryMethods)
        ''' <summary>
        ''' Loaded on first read and then cached; GetCustomerDeliveryMethods returns a fresh list
        ''' instead.
        ''' </summary>
        Public ReadOnly Property DeliveryMethods As CustomerDeliveryMethodInfoList
            Get
                ' Caches the list under _DeliveryMethodProperty. GetCustomerDeliveryMethods below
                ' builds another list by calling the same GetList.
                If Not FieldManager.FieldExists(_DeliveryMethodProperty) Then
                    LoadProperty(_DeliveryMethodProperty, CustomerDeliveryMethodInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_DeliveryMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike DeliveryMethods, this queries the database on every call and leaves the cached
        ''' list untouched.
        ''' </summary>
        Public Function GetCustomerDeliveryMethods() As CustomerDeliveryMethodInfoList
            ' Calls the same GetList as the DeliveryMethods getter. The result is returned to the
            ' caller and not stored, so this instance keeps its cached list.
            Return CustomerDeliveryMethodInfoList.GetList(Me.Id)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()
            '  contructed via factory
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Retrieves a customer by its id.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As CustomerDetailInfo
            ' The SingleCriteria type routes this call to the DataPortal_Fetch overload below.
            Return DataPortal.Fetch(Of CustomerDetailInfo)(New SingleCriteria(Of CustomerDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Resolves the code to a CustomerId, then fetches by id. When no row has the code, the
        ''' scalar is Nothing and id 0 is fetched. The result then has IsValid False unless a
        ''' customer with id 0 exists.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As CustomerDetailInfo
            ' The id query runs first and its result feeds the id overload, so the code costs one
            ' extra database call. For example, a code found with CustomerId 42 gives
            ' GetObject(42), and a code with no row gives Nothing, which GetValueOrDefault turns
            ' into 0.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                        "CustomerId",
                        "[dr].[Customer]",
                        "Code"),
                        "@Code", code).GetValueOrDefault(0))
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads a CustomerDetailInfo object from the database.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerDetailInfo, Integer))
            ' The Using blocks dispose the connection manager and the command when the fetch ends,
            ' including when an exception is thrown.
            Using connection As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The command is created on the connection that the connection manager holds for
                ' the Platform company connection.
                Using Command As SqlCommand = connection.Connection.CreateCommand
                    ' Text command with the view name and column filled in by String.Format. The
                    ' customer id itself goes in as a parameter.
                    Command.CommandType = CommandType.Text
                    ' Reads the expanded view, so every column name used below must exist in it.
                    Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId", "[dr].[CustomerExpanded]", "CustomerId")
                    ' AddWithValue takes the SQL type from the .NET Integer, so the parameter is
                    ' sent as an int.
                    Command.Parameters.AddWithValue("@CustomerId", criteria.Value)
                    ' The reader is wrapped in ExtendedSafeDataReader, whose typed getters take
                    ' column names. Each name used below must match a column of the view exactly.
                    Using dr As New ExtendedSafeDataReader(Command.ExecuteReader)
                        With dr
                            ' Only the first row is read. When none is found, every property keeps
                            ' its registered default: Id stays 0, TaxStatus stays Taxable, and
                            ' IsValid stays False.
                            If dr.Read Then
                                Me._isValid = True ' Only set if we read from the datareader, the constructor sets false by default.
                                ' The related-object ids are kept as plain fields because those
                                ' objects are only built when their getters first run.
                                _SortCodeId = .GetInteger("SortCodeId")
                                ' These four ids are only used later by the SortCode, Group,
                                ' TradingTerms and TaxCode getters, which is why they are kept as
                                ' plain fields and not loaded as managed properties.
                                _GroupId = .GetInteger("GroupId")
                                _TradingTermsId = .GetInteger("TradingTermId")
                                _TaxCodeId = .GetInteger("TaxCodeId")
                                ' load the critical fields (Id, code, name)...
                                LoadProperty(_idProperty, dr.GetInteger("CustomerId"))
                                ' Code and Name read through dr directly, while the surrounding
                                ' lines use the With block. Both forms call the same reader.
                                LoadProperty(_codeProperty, dr.GetString("Code"))
                                LoadProperty(_nameProperty, dr.GetString("Name"))
                                LoadProperty(_tradingNameProperty, .GetString("TradingName"))
                                ' PriceScaleId is kept as a plain integer property. Unlike the
                                ' four id fields above, it is exposed publicly and never resolved
                                ' to an object.
                                LoadProperty(_priceScaleProperty, .GetInteger("PriceScaleId"))
                                ' The view column is IsActive, while the property is named Active.
                                LoadProperty(_activeProperty, .GetBoolean("IsActive"))
                                LoadProperty(_isProspectiveProperty, .GetBoolean("IsProspective"))
                                LoadProperty(_creditLimitProperty, .GetDecimal("CreditLimit"))

                                'Withholding Amount Withheld
                                LoadProperty(_WithholdingAmountWithheldMethodProperty, .GetEnum(Of WithholdingAmountWithheldMethod)("WithholdingMethodId"))
                                ' GetEnum converts WithholdingMethodId into a
                                ' WithholdingAmountWithheldMethod member, the same way TaxStatusId
                                ' and AccountingMethodId are converted.
                                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))
                                'Voluntary Amount Withheld
                                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                                ' The column is read as an Integer and then widened, so
                                ' InterestRate never carries a fractional part.
                                LoadProperty(_interestRateProperty, New Decimal(.GetInteger("InterestRate")))
                                ' The string columns from TaxNumber through Email are loaded in
                                ' one run with no transformation.
                                LoadProperty(_taxNumberProperty, .GetString("TaxNumber"))
                                LoadProperty(_remarksProperty, .GetString("Remarks"))
                                LoadProperty(_deliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                                LoadProperty(_webSiteProperty, .GetString("Website"))
                                LoadProperty(_telephone1Property, .GetString("Telephone1"))
                                LoadProperty(_telephone2Property, .GetString("Telephone2"))
                                LoadProperty(_faxProperty, .GetString("Fax"))
                                LoadProperty(_emailProperty, .GetString("Email"))
                                ' This load replaces the Taxable default whenever a row was read.
                                LoadProperty(_taxStatusProperty, .GetEnum(Of CustomerTaxStatus)("TaxStatusId"))
                                LoadProperty(_accountingMethodProperty, .GetEnum(Of AccountingMethod)("AccountingMethodId"))
                                LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))

                                LoadProperty(_referenceRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                                ' The five Id columns here are stored as raw integers in
                                ' properties whose names drop the Id suffix.
                                LoadProperty(_analysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_salesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                                LoadProperty(_salesLocationProperty, .GetInteger("SalesLocationId"))
                                LoadProperty(_industryProperty, .GetInteger("IndustryId"))
                                LoadProperty(_territoryProperty, .GetInteger("TerritoryId"))
                                ' Records presence only. Any non-NULL Notes value counts,
                                ' including an empty string, and the text itself is not kept.
                                LoadProperty(_notesPresentProperty, Not .IsDBNull("Notes"))
                                ' Any non-zero count sets the flag, not only a positive one.
                                LoadProperty(_remindersPresentProperty, .GetInteger("ReminderCount") <> 0)
                                ' Bank account details are loaded here as text. Nothing else in
                                ' the fetch reads or combines them.
                                LoadProperty(_bankAccountAccountNameProperty, .GetString("BankAccountAccountName"))
                                LoadProperty(_bankAccountAccountNumberProperty, .GetString("BankAccountAccountNumber"))
                                LoadProperty(_bankAccountBankBranchNumberProperty, .GetString("BankAccountBankBranchNumber"))
                                LoadProperty(_bankAccountPayeeReferenceProperty, .GetString("BankAccountPayeeReference"))
                                ' The stop flags are loaded in a different order from the property
                                ' declarations. Each LoadProperty targets its own field, so the
                                ' order has no effect.
                                LoadProperty(_stopDeliveriesProperty, .GetBoolean("StopDeliveries"))
                                LoadProperty(_stopInvoicesProperty, .GetBoolean("StopInvoices"))
                                LoadProperty(_stopOrdersProperty, .GetBoolean("StopOrders"))
                                LoadProperty(_stopJobsProperty, .GetBoolean("StopJobs"))
                                LoadProperty(_stopServiceProperty, .GetBoolean("StopService"))
                                LoadProperty(_creditHoldReasonProperty, .GetString("CreditHoldReason"))
                                ' HeadOffice is the forward link. BranchAccounts later runs its
                                ' own query for the reverse link and does not use this value.
                                LoadProperty(_headOfficeProperty, .GetInteger("HeadOfficeId"))
                                LoadProperty(_deliveryAccountRequiredProperty, .GetBoolean("DeliveryAccountRequired"))
                                LoadProperty(_invoiceAccountRequiredProperty, .GetBoolean("InvoiceAccountRequired"))
                            End If
                        End With
                    End Using
                    'Load physical/postal addresses
                    LoadProperty(_physicalAddressProperty, AddressDetailInfo.GetObject(Me.Id, AddressType.Physical))
                    ' These address loads run after the reader's Using block has closed it, but
                    ' still inside the connection block. They also run when no row was read, in
                    ' which case Me.Id is 0 and both lookups use customer id 0.
                    LoadProperty(_postalAddressProperty, AddressDetailInfo.GetObject(Me.Id, AddressType.Postal))
                End Using
            End Using
        End Sub

#End Region

#End Region


    End Class

End Namespace
