Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation


Namespace Creditors
    <Serializable()> _
    Public Class Supplier
        Inherits CalvefenBusinessBase(Of Supplier)
        Implements IDocumentStoreList
        Implements ISupplierRules
        Implements IExtendedProperty
        Implements ILockableObject
        Implements ICloneAsNew
        Implements INotesExist
        Implements IRemindersExist
        Implements IAutoNoOverride

        ''' <summary>
        ''' Id is filled only through LoadProperty: from GetNextId on create and clone, from the row
        ''' on fetch, and from the stored procedure's output parameter after a save. The public Id
        ''' property has no setter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.Id)
        ''' <summary>
        ''' Code is kept unique by the NoDuplicatesAllowed rule. When automatic numbering is on, it
        ''' holds the TransactionAutoNumber placeholder text until the first save replaces it with
        ''' the next generated number.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Code)


        ''' <summary>
        ''' Name
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Name)

        ''' <summary>
        ''' Trading Name
        ''' </summary>
        Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.TradingName)

        ''' <summary>
        ''' Sort Code
        ''' </summary>
        Private Shared ReadOnly _SortCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.SortCodeId)

        ''' <summary>
        ''' Is Active
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(s) s.IsActive)

        ''' <summary>
        ''' Head Office
        ''' </summary>
        Private Shared ReadOnly _HeadOfficeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.HeadOfficeId)

        ''' <summary>
        ''' Group
        ''' </summary>
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.Group)

        ''' <summary>
        ''' Credit Limit
        ''' </summary>
        Private Shared ReadOnly _CreditLimitProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.CreditLimit)

        ''' <summary>
        ''' Tax Number
        ''' </summary>
        Private Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(s) s.TaxNumber)

        ''' <summary>
        ''' Remarks
        ''' </summary>
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Remarks)

        ''' <summary>
        ''' Outlook Folder
        ''' </summary>
        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(s) s.OutlookFolder)

        ''' <summary>
        ''' Document Folder
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(s) s.DocumentFolder)

        ''' <summary>
        ''' Physical Address
        ''' </summary>
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(s) s.PhysicalAddress)

        ''' <summary>
        ''' Postal Address
        ''' </summary>
        Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(s) s.PostalAddress)

        ''' <summary>
        ''' Website
        ''' </summary>
        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Website)

        ''' <summary>
        ''' Telephone 1
        ''' </summary>
        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Telephone1)

        ''' <summary>
        '''  Telephone 2
        ''' </summary>
        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Telephone2)

        ''' <summary>
        ''' Fax
        ''' </summary>
        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Fax)

        ''' <summary>
        ''' Email
        ''' </summary>
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(s) s.Email)

        ''' <summary>
        ''' Tax Status
        ''' </summary>
        Private Shared ReadOnly _TaxStatusProperty As PropertyInfo(Of SupplierTaxStatus) = _
            RegisterProperty(Of SupplierTaxStatus)(Function(s) s.TaxStatus)

        ''' <summary>
        ''' Tax Code Id
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(s) s.TaxCodeId)

        ''' <summary>
        ''' Contacts
        ''' </summary>
        Private Shared ReadOnly _ContactsProperty As PropertyInfo(Of ContactList) = RegisterProperty(Of ContactList)(Function(s) s.Contacts)

        ''' <summary>
        ''' Accounting Method
        ''' </summary>
        Private Shared ReadOnly _AccountingMethodProperty As PropertyInfo(Of AccountingMethod) = _
         RegisterProperty(Of AccountingMethod)(Function(s) s.AccountingMethod)

        ''' <summary>
        ''' Terms
        ''' </summary>
        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.TradingTerms)

        ''' <summary>
        '''  Prompt Payment Discount and Text
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentDiscountProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.PromptPaymentDiscount)

        ''' <summary>
        ''' Prompt Payment Text
        ''' </summary>
        Private Shared ReadOnly _PromptPaymentTextProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(s) s.PromptPaymentText)

        ''' <summary>
        '''  Voluntary Details
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldUsedProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(s) s.VoluntaryAmountWithheldUsed)

        ''' <summary>
        ''' The voluntary rate and the two voluntary thresholds can be written only while
        ''' VoluntaryAmountWithheldUsed is True (see CanWriteProperty). ThresholdInRange treats a
        ''' maximum of zero as no upper limit.
        ''' </summary>
        Private Shared ReadOnly _VoluntaryAmountWithheldRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.VoluntaryAmountWithheldRate)

        Private Shared ReadOnly _VoluntaryAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.VoluntaryAmountWithheldMinimumThreshold)

        Private Shared ReadOnly _VoluntaryAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.VoluntaryAmountWithheldMaximumThreshold)


        ''' <summary>
        '''  Withholding Details
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldMethodProperty As PropertyInfo(Of WithholdingAmountWithheldMethod) = _
            RegisterProperty(Of WithholdingAmountWithheldMethod)(Function(s) s.WithholdingAmountWithheldMethod)

        ''' <summary>
        ''' CanWriteProperty locks the withholding rate and thresholds while the withholding method
        ''' is None. DataPortal_Create fills them from the company defaults only when the default
        ''' method is something other than None.
        ''' </summary>
        Private Shared ReadOnly _WithholdingAmountWithheldRateProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.WithholdingAmountWithheldRate)

        Private Shared ReadOnly _WithholdingAmountWithheldMinimumThresholdProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.WithholdingAmountWithheldMinimumThreshold)

        Private Shared ReadOnly _WithholdingAmountWithheldMaximumThresholdProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.WithholdingAmountWithheldMaximumThreshold)

        ''' <summary>
        ''' Extended Properties
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = _
            RegisterProperty(Of ExtendedPropertyList)(Function(s) s.ExtendedProperties)

        ''' <summary>
        ''' Bank
        ''' </summary>
        Private Shared ReadOnly _BankProperty As PropertyInfo(Of BankAccount) = RegisterProperty(Of BankAccount)(Function(s) s.Bank)

        ''' <summary>
        ''' Analysis Code
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.AnalysisCodeId)

        ''' <summary>
        '''   Location
        ''' </summary>
        Private Shared ReadOnly _PurchaseLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(s) s.PurchaseLocationId)

        ''' <summary>
        '''  Default Forms
        ''' </summary>
        Private Shared ReadOnly _TransactionDocumentOptionsProperty As PropertyInfo(Of TransactionDocumentOptionList) = RegisterProperty(Of TransactionDocumentOptionList)(Function(s) s.TransactionDocumentOptions)

        ''' <summary>
        ''' Reference Number Required
        ''' </summary>
        Private Shared ReadOnly _ReferenceNumberRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(s) s.ReferenceNumberRequired)

        ''' <summary>
        ''' Delivery Instructions
        ''' </summary>
        Private Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(s) s.DeliveryInstructions)

        ''' <summary>
        ''' Block Invoice Payments
        ''' </summary>
        Private Shared ReadOnly _BlockInvoicePaymentsProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(s) s.BlockInvoicePayments)

        ''' <summary>
        ''' Documents
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c) c.Documents)
        ''' <summary>
        ''' Holds the cached result of the cheap existence query. DocumentsExist reads it only while
        ''' the full Documents list has never been loaded.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DocumentsExist)


        ''' <summary>
        ''' Minimum Order
        ''' </summary>
        Private Shared ReadOnly _MinimumOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(s) s.MinimumOrder)

        ''' <summary>
        ''' Minimum Free Freight Order
        ''' </summary>
        Private Shared ReadOnly _MinimumFreeFreightOrderProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(s) s.MinimumFreeFreightOrder)

        ''' <summary>
        ''' Supplier Delivery Methods
        ''' </summary>
        Private Shared ReadOnly _SupplierDeliveryMethodsProperty As PropertyInfo(Of SupplierDeliveryMethodList) = _
            RegisterProperty(Of SupplierDeliveryMethodList)(Function(s) s.SupplierDeliveryMethods)

        ''' <summary>
        ''' Says whether Code is generated on save. It is not sent to the database; create and fetch
        ''' set it from UseAutomaticNumbering.
        ''' </summary>
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(s) s.IsAutomatic)

        ''' <summary>
        ''' Analysis Code Details
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeDetails As PropertyInfo(Of AnalysisCodeDetailInfo) = RegisterProperty(Of AnalysisCodeDetailInfo)(Function(s) s.AnalysisCodeDetails)

        ''' <summary>
        '''   Location 
        ''' </summary>
        Private Shared ReadOnly _PurchaseLocationDetails As PropertyInfo(Of LocationDetailInfo) = RegisterProperty(Of LocationDetailInfo)(Function(s) s.PurchaseLocationDetails)

        ''' <summary>
        ''' Supplier Group Detail
        ''' </summary>
        Private Shared ReadOnly _GroupDetails As PropertyInfo(Of SupplierGroupDetailInfo) = RegisterProperty(Of SupplierGroupDetailInfo)(Function(s) s.GroupDetails)

        ''' <summary>
        ''' Tax Code Details
        ''' </summary>
        Private Shared ReadOnly _TaxCodeDetails As PropertyInfo(Of TaxCodeDetailInfo) = RegisterProperty(Of TaxCodeDetailInfo)(Function(s) s.TaxCodeDetails)

        ''' <summary>
        ''' Notes Exist
        ''' </summary>
        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(p) p.NotesExist)

        ''' <summary>
        ''' Has Reminder
        ''' </summary>
        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(p) p.RemindersExist)

#Region "Properties"

        ''' <summary>
        ''' Through its two interface mappings, Id also serves as the lock key and as the parent id
        ''' that extended properties are attached to.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ILockableObject.Id, IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides its length limit and required flag, Code is refused by CanWriteProperty while
        ''' IsAutomatic is True. A caller therefore cannot overwrite a code that the numbering
        ''' generator will supply.
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property


        <Required, StringLength(50)> _
        Public Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        <StringLength(75)> _
        Public Property TradingName() As String
            Get
                Return GetProperty(_TradingNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TradingNameProperty, value)
            End Set
        End Property

        Public Property SortCodeId() As Integer
            Get
                Return GetProperty(_SortCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New and cloned suppliers start active. Turning an existing supplier inactive is checked
        ''' by InactiveDeleteRule in DoInsertUpdate before anything is written.
        ''' </summary>
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A HeadOfficeId of zero means no head office, which is why CheckHeadOfficeIsValid only
        ''' tests values above zero. Once another supplier names this one as its head office,
        ''' CanWriteProperty freezes this value.
        ''' </summary>
        Public Property HeadOfficeId() As Integer
            Get
                Return GetProperty(_HeadOfficeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_HeadOfficeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Resolves the head office from the shared DetailInfoCache on every read, keyed by the
        ''' current HeadOfficeId. It therefore always follows the latest HeadOfficeId without
        ''' storing a copy.
        ''' </summary>
        Private ReadOnly Property HeadOfficeDetails As SupplierDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of SupplierDetailInfo)(HeadOfficeId)
            End Get
        End Property


        ''' <summary>
        ''' Group is a supplier-group id. GroupDetails resolves it to the group's details, including
        ''' the currency that CheckHeadOfficeIsValid compares with the head office's group currency.
        ''' </summary>
        <Required> _
        Public Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' The Range attribute bounds the credit limit between 0 and 100,000,000. The value is
        ''' rounded to two decimals only when DoInsertUpdate writes it.
        ''' </summary>
        <Range(0, 100000000)> _
        Public Property CreditLimit() As Decimal
            Get
                Return GetProperty(_CreditLimitProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_CreditLimitProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' NoABNWarning and CheckTaxNumber read this value through ISupplierRules, which hands them
        ''' the trimmed string. Those rules also re-run whenever TaxStatus changes, because of the
        ''' dependent-property link.
        ''' </summary>
        <StringLength(25)> _
        Public Property TaxNumber() As String
            Get
                Return GetProperty(_TaxNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxNumberProperty, value)
            End Set
        End Property


        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property

        Public Property OutlookFolder() As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OutlookFolderProperty, value)
            End Set
        End Property

        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only because create and fetch are the only places that assign the Address child.
        ''' Edits happen inside the child, and OnChildChanged then raises change for both address
        ''' properties.
        ''' </summary>
        Public ReadOnly Property PhysicalAddress As Address
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        Public ReadOnly Property PostalAddress As Address
            Get
                Return GetProperty(_PostalAddressProperty)
            End Get
        End Property

        <StringLength(100)> _
        Public Property Website As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
            Set(value As String)
                SetProperty(_WebsiteProperty, value)
            End Set
        End Property

        <StringLength(25)> _
        Public Property Telephone1 As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
            Set(value As String)
                SetProperty(_Telephone1Property, value)
            End Set
        End Property

        <StringLength(25)> _
        Public Property Telephone2 As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
            Set(value As String)
                SetProperty(_Telephone2Property, value)
            End Set
        End Property

        <StringLength(25)> _
        Public Property Fax As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
            Set(value As String)
                SetProperty(_FaxProperty, value)
            End Set
        End Property

        <StringLength(100), _
            RegularExpression(RegExPatterns.Email)> _
        Public Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty locks TaxStatus whenever TaxCodeId is non-zero. TaxCodeChanged forces
        ''' it to Taxable as soon as a non-zero tax code is chosen.
        ''' </summary>
        <Required> _
        Public Property TaxStatus As SupplierTaxStatus
            Get
                Return GetProperty(_TaxStatusProperty)
            End Get
            Set(value As SupplierTaxStatus)
                SetProperty(_TaxStatusProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A TaxCodeId of zero means no tax code. Any other value makes TaxStatus read-only and
        ''' Taxable, and the value is checked by ValidTaxCode.
        ''' </summary>
        Public Property TaxCodeId() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Any change inside the contact list or one of its contacts is raised on this property by
        ''' OnChildChanged, so CountPrimaryContacts re-runs.
        ''' </summary>
        Public ReadOnly Property Contacts As ContactList
            Get
                Return GetProperty(_ContactsProperty)
            End Get
        End Property

        <Required> _
        Public Property AccountingMethod As AccountingMethod
            Get
                Return GetProperty(_AccountingMethodProperty)
            End Get
            Set(value As AccountingMethod)
                SetProperty(_AccountingMethodProperty, value)
            End Set
        End Property

        <Required> _
        Public Property TradingTerms() As Integer
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TradingTermsProperty, value)
            End Set
        End Property

        <PositiveRange(100)> _
        Public Property PromptPaymentDiscount() As Decimal
            Get
                Return GetProperty(_PromptPaymentDiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PromptPaymentDiscountProperty, value)
            End Set
        End Property

        <StringLength(50)> _
        Public Property PromptPaymentText() As String
            Get
                Return GetProperty(_PromptPaymentTextProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PromptPaymentTextProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This flag controls whether the three voluntary fields may be written. Their stored
        ''' values are kept and still saved when the flag is False.
        ''' </summary>
        Public Property VoluntaryAmountWithheldUsed As Boolean
            Get
                Return GetProperty(_VoluntaryAmountWithheldUsedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_VoluntaryAmountWithheldUsedProperty, value)
            End Set
        End Property


        <PositiveRange(100)> _
        Public Property VoluntaryAmountWithheldRate As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_VoluntaryAmountWithheldRateProperty, value)
            End Set
        End Property


        <PositiveRange()> _
        Public Property VoluntaryAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property


        <PositiveRange()> _
        Public Property VoluntaryAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When this is None, CanWriteProperty refuses writes to the withholding rate and both
        ''' thresholds. Their current values are nevertheless still sent to the database on save.
        ''' </summary>
        Public Property WithholdingAmountWithheldMethod As WithholdingAmountWithheldMethod
            Get
                Return GetProperty(_WithholdingAmountWithheldMethodProperty)
            End Get
            Set(value As WithholdingAmountWithheldMethod)
                SetProperty(_WithholdingAmountWithheldMethodProperty, value)
            End Set
        End Property


        <PositiveRange(100)> _
        Public Property WithholdingAmountWithheldRate As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_WithholdingAmountWithheldRateProperty, value)
            End Set
        End Property


        <PositiveRange()> _
        Public Property WithholdingAmountWithheldMinimumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMinimumThresholdProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_WithholdingAmountWithheldMinimumThresholdProperty, value)
            End Set
        End Property


        <PositiveRange()> _
        Public Property WithholdingAmountWithheldMaximumThreshold As Decimal
            Get
                Return GetProperty(_WithholdingAmountWithheldMaximumThresholdProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_WithholdingAmountWithheldMaximumThresholdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Extended properties are loaded with parent key 0 on create and with the real Id on
        ''' fetch.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The BankAccount child is keyed by Id. Its BankBranchNumber is exposed to the supplier
        ''' rules through ISupplierRules.
        ''' </summary>
        Public ReadOnly Property Bank As BankAccount
            Get
                Return GetProperty(_BankProperty)
            End Get
        End Property

        Public Property AnalysisCodeId As Integer
            Get
                Return GetProperty(_AnalysisCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeIdProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Writable only when the licence grants inventory ledger maintenance. ValidLocation checks
        ''' the chosen id, and PurchaseLocationDetails resolves it to its details.
        ''' </summary>
        Public Property PurchaseLocationId As Integer
            Get
                Return GetProperty(_PurchaseLocationIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchaseLocationIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The option list is built from this supplier itself. A change to any option makes every
        ''' contact refresh its document option rule in OnChildChanged.
        ''' </summary>
        Public ReadOnly Property TransactionDocumentOptions As TransactionDocumentOptionList
            Get
                Return GetProperty(_TransactionDocumentOptionsProperty)
            End Get
        End Property

        Public Property ReferenceNumberRequired As Boolean
            Get
                Return GetProperty(_ReferenceNumberRequiredProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ReferenceNumberRequiredProperty, value)
            End Set
        End Property

        <StringLength(255)> _
        Public Property DeliveryInstructions() As String
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryInstructionsProperty, value)
            End Set
        End Property

        Public Property BlockInvoicePayments() As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BlockInvoicePaymentsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Documents
        ''' </summary>
        Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                ' The list is loaded on first read, keyed by Id and this object's runtime type,
                ' and the same instance is returned on later reads.
                If FieldManager.FieldExists(_DocumentsProperty) = False Then
                    LoadProperty(_DocumentsProperty, Common.DocumentStoreList.GetList(Id, Me.GetType()))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' Once the full list is in memory it is the authority, so additions or removals
                ' not yet saved are reflected.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Documents.Any()
                End If

                ' The existence query runs at most once per instance. Its answer stays cached even
                ' if documents are added elsewhere afterwards.
                If FieldManager.FieldExists(_DocumentsExistProperty) = False Then
                    LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
                End If

                Return ReadProperty(_DocumentsExistProperty)
            End Get
        End Property


        ''' <summary>
        ''' A change to MinimumOrder re-runs the free-freight rules through the dependent-property
        ''' link. MinimumOrderChanged may also raise MinimumFreeFreightOrder to match.
        ''' </summary>
        <PositiveRange()> _
        Public Property MinimumOrder As Decimal
            Get
                Return GetProperty(_MinimumOrderProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_MinimumOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no free-freight threshold. Any other value must be at least MinimumOrder, as
        ''' checked by MinimumFreeFreightOrderIsValid.
        ''' </summary>
        <PositiveRange()> _
        Public Property MinimumFreeFreightOrder As Decimal
            Get
                Return GetProperty(_MinimumFreeFreightOrderProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_MinimumFreeFreightOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The delivery method list is loaded with key 0 for a new supplier and with Id when
        ''' fetched. Changes inside it are raised on this property by OnChildChanged.
        ''' </summary>
        Public ReadOnly Property SupplierDeliveryMethods As SupplierDeliveryMethodList
            Get
                Return GetProperty(_SupplierDeliveryMethodsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reads the numbering setting for this runtime type on every call. It decides whether
        ''' IsAutomatic may be written and what create, fetch and clone put into Code and
        ''' IsAutomatic.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType())
            End Get
        End Property

        ''' <summary>
        ''' When True on a new supplier, Code holds placeholder text, and DoInsertUpdate draws the
        ''' real number from the generator at the first save.
        ''' </summary>
        Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Check whether Property can be written
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' The checks run in sequence and the first refusal wins. The base class is asked only
            ' when every local check passes, so these conditions can only narrow what the base
            ' allows. For example, with IsAutomatic True, "Code" returns False here before the
            ' base is consulted.
            If propertyName.Equals("Code") AndAlso IsAutomatic Then Return False
            If propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then Return False

            ' HeadOfficeId is frozen once this supplier acts as a head office: the query looks for
            ' any supplier row whose HeadOfficeId equals this Id. For example, if supplier 40
            ' names supplier 12 as its head office, supplier 12's HeadOfficeId cannot be written.
            ' The query runs on every call for this property name.
            If propertyName.Equals(_HeadOfficeIdProperty.Name) Then
                Return Not ScalarCommand.RecordExists(
                    String.Format("SELECT TOP 1 '' AS Dummy
                                                           FROM {0}
                                                          WHERE {1} = @SupplierId",
                                  "[cr].[Supplier]",
                                  "HeadOfficeId"),
                    "@SupplierId", Id)
            End If

            ' With the withholding method None, the withholding rate and both thresholds are made
            ' read-only.
            If WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None AndAlso
               (propertyName.Equals(_WithholdingAmountWithheldRateProperty.Name) OrElse
                propertyName.Equals(_WithholdingAmountWithheldMinimumThresholdProperty.Name) OrElse
                propertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name)) Then

                Return False
            End If

            ' In the same way, the voluntary rate and thresholds stay read-only until
            ' VoluntaryAmountWithheldUsed is set.
            If Not VoluntaryAmountWithheldUsed AndAlso
               (propertyName.Equals(_VoluntaryAmountWithheldRateProperty.Name) OrElse
                propertyName.Equals(_VoluntaryAmountWithheldMinimumThresholdProperty.Name) OrElse
                propertyName.Equals(_VoluntaryAmountWithheldMaximumThresholdProperty.Name)) Then


                Return False
            End If

            ' A tax code fixes the status at Taxable through TaxCodeChanged, so the status is
            ' editable only while TaxCodeId is zero.
            If propertyName.Equals(_TaxStatusProperty.Name) Then
                If TaxCodeId <> 0 Then
                    Return False
                End If
            End If
            ' The purchase location is tied to the inventory ledger maintenance licence right.
            If propertyName.Equals(_PurchaseLocationIdProperty.Name) Then
                If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                    Return False
                End If
            End If


            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Maps a change inside a child object to the parent property that owns it. The parent then
        ''' raises change for that property and its rules re-run. The base call afterwards
        ''' propagates the child-changed event as usual.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            If TypeOf (e.ChildObject) Is ContactList OrElse TypeOf (e.ChildObject) Is Contact Then
                PropertyHasChanged(_ContactsProperty.Name)
            ElseIf TypeOf (e.ChildObject) Is Address Then
                ' The Address child does not indicate whether it is the physical or the postal
                ' one, so both properties are raised.
                PropertyHasChanged(_PhysicalAddressProperty.Name)
                PropertyHasChanged(_PostalAddressProperty.Name)
            ElseIf TypeOf (e.ChildObject) Is BankAccount Then
                PropertyHasChanged(_BankProperty.Name)
            ElseIf TypeOf (e.ChildObject) Is TransactionDocumentOptionList OrElse _
                    TypeOf (e.ChildObject) Is TransactionDocumentOption Then
                ' Document options have no property of their own to raise. Instead, every contact
                ' is asked to re-evaluate its document option rule against the changed options.
                Contacts.ToList().ForEach(Sub(obj) obj.RefreshDocumentOptionRule())
            ElseIf (e.ChildObject.GetType() Is GetType(SupplierDeliveryMethod) OrElse e.ChildObject.GetType() Is GetType(SupplierDeliveryMethodList)) Then
                PropertyHasChanged(_SupplierDeliveryMethodsProperty.Name)
            End If
            MyBase.OnChildChanged(e)
        End Sub

#End Region

#Region "Validation"

        ''' <summary>
        ''' Rules registered with priority 5 are ordered after the default-priority rules on the
        ''' same property. AddDependentProperty makes a change to the first property also re-check
        ''' the second property's rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Code is checked against other rows of [cr].[Supplier]. The table, the code column
            ' and the key column are named in the arguments, with priority 5.
            ValidationRules.AddRule(
                Of Object, CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf CommonRules.NoDuplicatesAllowed,
                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cr].[Supplier]",
                "Code", "SupplierId", Nothing), 5)
            ' IsAutomaticUpdated is attached to IsAutomatic but rewrites Code rather than
            ' reporting a broken rule.
            ValidationRules.AddRule(Of Supplier)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
            ' Both tax number rules are typed to ISupplierRules, so they see this object through
            ' that interface, including its trimmed TaxNumber.
            ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.NoABNWarning, _TaxNumberProperty, 5)

            ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.ValidSupplierGroup, _GroupProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplierAnalysisCode, _AnalysisCodeIdProperty)
            ValidationRules.AddRule(Of ISupplierRules)(AddressOf CommonRules.CheckTaxNumber, _TaxNumberProperty, 5)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplierTradingTerm, _TradingTermsProperty)
            ' CountPrimaryContacts re-runs whenever OnChildChanged raises Contacts after a change
            ' to the list or one of its contacts.
            ValidationRules.AddRule(AddressOf CommonRules.CountPrimaryContacts, _ContactsProperty, 5)
            ValidationRules.AddRule(AddressOf CommonRules.DocumentFolderIsOnNetwork, _DocumentFolderProperty, 5)

            ' One ThresholdInRange method serves both maximum thresholds by branching on
            ' e.PropertyName. Through the dependent links, changing either minimum re-runs the
            ' check on its maximum.
            ValidationRules.AddRule(Of Supplier)(AddressOf ThresholdInRange, _WithholdingAmountWithheldMaximumThresholdProperty)
            ValidationRules.AddDependentProperty(_WithholdingAmountWithheldMinimumThresholdProperty, _WithholdingAmountWithheldMaximumThresholdProperty)
            ValidationRules.AddRule(Of Supplier)(AddressOf ThresholdInRange, _VoluntaryAmountWithheldMaximumThresholdProperty)
            ValidationRules.AddDependentProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, _VoluntaryAmountWithheldMaximumThresholdProperty)

            ValidationRules.AddRule(Of Supplier)(AddressOf TaxCodeChanged, _TaxCodeProperty) 'make sure this rule is run before the CommonRules.ValidTaxCode rule
            ' By the time ValidTaxCode runs, TaxCodeChanged has already set TaxStatus to Taxable
            ' for a non-zero code.
            ValidationRules.AddRule(AddressOf CommonRules.ValidTaxCode, _TaxCodeProperty)

            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplierSortCode, _SortCodeIdProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidLocation, _PurchaseLocationIdProperty)
            ' The tax number rules depend on TaxStatus, so any status change re-runs them on
            ' TaxNumber.
            ValidationRules.AddDependentProperty(_TaxStatusProperty, _TaxNumberProperty)
            ' HeadOfficeId gets both the shared ValidSupplier rule, at priority 5, and the local
            ' CheckHeadOfficeIsValid rule for the branch-specific conditions.
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplier, _HeadOfficeIdProperty, 5)
            ValidationRules.AddRule(Of Supplier)(AddressOf CheckHeadOfficeIsValid, _HeadOfficeIdProperty)

            ValidationRules.AddRule(Of Supplier)(AddressOf MinimumFreeFreightOrderIsValid, _MinimumFreeFreightOrderProperty)
            ValidationRules.AddRule(Of Supplier)(AddressOf MinimumOrderChanged, _MinimumOrderProperty)
            ' Without this link, raising MinimumOrder would leave a now-invalid free-freight value
            ' unchecked until it was edited itself.
            ValidationRules.AddDependentProperty(_MinimumOrderProperty, _MinimumFreeFreightOrderProperty)

        End Sub

        ''' <summary>
        ''' Acts only on a genuine property change of a supplier that is still new; on fetch, or
        ''' once saved, Code is left alone. Switching on puts the placeholder into Code. Switching
        ''' off clears Code only if it still holds the placeholder, so a code the user typed
        ''' survives. Code's rules are then re-run explicitly because LoadProperty does not trigger
        ''' them. The rule always returns True.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                If target.IsNew() Then
                    If target.IsAutomatic Then
                        target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText())
                    Else
                        If (target.Code.Equals(TransactionAutoNumber.GetDefaultText())) Then
                            target.LoadProperty(_CodeProperty, String.Empty)
                        End If
                    End If
                    target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
                End If
            End If
            Return True
        End Function

        Private Shared Function CheckHeadOfficeIsValid(
            target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            ' A HeadOfficeId of zero, meaning no head office, skips every check.
            If target.HeadOfficeId > 0 Then
                ' HeadOffice is the ISupplierRules alias for HeadOfficeId, so this rejects a
                ' supplier naming itself as its head office.
                If target.HeadOffice = target.Id Then
                    e.Description = "Supplier and Head Office cannot be the same."
                    Return False
                End If

                ' Only one level of branching is allowed: the chosen head office must not itself
                ' have a head office. For example, if supplier 40 has head office 12, supplier 55
                ' cannot choose 40 as its head office.
                If target.HeadOfficeDetails.HeadOffice <> 0 Then
                    e.Description = "Head Office is already set up as a Branch Office Supplier."
                    Return False
                End If

                ' The branch and its head office must share a currency. Each side's currency is
                ' taken from its supplier group.
                If target.GroupDetails.Currency.Id <> target.HeadOfficeDetails.Group.Currency.Id Then
                    e.Description = "Supplier and Head office cannot be of a different currency"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' A zero maximum means no maximum; otherwise the maximum must be at least the minimum. For
        ''' example, with a minimum of 500, a maximum of 200 fails, 500 passes because equality is
        ''' allowed, and 0 passes.
        ''' </summary>
        Private Shared Function ThresholdInRange(target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            If e.PropertyName.Equals(_WithholdingAmountWithheldMaximumThresholdProperty.Name) Then
                If target.WithholdingAmountWithheldMaximumThreshold <> Decimal.Zero AndAlso _
                    target.WithholdingAmountWithheldMaximumThreshold < target.WithholdingAmountWithheldMinimumThreshold Then

                    e.Description = "Withholding amount withheld maximum threshhold cannot be less than its minimum threshhold"
                    Return False
                End If
            ElseIf e.PropertyName.Equals(_VoluntaryAmountWithheldMaximumThresholdProperty.Name) Then
                If target.VoluntaryAmountWithheldMaximumThreshold <> Decimal.Zero AndAlso _
                    target.VoluntaryAmountWithheldMaximumThreshold < target.VoluntaryAmountWithheldMinimumThreshold Then

                    e.Description = "Voluntary amount withheld maximum threshhold cannot be less than its minimum threshhold"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs only on a genuine change. A non-zero tax code forces TaxStatus to Taxable through
        ''' LoadProperty, so TaxStatus is not marked dirty and its own rules do not run. Choosing
        ''' zero leaves the existing status in place.
        ''' </summary>
        Private Shared Function TaxCodeChanged(target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                If target.TaxCodeId <> 0 Then
                    target.LoadProperty(_TaxStatusProperty, SupplierTaxStatus.Taxable)
                End If
            End If

            Return True
        End Function


        ''' <summary>
        ''' Checked only on a genuine change, so fetched data is not re-judged. With a MinimumOrder
        ''' of 100, a free-freight value of 0 or 100 passes, and 80 fails.
        ''' </summary>
        Private Shared Function MinimumFreeFreightOrderIsValid(target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                If (target.MinimumFreeFreightOrder = 0 OrElse target.MinimumFreeFreightOrder >= target.MinimumOrder) Then Return True

                e.Description = "Minimum free freight order must be greater than or equal to minimum order"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Rather than failing, raising MinimumOrder above a non-zero free-freight order pulls the
        ''' free-freight order up to match. For example, with a free-freight order of 150 and
        ''' MinimumOrder set to 200, the free-freight order becomes 200. SetProperty is used so the
        ''' change is tracked and its rules run. A free-freight order of zero is never touched.
        ''' </summary>
        Private Shared Function MinimumOrderChanged(target As Supplier, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.PropertyHasChanged Then
                If target.MinimumFreeFreightOrder <> 0 AndAlso target.MinimumOrder > target.MinimumFreeFreightOrder Then target.SetProperty(_MinimumFreeFreightOrderProperty, target.MinimumOrder)
            End If

            Return True
        End Function

#End Region

#Region "Creation"

        ''' <summary>
        ''' The private constructor leaves creation to the data portal factory methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves the SupplierId for the given code, then loads through the id-based GetObject,
        ''' which takes two database round trips. When the lookup yields no value,
        ''' DoesNotExistException is thrown.
        ''' </summary>
        Public Overloads Shared Function GetObject(code As String) As Supplier
            Dim supplierId = ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                              "SupplierId",
                              "[cr].[Supplier]",
                              "Code"),
                "@Code", code)

            If supplierId.HasValue Then
                Return GetObject(supplierId.Value)
            Else
                Throw New DoesNotExistException(GetType(Supplier))
            End If
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' The Id is assigned before anything else because the child objects loaded below are
            ' keyed by it.
            LoadProperty(_IdProperty, GetNextId())
            ' With automatic numbering, the new supplier starts with the placeholder text and
            ' IsAutomatic True. Otherwise Code and IsAutomatic keep their defaults.
            If UseAutomaticNumbering Then
                LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' The physical and postal addresses are two Address children keyed by the same Id and
            ' told apart only by AddressType.
            LoadProperty(_PhysicalAddressProperty, Address.GetObject(Id, AddressType.Physical))
            LoadProperty(_PostalAddressProperty, Address.GetObject(Id, AddressType.Postal))
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_AccountingMethodProperty, AccountingMethod.OpenItem)
            LoadProperty(_TradingTermsProperty, Defaults.CR.TradingTerm)
            LoadProperty(_PromptPaymentDiscountProperty, Defaults.CR.PromptPaymentDiscount)
            LoadProperty(_PromptPaymentTextProperty, Defaults.CR.PromptPaymentText)

            LoadProperty(_WithholdingAmountWithheldMethodProperty, Defaults.CR.WithholdingAmountWithheldMethod)

            ' The withholding rate and thresholds come from the defaults only when the default
            ' method is not None. Otherwise they keep their zero defaults and stay read-only
            ' through CanWriteProperty.
            If Not WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None Then
                LoadProperty(_WithholdingAmountWithheldRateProperty, Defaults.CR.WithholdingAmountWithheldRate)
                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, Defaults.CR.WithholdingAmountWithheldMinimumThreshold)
                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, Defaults.CR.WithholdingAmountWithheldMaximumThreshold)
            End If

            LoadProperty(_VoluntaryAmountWithheldUsedProperty, False)

            ' Extended properties and delivery methods are requested with key 0 here, while
            ' contacts, bank and addresses use the newly assigned Id.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(Supplier).Name, 0))
            LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Supplier, Id))
            LoadProperty(_BankProperty, BankAccount.GetObject(Id))
            LoadProperty(_TransactionDocumentOptionsProperty, TransactionDocumentOptionList.GetList(Me))
            LoadProperty(_SupplierDeliveryMethodsProperty, SupplierDeliveryMethodList.GetList(0))
            LoadProperty(_TaxStatusProperty, SupplierTaxStatus.Taxable)
            LoadProperty(_ReferenceNumberRequiredProperty, True)
            LoadProperty(_BlockInvoicePaymentsProperty, False)

            ' The base call comes last, after every default and child has been loaded.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads exactly one row by SupplierId into the registered properties with LoadProperty, so
        ''' the fetched object is not dirty. It then loads the child objects.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Supplier, Integer))
            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Command = con.Connection.CreateCommand
                    Command.CommandType = CommandType.Text
                    Command.CommandText = String.Format(
                        "SELECT * FROM {0} WHERE {1} = @SupplierId",
                        "[cr].[Supplier]",
                        "SupplierId")

                    Command.Parameters.AddWithValue("@SupplierId", criteria.Value)

                    Using rdr As New ExtendedSafeDataReader(Command.ExecuteReader)
                        If rdr.Read Then
                            With rdr
                                LoadProperty(_IdProperty, .GetInteger("SupplierId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                ' IsAutomatic is not read from the row; it reflects the current
                                ' numbering setting for this type at fetch time.
                                LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                                LoadProperty(_NameProperty, .GetString("Name"))
                                LoadProperty(_HeadOfficeIdProperty, .GetInteger("HeadOfficeId"))
                                LoadProperty(_TradingNameProperty, .GetString("TradingName"))
                                LoadProperty(_SortCodeIdProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_GroupProperty, .GetInteger("GroupId"))
                                LoadProperty(_CreditLimitProperty, .GetDecimal("CreditLimit"))
                                LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))

                                LoadProperty(_WebsiteProperty, .GetString("Website"))
                                LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                                LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                                LoadProperty(_FaxProperty, .GetString("Fax"))
                                LoadProperty(_EmailProperty, .GetString("Email"))
                                LoadProperty(_PromptPaymentDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                                LoadProperty(_PromptPaymentTextProperty, .GetString("PromptPaymentText"))
                                ' The stored integer ids are cast straight to the enums, so an
                                ' unknown number in the row becomes an undefined enum value rather
                                ' than an error.
                                LoadProperty(_AccountingMethodProperty, CType(.GetInteger("AccountingMethodId"), AccountingMethod))

                                ' LoadPropertyConvert converts the stored integer to the
                                ' SupplierTaxStatus type of the property.
                                LoadPropertyConvert(_TaxStatusProperty, .GetInteger("TaxStatusId"))
                                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                                LoadProperty(_WithholdingAmountWithheldMethodProperty, CType(.GetInteger("WithholdingMethodId"), WithholdingAmountWithheldMethod))
                                LoadProperty(_WithholdingAmountWithheldRateProperty, .GetDecimal("WithholdingRate"))
                                LoadProperty(_WithholdingAmountWithheldMinimumThresholdProperty, .GetDecimal("WithholdingMinimumThreshold"))
                                LoadProperty(_WithholdingAmountWithheldMaximumThresholdProperty, .GetDecimal("WithholdingMaximumThreshold"))

                                LoadProperty(_VoluntaryAmountWithheldUsedProperty, .GetBoolean("VoluntaryUsed"))
                                LoadProperty(_VoluntaryAmountWithheldRateProperty, .GetDecimal("VoluntaryRate"))
                                LoadProperty(_VoluntaryAmountWithheldMinimumThresholdProperty, .GetDecimal("VoluntaryMinimumThreshold"))
                                LoadProperty(_VoluntaryAmountWithheldMaximumThresholdProperty, .GetDecimal("VoluntaryMaximumThreshold"))

                                LoadProperty(_TradingTermsProperty, .GetInteger("TradingTermId"))
                                LoadProperty(_AnalysisCodeIdProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_PurchaseLocationIdProperty, .GetInteger("PurchaseLocationId"))
                                LoadProperty(_ReferenceNumberRequiredProperty, .GetBoolean("ReferenceNumberRequired"))
                                LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                                LoadProperty(_BlockInvoicePaymentsProperty, .GetBoolean("BlockInvoicePayments"))
                                LoadProperty(_MinimumOrderProperty, .GetDecimal("MinimumOrder"))
                                LoadProperty(_MinimumFreeFreightOrderProperty, .GetDecimal("MinimumFreeFreightOrder"))

                                ' The audit fields are plain fields rather than registered
                                ' properties, so they are assigned directly.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            ' A missing row raises DoesNotExistException, and no child objects are
                            ' loaded.
                            Throw New DoesNotExistException(Me.GetType())
                        End If
                    End Using
                End Using

                ' The children are loaded after the reader is disposed, while the company
                ' connection is still held.
                LoadProperty(_PhysicalAddressProperty, Address.GetObject(Id, AddressType.Physical))
                LoadProperty(_PostalAddressProperty, Address.GetObject(Id, AddressType.Postal))
                LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Supplier, Id))
                LoadProperty(_BankProperty, BankAccount.GetObject(Id))
                LoadProperty(_TransactionDocumentOptionsProperty, TransactionDocumentOptionList.GetList(Me))
                ' Unlike create, delivery methods and extended properties are fetched with the
                ' real Id.
                LoadProperty(_SupplierDeliveryMethodsProperty, SupplierDeliveryMethodList.GetList(Id))
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(Supplier).Name, Id))

                ' Only the TaxNumber rules are re-run after fetch, so tax-number warnings appear
                ' on a freshly loaded supplier.
                ValidationRules.CheckRules(_TaxNumberProperty.Name)
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, which calls the single merge procedure under a
        ''' TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Supplier, Integer))

            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the stored procedure runs, and both happen inside
                ' the method's TransactionScope.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using command = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[deleteSupplier]"
                    command.Parameters.AddWithValue("@SupplierId", criteria.Value)
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes the supplier through [cr].[mergeSupplier], then reads back the id and
        ''' modification time. It sets the audit fields, saves the children and writes an
        ''' application log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()
            ' Only an existing supplier being saved as inactive is checked, and the check happens
            ' before any write.
            If Not IsNew AndAlso Not IsActive Then
                InactiveDeleteRule.CanMakeRecordInactive(GetType(Supplier), Id, True)
            End If

            Using con = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[mergeSupplier]"

                    ' InputOutput lets the merge procedure return the SupplierId it used, which is
                    ' read back after execution.
                    Dim paramId = command.Parameters.AddWithValue("@SupplierId", Id)
                    paramId.Direction = ParameterDirection.InputOutput

                    ' The current local time goes in, and the procedure's value comes back to
                    ' become _LastModifiedDateTime.
                    Dim paramLastUpdatedOn = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    paramLastUpdatedOn.Direction = ParameterDirection.InputOutput

                    ' The real number is drawn only at the first save of an automatic supplier. It
                    ' must be loaded before @Code is added below, or the placeholder would be
                    ' written.
                    If IsAutomatic AndAlso IsNew Then
                        LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType()))
                    End If

                    With command.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Name", Name)
                        .AddWithValue("@TradingName", TradingName)
                        .AddWithValue("@HeadOfficeId", HeadOfficeId)
                        .AddWithValue("@SortCodeId", SortCodeId)
                        .AddWithValue("@IsActive", IsActive)
                        .AddWithValue("@GroupId", Group)
                        ' Math.Round on a Decimal with two digits uses round-half-to-even, so
                        ' 10.125 is sent as 10.12 and 10.135 as 10.14.
                        .AddWithValue("@CreditLimit", Math.Round(CreditLimit, 2))
                        .AddWithValue("@TaxNumber", TaxNumber)
                        .AddWithValue("@Remarks", Remarks)
                        .AddWithValue("@OutlookFolder", OutlookFolder)
                        .AddWithValue("@DocumentFolder", DocumentFolder)
                        .AddWithValue("@Website", Website)
                        .AddWithValue("@Telephone1", Telephone1)
                        .AddWithValue("@Telephone2", Telephone2)
                        .AddWithValue("@Fax", Fax)
                        .AddWithValue("@Email", Email)
                        .AddWithValue("@AccountingMethod", AccountingMethod)
                        .AddWithValue("@WithholdingMethod", Convert.ToInt32(WithholdingAmountWithheldMethod))
                        .AddWithValue("@WithholdingRate", WithholdingAmountWithheldRate)
                        .AddWithValue("@WithholdingMinimumThreshold", WithholdingAmountWithheldMinimumThreshold)
                        .AddWithValue("@WithholdingMaximumThreshold", WithholdingAmountWithheldMaximumThreshold)
                        .AddWithValue("@VoluntaryUsed", VoluntaryAmountWithheldUsed)
                        .AddWithValue("@VoluntaryRate", VoluntaryAmountWithheldRate)
                        .AddWithValue("@VoluntaryMinimumThreshold", VoluntaryAmountWithheldMinimumThreshold)
                        .AddWithValue("@VoluntaryMaximumThreshold", VoluntaryAmountWithheldMaximumThreshold)
                        .AddWithValue("@TradingTermId", TradingTerms)
                        .AddWithValue("@PromptPaymentDiscount", PromptPaymentDiscount)
                        .AddWithValue("@PromptPaymentText", PromptPaymentText)
                        .AddWithValue("@AnalysisCodeId", AnalysisCodeId)
                        .AddWithValue("@PurchaseLocationId", PurchaseLocationId)
                        .AddWithValue("@TaxStatusId", TaxStatus)
                        .AddWithValue("@TaxCodeId", TaxCodeId)
                        .AddWithValue("@ReferenceNumberRequired", ReferenceNumberRequired)
                        .AddWithValue("@DeliveryInstructions", DeliveryInstructions)
                        .AddWithValue("@BlockInvoicePayments", BlockInvoicePayments)
                        .AddWithValue("@MinimumOrder", MinimumOrder)
                        .AddWithValue("@MinimumFreeFreightOrder", MinimumFreeFreightOrder)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With


                    command.ExecuteNonQuery()
                    ' Output parameter values are available only after ExecuteNonQuery, so the Id
                    ' is reloaded from paramId here.
                    LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))

                    _LastModifiedDateTime = DirectCast(paramLastUpdatedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' Within this method IsNew still distinguishes an insert from an update. It is
                    ' used here for the creation audit fields and again for the log action.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The children are saved after the parent row exists, so they can reference
                    ' the saved Id, and within the same transaction scope.
                    FieldManager.UpdateChildren(Me)
                    ApplicationLog.WriteEntry(Id, [GetType](), If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region


#Region "ILockable"

        ''' <summary>
        ''' Lock descriptions for suppliers are always empty.
        ''' </summary>
        Private ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                Return String.Empty
            End Get
        End Property

#End Region

#Region "ISupplierRules"

#Region "Properties"

        ''' <summary>
        ''' These explicit implementations expose the supplier's values to the shared CommonRules
        ''' validators that are typed to ISupplierRules.
        ''' </summary>
        Private ReadOnly Property ISupplierRules_Id() As Integer Implements ISupplierRules.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ISupplierRules_Code As String Implements ISupplierRules.Code
            Get
                Return Me.Code
            End Get
        End Property

        Private ReadOnly Property ISupplierRules_TaxNumber As String Implements ISupplierRules.TaxNumber
            Get
                ' The rules receive the tax number trimmed of surrounding spaces, while the stored
                ' property keeps whatever was entered.
                Return Me.TaxNumber.Trim()
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the BankAccount child, so it depends on the child loaded in create or
        ''' fetch.
        ''' </summary>
        Public ReadOnly Property BankBranchNumber As String Implements ISupplierRules.BankBranchNumber
            Get
                Return Me.Bank.BankBranchNumber
            End Get
        End Property

        Private ReadOnly Property ISupplierRules_TaxStatus As SupplierTaxStatus Implements ISupplierRules.TaxStatus
            Get
                Return Me.TaxStatus
            End Get
        End Property

        ''' <summary>
        ''' This and the following address members simply read through to the physical or postal
        ''' Address child.
        ''' </summary>
        Public ReadOnly Property PhysicalCountry As String Implements ISupplierRules.PhysicalCountry
            Get
                Return Me.PhysicalAddress.Country
            End Get
        End Property

        Public ReadOnly Property PhysicalPostCode As String Implements ISupplierRules.PhysicalPostCode
            Get
                Return Me.PhysicalAddress.PostCode
            End Get
        End Property

        Public ReadOnly Property PhysicalState As String Implements ISupplierRules.PhysicalState
            Get
                Return Me.PhysicalAddress.State
            End Get
        End Property

        Public ReadOnly Property PhysicalStreet As String Implements ISupplierRules.PhysicalStreet
            Get
                Return Me.PhysicalAddress.Street
            End Get
        End Property

        Public ReadOnly Property PhysicalSuburb As String Implements ISupplierRules.PhysicalSuburb
            Get
                Return Me.PhysicalAddress.Suburb
            End Get
        End Property

        Public ReadOnly Property PostalCountry As String Implements ISupplierRules.PostalCountry
            Get
                Return Me.PostalAddress.Country
            End Get
        End Property

        Public ReadOnly Property PostalPostCode As String Implements ISupplierRules.PostalPostCode
            Get
                Return Me.PostalAddress.PostCode
            End Get
        End Property

        Public ReadOnly Property PostalState As String Implements ISupplierRules.PostalState
            Get
                Return Me.PostalAddress.State
            End Get
        End Property

        Public ReadOnly Property PostalStreet As String Implements ISupplierRules.PostalStreet
            Get
                Return Me.PostalAddress.Street
            End Get
        End Property

        Public ReadOnly Property PostalSuburb As String Implements ISupplierRules.PostalSuburb
            Get
                Return Me.PostalAddress.Suburb
            End Get
        End Property

        Private ReadOnly Property ISupplierRules_IsActive() As Boolean Implements ISupplierRules.IsActive
            Get
                Return Me.IsActive
            End Get
        End Property

        ''' <summary>
        ''' Caches the detail object and reloads it only when the cached object's Id no longer
        ''' matches AnalysisCodeId. For example, with id 3 cached and AnalysisCodeId changed to 7,
        ''' the next read fetches the details for 7.
        ''' </summary>
        Private ReadOnly Property AnalysisCodeDetails As AnalysisCodeDetailInfo Implements ISupplierRules.AnalysisCodeDetails
            Get
                If (FieldManager.FieldExists(_AnalysisCodeDetails) = False OrElse
                        ReadProperty(_AnalysisCodeDetails).Id <> Me.AnalysisCodeId) Then
                    LoadProperty(_AnalysisCodeDetails, AnalysisCodeDetailInfo.GetObject(AnalysisCodeId))
                End If

                Return GetProperty(_AnalysisCodeDetails)
            End Get
        End Property

        Private ReadOnly Property PurchaseLocationDetails As LocationDetailInfo Implements ISupplierRules.PurchaseLocationDetails
            Get
                ' Uses the same cache-and-compare scheme as AnalysisCodeDetails, keyed by
                ' PurchaseLocationId.
                If (FieldManager.FieldExists(_PurchaseLocationDetails) = False OrElse
                        ReadProperty(_PurchaseLocationDetails).Id <> Me.PurchaseLocationId) Then
                    LoadProperty(_PurchaseLocationDetails, LocationDetailInfo.GetObject(PurchaseLocationId))
                End If

                Return GetProperty(_PurchaseLocationDetails)
            End Get
        End Property

        Public ReadOnly Property GroupDetails As SupplierGroupDetailInfo Implements ISupplierRules.GroupDetails
            Get
                ' Uses the same scheme keyed by Group; CheckHeadOfficeIsValid relies on it for
                ' this supplier's currency.
                If (FieldManager.FieldExists(_GroupDetails) = False OrElse
                        ReadProperty(_GroupDetails).Id <> Me.Group) Then
                    LoadProperty(_GroupDetails, SupplierGroupDetailInfo.GetObject(Me.Group))
                End If

                Return GetProperty(_GroupDetails)
            End Get
        End Property

        Private ReadOnly Property TaxCodeDetails As TaxCodeDetailInfo Implements ISupplierRules.TaxCodeDetails
            Get
                ' Uses the same scheme keyed by TaxCodeId.
                If (FieldManager.FieldExists(_TaxCodeDetails) = False OrElse
                            ReadProperty(_TaxCodeDetails).Id <> TaxCodeId) Then
                    LoadProperty(_TaxCodeDetails, TaxCodeDetailInfo.GetObject(TaxCodeId))
                End If

                Return GetProperty(_TaxCodeDetails)

            End Get
        End Property


        ''' <summary>
        ''' HeadOffice is the ISupplierRules name for HeadOfficeId, and CheckHeadOfficeIsValid uses
        ''' it.
        ''' </summary>
        Public ReadOnly Property HeadOffice As Integer Implements ISupplierRules.HeadOffice
            Get
                Return Me.HeadOfficeId
            End Get
        End Property
#End Region

#End Region

#Region "ICloneAsNew"

        ''' <summary>
        ''' Clone a new object with no identity nor any child identity
        ''' and new sense of age
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            ' MarkNew comes first so that the next save inserts rather than updates. A fresh Id
            ' and either the placeholder code or an empty code follow. IsActive goes through
            ' SetProperty, so the change is tracked.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_CodeProperty, If(UseAutomaticNumbering, TransactionAutoNumber.GetDefaultText, String.Empty))
            SetProperty(_IsActiveProperty, True)

            ' Rules are checked in the OnFetch state, so the rules that act only on
            ' PropertyHasChanged leave the cloned values alone. These are IsAutomaticUpdated,
            ' TaxCodeChanged, MinimumFreeFreightOrderIsValid and MinimumOrderChanged.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

#Region "INotesExist"

        Private ReadOnly Property NotesExist As Boolean Implements INotesExist.NotesExist
            Get
                ' Nothing means not yet known. The query then answers whether this supplier's
                ' Notes column is non-null, and the answer is cached until ResetExistsStatus.
                If ReadProperty(_NotesExistsProperty).HasValue = False Then
                    LoadProperty(_NotesExistsProperty, ScalarCommand.RecordExists(
                                                                                         String.Format("SELECT NULL FROM {0} 
                                                                                        WHERE {1} = @Id 
                                                                                        AND {2} IS NOT NULL",
                                  "[cr].[Supplier]",
                                  "SupplierId", "Notes"), "@Id", Id))
                End If

                Return GetProperty(_NotesExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Sub ResetExistsStatus() Implements INotesExist.ResetExistsStatus
            ' Setting the flag back to Nothing makes the next read of NotesExist query the
            ' database again.
            LoadProperty(_NotesExistsProperty, Nothing)
        End Sub

#End Region

#Region "IRemindersExist"

        Private ReadOnly Property RemindersExist As Boolean Implements IRemindersExist.RemindersExist
            Get
                ' Nothing means not yet known. The query looks for any incomplete reminder row of
                ' the type it filters on whose ObjectId equals this Id, and the answer is cached
                ' until ResetExistStatus.
                If ReadProperty(_RemindersExistsProperty).HasValue = False Then
                    LoadProperty(_RemindersExistsProperty,
                        ScalarCommand.RecordExists(
                            String.Format(
                                "SELECT NULL FROM {0}
                                                                                             WHERE ({1} = 2)
                                                                                             AND ({2} = 0) 
                                                                                             AND {3} = @Id",
                                "[cm].[Reminder]",
                                "ReminderTypeId",
                                "IsComplete",
                                "ObjectId"),
                            "@Id", Id))
                End If

                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus
            ' Clearing the flag forces the next read of RemindersExist to query again.
            LoadProperty(_RemindersExistsProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
