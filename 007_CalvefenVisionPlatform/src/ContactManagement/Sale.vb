Option Explicit On
Option Strict On
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement
<Serializable()> _
Partial Public MustInherit Class Sale(Of T As Sale(Of T))
    Inherits CalvefenBusinessBase(Of T)
    Implements ILockableObject, IExtendedProperty, ICloneAsNew, IDocumentStoreList, IActivityStoreList, IAutoNoOverride, ICaseFileStoreList

    ''' <summary>
    ''' Each concrete subclass supplies its stage here. SaleLinksExist and CheckSaleLinkList pass it
    ''' to SaleLinkList.Exists, and OnFetch uses it to choose which extended property list to load,
    ''' so the value must be available before a fetch completes.
    ''' </summary>
    Public MustOverride ReadOnly Property StageType() As Enumerations.StageType

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Code is required and limited to 25 characters. AddBusinessRules also checks it for
    ''' duplicates in [crm].[Sale]. CanWriteProperty makes it read-only while IsAutomatic is True,
    ''' which lets the auto-number placeholder stand until save.
    ''' </summary>
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)
    <Required(), StringLength(25)> _
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    <Required(), StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Customer)
    Public Property Customer() As Integer
        Get
            Return GetProperty(_CustomerProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CustomerProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Territory)
    Public Property Territory() As Integer
        Get
            Return GetProperty(_TerritoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TerritoryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Industry)
    Public Property Industry() As Integer
        Get
            Return GetProperty(_IndustryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_IndustryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CampaignProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Campaign)
    Public Property Campaign() As Integer
        Get
            Return GetProperty(_CampaignProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CampaignProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The category, process and source ids get lead or opportunity defaults in OnCreate, depending
    ''' on the runtime type.
    ''' </summary>
    Private Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesCategory)
    <Required()> _
    Public Property SalesCategory() As Integer
        Get
            Return GetProperty(_SalesCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesCategoryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This field is Protected so derived stage classes can reach it. AddBusinessRules makes
    ''' LeadStage and OpportunityStage dependents of it, so changing the process re-runs their
    ''' rules.
    ''' </summary>
    Protected Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesProcess)
    <Required()> _
    Public Property SalesProcess() As Integer
        Get
            Return GetProperty(_SalesProcessProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesProcessProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesSource)
    <Required()> _
    Public Property SalesSource() As Integer
        Get
            Return GetProperty(_SalesSourceProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The lead stage is reset to 0 by CloneAsNew and is sent unchanged to the save procedure.
    ''' </summary>
    Protected Shared ReadOnly _LeadStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LeadStage)
    Public Property LeadStage() As Integer
        Get
            Return GetProperty(_LeadStageProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LeadStageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The opportunity stage can be filled automatically in OnInsertUpdate when a lead is converted
    ''' without a stage being chosen.
    ''' </summary>
    Protected Shared ReadOnly _OpportunityStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.OpportunityStage)
    Public Property OpportunityStage() As Integer
        Get
            Return GetProperty(_OpportunityStageProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_OpportunityStageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesRepresentative)
    Public Property SalesRepresentative() As Integer
        Get
            Return GetProperty(_SalesRepresentativeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesRepresentativeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The currency id drives CurrencyDetails and ExchangeRate, and so every base-currency value
    ''' below. CustomerChanged and CloneAsNew overwrite it with the customer group's currency.
    ''' </summary>
    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Currency)
    <Required()> _
    Public Property Currency() As Integer
        Get
            Return GetProperty(_CurrencyProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CurrencyProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Name)
    <Required(), StringLength(50)> _
    Public Property Name() As String
        Get
            Return GetProperty(_NameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TradingNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TradingName)
    <StringLength(75)> _
    Public Property TradingName() As String
        Get
            Return GetProperty(_TradingNameProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TradingNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Telephone)
    <StringLength(25)> _
    Public Property Telephone() As String
        Get
            Return GetProperty(_TelephoneProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TelephoneProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Mobile)
    <StringLength(25)> _
    Public Property Mobile() As String
        Get
            Return GetProperty(_MobileProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_MobileProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Email)
    <RegularExpression(RegExPatterns.Email), StringLength(100)> _
    Public Property Email() As String
        Get
            Return GetProperty(_EmailProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_EmailProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Website)
    <StringLength(100)> _
    Public Property Website() As String
        Get
            Return GetProperty(_WebsiteProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_WebsiteProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The address is a child object created in OnCreate or built from the fetch reader. It has no
    ''' setter; callers change it through the flat Physical* properties.
    ''' </summary>
    Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(p) p.PhysicalAddress)
    Public ReadOnly Property PhysicalAddress() As Address
        Get
            Return GetProperty(_PhysicalAddressProperty)
        End Get
    End Property

    ''' <summary>
    ''' The flat Physical* accessors forward to the child Address, so the save procedure and
    ''' CustomerChanged can work with plain strings. OnChildChanged raises change notifications
    ''' under these same names.
    ''' </summary>
    Public Property PhysicalStreet() As String
        Get
            Return PhysicalAddress.Street
        End Get
        Set(ByVal value As String)
            PhysicalAddress.Street = value
        End Set
    End Property

    Public Property PhysicalSuburb() As String
        Get
            Return PhysicalAddress.Suburb
        End Get
        Set(ByVal value As String)
            PhysicalAddress.Suburb = value
        End Set
    End Property

    Public Property PhysicalState() As String
        Get
            Return PhysicalAddress.State
        End Get
        Set(ByVal value As String)
            PhysicalAddress.State = value
        End Set
    End Property

    Public Property PhysicalPostCode() As String
        Get
            Return PhysicalAddress.PostCode
        End Get
        Set(ByVal value As String)
            PhysicalAddress.PostCode = value
        End Set
    End Property

    Public Property PhysicalCountry() As String
        Get
            Return PhysicalAddress.Country
        End Get
        Set(ByVal value As String)
            PhysicalAddress.Country = value
        End Set
    End Property

    ''' <summary>
    ''' The postal address follows the same pattern as the physical one and is backed by its own
    ''' child Address of type Postal.
    ''' </summary>
    Private Shared ReadOnly _PostalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(p) p.PostalAddress)
    Public ReadOnly Property PostalAddress() As Address
        Get
            Return GetProperty(_PostalAddressProperty)
        End Get
    End Property
    ''' <summary>
    ''' Like the Physical* accessors, these read and write the child Address directly. Changes reach
    ''' the parent through OnChildChanged, not through SetProperty.
    ''' </summary>
    Public Property PostalStreet() As String
        Get
            Return PostalAddress.Street
        End Get
        Set(ByVal value As String)
            PostalAddress.Street = value
        End Set
    End Property

    Public Property PostalSuburb() As String
        Get
            Return PostalAddress.Suburb
        End Get
        Set(ByVal value As String)
            PostalAddress.Suburb = value
        End Set
    End Property

    Public Property PostalState() As String
        Get
            Return PostalAddress.State
        End Get
        Set(ByVal value As String)
            PostalAddress.State = value
        End Set
    End Property

    Public Property PostalPostCode() As String
        Get
            Return PostalAddress.PostCode
        End Get
        Set(ByVal value As String)
            PostalAddress.PostCode = value
        End Set
    End Property

    Public Property PostalCountry() As String
        Get
            Return PostalAddress.Country
        End Get
        Set(ByVal value As String)
            PostalAddress.Country = value
        End Set
    End Property

    Private Shared ReadOnly _NumberOfEmployeesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.NumberOfEmployees)
    Public Property NumberOfEmployees() As Integer
        Get
            Return GetProperty(_NumberOfEmployeesProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_NumberOfEmployeesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The Range attribute holds Probability between 0 and 100. OnInsertUpdate can overwrite it
    ''' with the probability of the default opportunity stage when a lead converts.
    ''' </summary>
    Private Shared ReadOnly _ProbabilityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Probability)
    <Range(0.0R, 100.0R)> _
    Public Property Probability() As Decimal
        Get
            Return GetProperty(_ProbabilityProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ProbabilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The currency details are looked up in DetailInfoCache by the Currency id on every read.
    ''' Nothing is stored on the object, so a changed Currency is seen at once.
    ''' </summary>
    Public ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of CurrencyDetailInfo)(Currency)
        End Get
    End Property

    ''' <summary>
    ''' ExchangeRate is the BuyRate of the sale's own currency. Foreign amounts are divided by it to
    ''' convert them to the base currency.
    ''' </summary>
    Public ReadOnly Property ExchangeRate() As Decimal
        Get
            Return CurrencyDetails.BuyRate
        End Get
    End Property

    ''' <summary>
    ''' The base currency's Decimals value sets the rounding precision for BudgetValue,
    ''' EstimatedValue and ActualValue.
    ''' </summary>
    Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
        Get
            Return UserDefaultManager.GetManager.CM.Currency
        End Get
    End Property

    ''' <summary>
    ''' BudgetValue is derived, not stored. It is ForeignBudgetValue divided by ExchangeRate through
    ''' SafeDivide, then rounded to the base currency's decimals with midpoints away from zero. For
    ''' example, 1000 at a rate of 0.8 with 2 decimals gives 1250.00, and 100 at a rate of 3 gives
    ''' 33.33.
    ''' </summary>
    Public ReadOnly Property BudgetValue() As Decimal
        Get
            Return Decimal.Round(ForeignBudgetValue.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Only the foreign amount is kept as a field. Its base-currency value is recomputed from the
    ''' current exchange rate whenever it is read, including at save time.
    ''' </summary>
    Private Shared ReadOnly _ForeignBudgetValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignBudgetValue)
    Public Property ForeignBudgetValue() As Decimal
        Get
            Return GetProperty(_ForeignBudgetValueProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ForeignBudgetValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' EstimatedValue is converted and rounded the same way as BudgetValue. A result of 12.345 with
    ''' 2 decimals becomes 12.35, because midpoints round away from zero.
    ''' </summary>
    Public ReadOnly Property EstimatedValue() As Decimal
        Get
            Return Decimal.Round(ForeignEstimatedValue.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _ForeignEstimatedValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignEstimatedValue)
    Public Property ForeignEstimatedValue() As Decimal
        Get
            Return GetProperty(_ForeignEstimatedValueProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ForeignEstimatedValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' ActualValue is derived from ForeignActualValue in the same way. OnInsertUpdate sends both
    ''' figures to the database.
    ''' </summary>
    Public ReadOnly Property ActualValue() As Decimal
        Get
            Return Decimal.Round(ForeignActualValue.SafeDivide(ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private Shared ReadOnly _ForeignActualValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ForeignActualValue)
    Public Property ForeignActualValue() As Decimal
        Get
            Return GetProperty(_ForeignActualValueProperty)
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_ForeignActualValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The estimated completion date is optional. When it has no value, the save sends DBNull
    ''' rather than a default date.
    ''' </summary>
    Private Shared ReadOnly _EstimatedCompletionProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.EstimatedCompletion)
    Public Property EstimatedCompletion() As Date?
        Get
            Return GetProperty(_EstimatedCompletionProperty)
        End Get
        Set(ByVal value As Date?)
            SetProperty(_EstimatedCompletionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The four lifecycle dates (ClosedOn, ConvertedOn, WonOn, LostOn) have no public setters. They
    ''' come from the fetch row, or from the InputOutput parameters after a save, so the stored
    ''' procedure decides when they are stamped. CloneAsNew clears all four.
    ''' </summary>
    Protected Shared ReadOnly _ClosedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.ClosedOn)
    Public ReadOnly Property ClosedOn() As Date?
        Get
            Return GetProperty(_ClosedOnProperty)
        End Get
    End Property

    Protected Shared ReadOnly _ConvertedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.ConvertedOn)
    Public ReadOnly Property ConvertedOn() As Date?
        Get
            Return GetProperty(_ConvertedOnProperty)
        End Get
    End Property

    Protected Shared ReadOnly _WonOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.WonOn)
    Public ReadOnly Property WonOn() As Date?
        Get
            Return GetProperty(_WonOnProperty)
        End Get
    End Property

    Protected Shared ReadOnly _LostOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.LostOn)
    Public ReadOnly Property LostOn() As Date?
        Get
            Return GetProperty(_LostOnProperty)
        End Get
    End Property

    Private Shared ReadOnly _SalesOwnerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesOwner)
    Public Property SalesOwner() As Integer
        Get
            Return GetProperty(_SalesOwnerProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_SalesOwnerProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AssignedToProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AssignedTo)
    Public Property AssignedTo() As Integer
        Get
            Return GetProperty(_AssignedToProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AssignedToProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DetailsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Details)
    Public Property Details() As String
        Get
            Return GetProperty(_DetailsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DetailsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DetailsHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DetailsHTML)
    Public Property DetailsHTML() As String
        Get
            Return GetProperty(_DetailsHTMLProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DetailsHTMLProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The registered field is loaded at fetch, but this getter never reads it. It derives the
    ''' status from the date stamps each time it is called.
    ''' </summary>
    Protected Shared ReadOnly _OriginalStatusProperty As PropertyInfo(Of Enumerations.SaleStatus) = RegisterProperty(Of Enumerations.SaleStatus)(Function(p) p.OriginalStatus)
    Public ReadOnly Property OriginalStatus() As Enumerations.SaleStatus
        Get
            ' The checks run in a fixed order of precedence: won, then lost, then closed, then
            ' converted. For example, a sale with both ConvertedOn and WonOn set reports
            ' WonOpportunity. With no dates at all, only an object whose exact runtime type is
            ' Lead reports OpenLead; any other type reports OpenOpportunity.
            If Me.WonOn.HasValue Then
                Return Enumerations.SaleStatus.WonOpportunity
            ElseIf Me.LostOn.HasValue Then
                Return Enumerations.SaleStatus.LostOpportunity
            ElseIf Me.ClosedOn.HasValue Then
                Return Enumerations.SaleStatus.ClosedLead
            ElseIf Me.ConvertedOn.HasValue Then
                Return Enumerations.SaleStatus.OpenOpportunity
            ElseIf Me.GetType() Is GetType(Lead) Then
                Return Enumerations.SaleStatus.OpenLead
            Else
                Return Enumerations.SaleStatus.OpenOpportunity
            End If
        End Get
    End Property

    ''' <summary>
    ''' Status is the status the user wants. OnInsertUpdate compares it with OriginalStatus and
    ''' sends it to the database only when the two differ.
    ''' </summary>
    Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of Enumerations.SaleStatus) = RegisterProperty(Of Enumerations.SaleStatus)(Function(p) p.Status)
    Public Property Status() As Enumerations.SaleStatus
        Get
            Return GetProperty(_StatusProperty)
        End Get
        Set(ByVal value As Enumerations.SaleStatus)
            SetProperty(_StatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The customer details are read from DetailInfoCache by Customer id on each access.
    ''' CustomerChanged reads this property many times in one pass.
    ''' </summary>
    Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(Customer)
        End Get
    End Property

    ''' <summary>
    ''' SalesProcessDetails provides the stage list that OnInsertUpdate searches for a default
    ''' opportunity stage.
    ''' </summary>
    Public ReadOnly Property SalesProcessDetails() As SalesProcessDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of SalesProcessDetailInfo)(SalesProcess)
        End Get
    End Property

    ''' <summary>
    ''' Contacts are loaded lazily by sale id if the field is absent. OnCreate and OnFetch load them
    ''' up front, so the lazy branch only covers other paths.
    ''' </summary>
    Private Shared ReadOnly _ContactsProperty As PropertyInfo(Of ContactList) = RegisterProperty(Of ContactList)(Function(p) p.Contacts)
    Public ReadOnly Property Contacts() As ContactList
        Get
            If Not FieldManager.FieldExists(_ContactsProperty) Then
                LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Sale, Id))
            End If
            Return GetProperty(_ContactsProperty)
        End Get
    End Property

    ''' <summary>
    ''' This getter does not load anything itself. The list is loaded in OnCreate (by runtime type)
    ''' or OnFetch (by StageType), keyed by "Lead" or "Opportunity" and the sale id.
    ''' </summary>
    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties)
    Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
        Get
            Return GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property
    ''' <summary>
    ''' ExtendedProperties2 is never loaded in this class. Any code that saves a lead converting to
    ''' an opportunity needs it populated, because OnInsertUpdate calls CopyExtendedProperties on
    ''' it.
    ''' </summary>
    Protected Shared ReadOnly _ExtendedProperties2Property As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties2)
    Protected ReadOnly Property ExtendedProperties2() As ExtendedPropertyList
        Get
            Return GetProperty(_ExtendedProperties2Property)
        End Get
    End Property

    ''' <summary>
    ''' Documents are fetched once by id and runtime type. Later reads return the cached list
    ''' without refreshing it.
    ''' </summary>
    Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(p) p.Documents)
    Public ReadOnly Property Documents() As DocumentStoreList Implements IDocumentStoreList.Documents
        Get
            If Not FieldManager.FieldExists(_DocumentsProperty) Then
                LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType()))
            End If
            Return GetProperty(_DocumentsProperty)
        End Get
    End Property

    ''' <summary>
    ''' If the document list is already loaded, the answer comes from its contents; a Nothing list
    ''' counts as False. Otherwise a separate Exists query is run once and its result is cached in
    ''' its own field.
    ''' </summary>
    Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.DocumentsExist)
    Public ReadOnly Property DocumentsExist() As Boolean Implements IDocumentStoreList.DocumentsExist
        Get
            If FieldManager.FieldExists(_DocumentsProperty) Then
                Return If(Documents?.Any(), False)
            Else
                If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                    LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType()))
                End If
                Return ReadProperty(_DocumentsExistProperty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike Documents, every read after the first calls RefreshList. Each access therefore goes
    ''' back to the store for the current id and type.
    ''' </summary>
    Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(p) p.Activities)
    Public ReadOnly Property Activities() As ActivityStoreList Implements IActivityStoreList.Activities
        Get
            If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Id, Me.GetType()))
            Else
                GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType())
            End If
            Return GetProperty(_ActivitiesProperty)
        End Get
    End Property

    ''' <summary>
    ''' When the activity list is loaded, this check reads Activities, which itself refreshes the
    ''' list. Otherwise the cached result of a one-time Exists query is used.
    ''' </summary>
    Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.ActivitiesExist)
    Public ReadOnly Property ActivitiesExist() As Boolean Implements IActivityStoreList.ActivitiesExist
        Get
            If FieldManager.FieldExists(_ActivitiesProperty) Then
                Return If(Activities?.Any(), False)
            Else
                If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                    LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Id, Me.GetType()))
                End If
                Return ReadProperty(_ActivitiesExistProperty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Case files behave like Activities. The first read loads the list, and every later read
    ''' refreshes it.
    ''' </summary>
    Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(p) p.CaseFiles)
    Public ReadOnly Property CaseFiles() As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
        Get
            If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Id, Me.GetType()))
            Else
                GetProperty(_CaseFilesProperty).RefreshList(Id, Me.GetType())
            End If
            Return GetProperty(_CaseFilesProperty)
        End Get
    End Property

    ''' <summary>
    ''' CaseFilesExist mirrors ActivitiesExist. It uses the loaded, refreshed list when one exists,
    ''' and a cached Exists result otherwise.
    ''' </summary>
    Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.CaseFilesExist)
    Public ReadOnly Property CaseFilesExist() As Boolean Implements ICaseFileStoreList.CaseFilesExist
        Get
            If FieldManager.FieldExists(_CaseFilesProperty) Then
                Return If(CaseFiles?.Any(), False)
            Else
                If Not FieldManager.FieldExists(_CaseFilesExistProperty) Then
                    LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Id, Me.GetType()))
                End If
                Return ReadProperty(_CaseFilesExistProperty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sale links are fetched by id alone, without the type or stage filter that SaleLinksExist
    ''' applies.
    ''' </summary>
    Private Shared ReadOnly _SaleLinksProperty As PropertyInfo(Of SaleLinkList) = RegisterProperty(Of SaleLinkList)(Function(p) p.SaleLinks)
    Public ReadOnly Property SaleLinks() As SaleLinkList
        Get
            If Not FieldManager.FieldExists(_SaleLinksProperty) Then
                LoadProperty(_SaleLinksProperty, SaleLinkList.GetList(Id))
            End If
            Return GetProperty(_SaleLinksProperty)
        End Get
    End Property

    ''' <summary>
    ''' After a fetch, CheckSaleLinkList has already loaded this flag, so only new or cloned objects
    ''' run the Exists query here, filtered by StageType.
    ''' </summary>
    Private Shared ReadOnly _SaleLinksExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.SaleLinksExist)
    Public ReadOnly Property SaleLinksExist() As Boolean
        Get
            If FieldManager.FieldExists(_SaleLinksProperty) Then
                Return If(SaleLinks?.Any(), False)
            Else
                If Not FieldManager.FieldExists(_SaleLinksExistProperty) Then
                    LoadProperty(_SaleLinksExistProperty, SaleLinkList.Exists(Id, StageType))
                End If
                Return ReadProperty(_SaleLinksExistProperty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' This value is asked of TransactionAutoNumber for "Sale" on every call and is never cached. A
    ''' settings change therefore affects CanWriteProperty and the next fetch or clone.
    ''' </summary>
    Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
        Get
            Return TransactionAutoNumber.UseAutoGenerator("Sale")
        End Get
    End Property

    ''' <summary>
    ''' On fetch, IsAutomatic takes the current auto-numbering setting rather than a stored value.
    ''' Its rule, IsAutomaticUpdated, adjusts Code while the sale is new.
    ''' </summary>
    Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsAutomatic)
    Public Property IsAutomatic() As Boolean Implements Calvefen.Vision.Platform.Core.IAutoNoOverride.IsAutomatic
        Get
            Return GetProperty(_IsAutomaticProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IsAutomaticProperty, value)
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' MarkAsDirty forces the object dirty and raises a change for Details, so bindings and rules
    ''' react even when no property value actually changed.
    ''' </summary>
    Public Sub MarkAsDirty()
        Me.MarkDirty()
        Me.PropertyHasChanged(_DetailsProperty.Name)
    End Sub

    ''' <summary>
    ''' The child address rules are checked first, then the sale's own rules, so broken address
    ''' rules are current when the base check runs.
    ''' </summary>
    Public Overloads Overrides Sub CheckRules()
        Me.PhysicalAddress.CheckRules()
        Me.PostalAddress.CheckRules()
        MyBase.CheckRules()
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        'Code property must be read-only if IsAutomatic is true. 
        If propertyName.Equals("Code") AndAlso IsAutomatic Then Return False
        ' IsAutomatic is locked when auto numbering is off for sales. This stops a sale from being
        ' switched to automatic codes that would never be issued.
        If propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then Return False
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region " Validation Rules "

    ' Called automatically by CSLA .NET - maintain name and signature
    Protected Overrides Sub AddBusinessRules()
        ' The base rules are registered first; the sale-specific rules below are added after them.
        MyBase.AddBusinessRules()

        ' Error severity makes a duplicate Code block saving. The table, column and key-column
        ' names are passed to the shared rule as literals.
        ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[Sale]", "Code", "SaleId"), RuleSeverity.Error)
        ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.CheckUseOfDefaultText, New NoDuplicatesAllowedArgs(_CodeProperty, Me.GetType()))

        ' These two rules use the default severity, so unlike the warning rules below they can
        ' make the object invalid.
        ValidationRules.AddRule(Of T)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
        ValidationRules.AddRule(Of T)(AddressOf ValidCustomer, _CustomerProperty)

        ' The territory, industry and campaign checks are warnings. They show the problem without
        ' stopping a save.
        ValidationRules.AddRule(Of T)(AddressOf ValidTerritory, _TerritoryProperty, RuleSeverity.Warning)
        ValidationRules.AddRule(Of T)(AddressOf ValidIndustry, _IndustryProperty, RuleSeverity.Warning)
        ValidationRules.AddRule(Of T)(AddressOf ValidCampaign, _CampaignProperty, RuleSeverity.Warning)

        ValidationRules.AddRule(Of T)(AddressOf ValidSalesCategory, _SalesCategoryProperty, RuleSeverity.Warning)
        'When the process changes we need to reevaluate rules/data for LeadStage, OpportunityStage
        ValidationRules.AddRule(Of T)(AddressOf ValidSalesProcess, _SalesProcessProperty, RuleSeverity.Warning)
        ValidationRules.AddDependentProperty(_SalesProcessProperty, _LeadStageProperty)
        ValidationRules.AddDependentProperty(_SalesProcessProperty, _OpportunityStageProperty)

        ValidationRules.AddRule(Of T)(AddressOf ValidSalesSource, _SalesSourceProperty, RuleSeverity.Warning)
        ValidationRules.AddRule(Of T)(AddressOf ValidSalesRepresentative, _SalesRepresentativeProperty, RuleSeverity.Warning)
        'The value for currency is to be copied from the customer
        ValidationRules.AddRule(Of T)(AddressOf ValidCurrency, _CurrencyProperty, RuleSeverity.Warning)

        ' This warning-severity rule always returns True. It exists for its side effect of copying
        ' the customer's data whenever Customer changes.
        ValidationRules.AddRule(Of T)(AddressOf CustomerChanged, _CustomerProperty, RuleSeverity.Warning)
        ' OnChildChanged raises a change for Contacts whenever a contact or the list changes, so
        ' this rule re-runs on each contact edit.
        ValidationRules.AddRule(Of T)(AddressOf CountPrimaryContacts, _ContactsProperty)

        ValidationRules.AddRule(Of T)(AddressOf ValidAssignedTo, _AssignedToProperty, RuleSeverity.Warning)
        ValidationRules.AddRule(Of T)(AddressOf ValidSalesOwner, _SalesOwnerProperty, RuleSeverity.Warning)

    End Sub

    ''' <summary>
    ''' The rule does nothing unless RuleState is 0, and it always passes. For a new sale, switching
    ''' automatic on loads the placeholder into Code. Switching it off clears Code only if it still
    ''' holds the placeholder, so a code the user typed is kept. Existing sales are left untouched.
    ''' </summary>
    Private Shared Function IsAutomaticUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.RuleState <> 0 Then Return True

        If target.IsNew AndAlso target.IsAutomatic Then
            target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText())
        ElseIf target.IsNew Then
            If target.Code.Equals(TransactionAutoNumber.GetDefaultText()) Then
                target.LoadProperty(_CodeProperty, String.Empty)
            End If
        End If

        If target.IsNew Then
            ' LoadProperty does not run rules, so the Code rules are run explicitly afterwards.
            ' This keeps the duplicate and default-text checks in step with the new Code value.
            target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
        End If

        Return True
    End Function

    ''' <summary>
    ''' An id of 0 means no customer and always passes. Otherwise the cached record must be both
    ''' valid and active. The message is set before the result is returned, so it is ready if the
    ''' rule fails.
    ''' </summary>
    Public Shared Function ValidCustomer(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.Customer = 0 Then Return True
        Dim obj As CustomerDetailInfo = DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(target.Customer)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid AndAlso obj.Active
    End Function

    ''' <summary>
    ''' Territory only has to be a valid record. Unlike customer, currency or user, an inactive
    ''' territory passes.
    ''' </summary>
    Public Shared Function ValidTerritory(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.Territory = 0 Then Return True
        Dim obj As TerritoryDetailInfo = DetailInfoCache.GetCache.GetObject(Of TerritoryDetailInfo)(target.Territory)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid
    End Function

    ''' <summary>
    ''' Industry follows the same rule as territory: 0 passes, and any valid record passes whether
    ''' or not it is active.
    ''' </summary>
    Public Shared Function ValidIndustry(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.Industry = 0 Then Return True
        Dim obj As IndustryDetailInfo = DetailInfoCache.GetCache.GetObject(Of IndustryDetailInfo)(target.Industry)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid
    End Function
    
    ''' <summary>
    ''' The sales representative must be valid and active. CustomerChanged replaces this value, so
    ''' the rule runs again after a customer change.
    ''' </summary>
    Public Shared Function ValidSalesRepresentative(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.SalesRepresentative = 0 Then Return True
        Dim obj As SalesRepresentativeDetailInfo = DetailInfoCache.GetCache.GetObject(Of SalesRepresentativeDetailInfo)(target.SalesRepresentative)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid AndAlso obj.Active
    End Function

    ''' <summary>
    ''' The currency must be valid and active. It is usually set from the customer's group by
    ''' CustomerChanged or CloneAsNew.
    ''' </summary>
    Public Shared Function ValidCurrency(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.Currency = 0 Then Return True
        Dim obj As CurrencyDetailInfo = DetailInfoCache.GetCache.GetObject(Of CurrencyDetailInfo)(target.Currency)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid AndAlso obj.Active
    End Function

    ''' <summary>
    ''' The assignee is checked against the user cache. OnCreate sets it to the current user.
    ''' </summary>
    Public Shared Function ValidAssignedTo(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.AssignedTo = 0 Then Return True
        Dim obj As UserDetailInfo = DetailInfoCache.GetCache.GetObject(Of UserDetailInfo)(target.AssignedTo)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid AndAlso obj.Active
    End Function

    ''' <summary>
    ''' The sales owner is checked against the user cache in the same way, and also defaults to the
    ''' current user in OnCreate.
    ''' </summary>
    Public Shared Function ValidSalesOwner(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.SalesOwner = 0 Then Return True
        Dim obj As UserDetailInfo = DetailInfoCache.GetCache.GetObject(Of UserDetailInfo)(target.SalesOwner)
        e.Description = String.Format("Invalid {0}", e.PropertyName.ToFriendlyName())
        Return obj.IsValid AndAlso obj.Active
    End Function

    ''' <summary>
    ''' This rule does nothing unless RuleState is 0. Otherwise it overwrites the addresses, contact
    ''' fields, trading name, currency, industry, territory, website, sales representative and
    ''' contacts with the customer's values. Each assignment goes through a setter, so the rules on
    ''' those properties also run.
    ''' </summary>
    Private Shared Function CustomerChanged(ByVal target As T, ByVal e As RuleArgs) As Boolean
        If target.RuleState <> 0 Then Return True

        ' The address is copied field by field through the flat accessors, which writes into the
        ' existing child Address objects instead of replacing them.
        Dim physical As AddressDetailInfo = target.CustomerDetails.PhysicalAddress
        target.PhysicalStreet = physical.Street
        target.PhysicalSuburb = physical.Suburb
        target.PhysicalState = physical.State
        target.PhysicalPostCode = physical.PostCode
        target.PhysicalCountry = physical.Country

        Dim postal As AddressDetailInfo = target.CustomerDetails.PostalAddress
        target.PostalStreet = postal.Street
        target.PostalSuburb = postal.Suburb
        target.PostalState = postal.State
        target.PostalPostCode = postal.PostCode
        target.PostalCountry = postal.Country

        ' With a valid primary contact, Name becomes first and last name, trimmed; for example,
        ' "Ann" with an empty last name gives "Ann". Without one, the phones and email come from
        ' the customer record and Name is left as it was.
        If target.CustomerDetails.PrimaryContact.IsValid Then
            Dim primaryContact As ContactDetailInfo = target.CustomerDetails.PrimaryContact
            target.Name = String.Format("{0} {1}", primaryContact.FirstName, primaryContact.LastName).Trim()
            target.Telephone = primaryContact.Telephone
            target.Mobile = primaryContact.Mobile
            target.Email = primaryContact.Email
        Else
            target.Telephone = target.CustomerDetails.Telephone1
            target.Mobile = target.CustomerDetails.Telephone2
            target.Email = target.CustomerDetails.Email
        End If
        target.TradingName = target.CustomerDetails.TradingName
        ' The currency comes from the customer's group, not from the customer directly.
        target.Currency = target.CustomerDetails.Group.Currency.Id

        target.Industry = target.CustomerDetails.Industry
        target.Territory = target.CustomerDetails.Territory
        target.Website = target.CustomerDetails.WebSite

        'Reset the sales rep if customer changes
        target.SalesRepresentative = target.CustomerDetails.SalesRepresentative

        'Copy sale contacts from customer contacts
        Dim customerContacts As ContactList = ContactList.GetList(ContactList.ContactType.Customer, target.Customer)
        ' Clear runs only when contacts exist. The customer's contacts are then rebuilt as new
        ' Sale-type contacts with their fields copied one by one, so the customer's own records
        ' are never added to this list.
        If target.Contacts.Count > 0 Then target.Contacts.Clear()
        For Each c In customerContacts
            Dim newContact As Contact = Contact.NewObject(ContactList.ContactType.Sale)
            newContact.FirstName = c.FirstName
            newContact.LastName = c.LastName
            newContact.Mobile = c.Mobile
            newContact.Position = c.Position
            newContact.Email = c.Email
            newContact.Fax = c.Fax
            newContact.Salutation = c.Salutation
            newContact.Telephone = c.Telephone
            newContact.IsPrimary = c.IsPrimary
            target.Contacts.Add(newContact)
        Next
        Return True

    End Function

#End Region

    ''' <summary>
    ''' GetObject(String) looks up the SaleId for a Code with a parameterised scalar query and then
    ''' delegates to the id-based GetObject. A code with no matching row gives Nothing and throws
    ''' DoesNotExistException.
    ''' </summary>
    Public Shared Overloads Function GetObject(ByVal code As String) As T
        Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "SaleId", "[crm].[Sale]", "Code"), "@Code", code)
        If id.HasValue Then
            Return GetObject(id.Value)
        Else
            Throw New DoesNotExistException(GetType(Sale(Of T)))
        End If
    End Function

    ''' <summary>
    ''' A change to the contact list or to a single contact is reported as a change of Contacts,
    ''' which re-runs CountPrimaryContacts. An address change is reported under its flat name: the
    ''' Postal type plus "Suburb" gives "PostalSuburb". List-level events with no
    ''' PropertyChangedArgs are skipped.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
        If TypeOf e.ChildObject Is ContactList OrElse TypeOf e.ChildObject Is Contact Then PropertyHasChanged(_ContactsProperty.Name)
        If TypeOf e.ChildObject Is Address AndAlso e.PropertyChangedArgs IsNot Nothing Then
            PropertyHasChanged(String.Format("{0:g}{1}", DirectCast(e.ChildObject, Address).AddressType, e.PropertyChangedArgs.PropertyName))
        End If
        MyBase.OnChildChanged(e)
    End Sub

    Protected Overrides Sub DataPortal_Create()
        OnCreate()
    End Sub

#Region " Data Access "

    ''' <summary>
    ''' The criteria value is the sale id, which OnFetch passes to [crm].[getSale].
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))

        OnFetch(criteria.Value)

    End Sub

    ''' <summary>
    ''' Insert and update share OnInsertUpdate inside a TransactionScope. The auto number, the sale
    ''' row, the child updates and the log entry therefore commit or roll back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        OnInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        OnInsertUpdate()
    End Sub

    ''' <summary>
    ''' Delete runs in a TransactionScope as well; its work is done by OnDelete using the criteria's
    ''' id.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of T, Integer))
        OnDelete(criteria.Value)
    End Sub

    ''' <summary>
    ''' The id is loaded first because the contact list and the extended properties below are
    ''' fetched by it. The owner and assignee default to the current user, and both addresses start
    ''' empty.
    ''' </summary>
    Private Sub OnCreate()
        'Initialisations
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_SalesOwnerProperty, Principal.CurrentPrincipal().UserId)
        LoadProperty(_AssignedToProperty, Principal.CurrentPrincipal().UserId)
        LoadProperty(_PhysicalAddressProperty, Address.NewObject(Enumerations.AddressType.Physical))
        LoadProperty(_PostalAddressProperty, Address.NewObject(Enumerations.AddressType.Postal))
        LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Sale, Id))
        ' With auto numbering on, the sale starts with the placeholder text and IsAutomatic set.
        ' The real number is taken only when the sale is saved.
        If Me.UseAutomaticNumbering Then
            LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText())
            LoadProperty(_IsAutomaticProperty, True)
        End If
        'Set defaults
        If Me.GetType() Is GetType(Lead) Then 'ie we are creating a lead
            LoadProperty(_SalesCategoryProperty, Defaults.CRM.LeadSalesCategory)
            LoadProperty(_SalesSourceProperty, Defaults.CRM.LeadSalesSource)
            LoadProperty(_SalesProcessProperty, Defaults.CRM.LeadSalesProcess)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Lead", Id))
        Else
            'ie we are creating an opport
            LoadProperty(_SalesCategoryProperty, Defaults.CRM.OpportunitySalesCategory)
            LoadProperty(_SalesSourceProperty, Defaults.CRM.OpportunitySalesSource)
            LoadProperty(_SalesProcessProperty, Defaults.CRM.OpportunitySalesProcess)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Opportunity", Id))
        End If

        ' The base creation step runs only after every default above has been loaded.
        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' The Id parameter shadows the Id property within this method. The values loaded from the
    ''' reader replace it in the object.
    ''' </summary>
    Private Sub OnFetch(ByVal Id As Integer)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd = ctx.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getSale]"
                cmd.Parameters.AddWithValue("@SaleId", Id)

                'This reads the DataReader of the Child object in the OnFetch method of the DataPortal.
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    ' One row is expected. The row is read fully before anything else runs on the
                    ' connection.
                    If dr.Read() Then
                        LoadProperty(_IdProperty, dr.GetInteger("SaleId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        ' IsAutomatic reflects the current numbering setting, not a stored column.
                        LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                        LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
                        LoadProperty(_TerritoryProperty, dr.GetInteger("TerritoryId"))
                        LoadProperty(_IndustryProperty, dr.GetInteger("IndustryId"))
                        LoadProperty(_SalesCategoryProperty, dr.GetInteger("SalesCategoryId"))
                        LoadProperty(_SalesProcessProperty, dr.GetInteger("SalesProcessId"))
                        LoadProperty(_SalesSourceProperty, dr.GetInteger("SalesSourceId"))
                        LoadProperty(_LeadStageProperty, dr.GetInteger("LeadStageId"))
                        LoadProperty(_OpportunityStageProperty, dr.GetInteger("OpportunityStageId"))
                        LoadProperty(_SalesRepresentativeProperty, dr.GetInteger("SalesRepresentativeId"))
                        LoadProperty(_CurrencyProperty, dr.GetInteger("CurrencyId"))
                        LoadProperty(_SalesOwnerProperty, dr.GetInteger("SalesOwnerId"))
                        LoadProperty(_AssignedToProperty, dr.GetInteger("AssignedToId"))
                        LoadProperty(_CampaignProperty, dr.GetInteger("CampaignId"))
                        LoadProperty(_NameProperty, dr.GetString("Name"))
                        LoadProperty(_TradingNameProperty, dr.GetString("TradingName"))
                        LoadProperty(_TelephoneProperty, dr.GetString("Telephone"))
                        LoadProperty(_MobileProperty, dr.GetString("Mobile"))
                        LoadProperty(_EmailProperty, dr.GetString("Email"))
                        LoadProperty(_WebsiteProperty, dr.GetString("Website"))
                        ' Both addresses are built from the same reader row, using their address
                        ' type to select the columns.
                        LoadProperty(_PhysicalAddressProperty, Address.GetObject(dr, Enumerations.AddressType.Physical))
                        LoadProperty(_PostalAddressProperty, Address.GetObject(dr, Enumerations.AddressType.Postal))
                        LoadProperty(_NumberOfEmployeesProperty, dr.GetInteger("NumberOfEmployees"))
                        LoadProperty(_ForeignBudgetValueProperty, dr.GetDecimal("ForeignBudgetValue"))
                        LoadProperty(_ForeignEstimatedValueProperty, dr.GetDecimal("ForeignEstimatedValue"))
                        LoadProperty(_ForeignActualValueProperty, dr.GetDecimal("ForeignActualValue"))
                        LoadProperty(_ProbabilityProperty, dr.GetDecimal("Probability"))
                        LoadProperty(_DetailsProperty, dr.GetString("Details"))
                        LoadProperty(_DetailsHTMLProperty, dr.GetString("DetailsHTML"))
                        LoadProperty(_EstimatedCompletionProperty, dr.GetNullableDateTime("EstimatedCompletion"))
                        LoadProperty(_ClosedOnProperty, dr.GetNullableDateTime("ClosedOn"))
                        LoadProperty(_ConvertedOnProperty, dr.GetNullableDateTime("ConvertedOn"))
                        LoadProperty(_WonOnProperty, dr.GetNullableDateTime("WonOn"))
                        LoadProperty(_LostOnProperty, dr.GetNullableDateTime("LostOn"))
                        ' OriginalStatus is loaded only after all four date stamps, because its
                        ' getter derives the status from them.
                        LoadProperty(_OriginalStatusProperty, Me.OriginalStatus)
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                    Else

                        'This shouldn't occur, but if it does...............
                        Throw New DoesNotExistException(GetType(Lead))

                    End If

                End Using

            End Using

            ' The contacts, extended properties and link flag are loaded after the reader is
            ' disposed, but still inside the same connection manager scope.
            LoadProperty(_ContactsProperty, ContactList.GetList(ContactList.ContactType.Sale, Id))

            ' The list key comes from StageType here, while OnCreate decides by runtime type. Both
            ' produce "Lead" or "Opportunity".
            If Me.StageType = Enumerations.StageType.Lead Then
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(Lead).Name, Id))
            Else
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(Opportunity).Name, Id))
            End If

            ' Caching the link flag now means SaleLinksExist never queries again for a fetched
            ' sale.
            CheckSaleLinkList()

        End Using

    End Sub

    Private Sub OnInsertUpdate()

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' An existing sale is checked with InactiveDeleteRule.CanMakeRecordInactive before it
            ' is written; a new sale skips this check.
            If Not Me.IsNew Then
                Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(Lead), Id, True)
            End If

            ' The real number replaces the placeholder only for a new automatic sale, inside the
            ' transaction. A failed save therefore rolls the numbering call back with it.
            If Me.IsAutomatic AndAlso Me.IsNew Then LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext("Sale"))

            Using cmd = ctx.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[mergeSale]"

                ' @SaleId is InputOutput so the procedure can return the row id, which is read
                ' back after execution.
                Dim paramId = cmd.Parameters.AddWithValue("@SaleId", Id)
                paramId.Direction = ParameterDirection.InputOutput

                ' The procedure may return its own timestamp; that value becomes
                ' _LastModifiedDateTime.
                Dim paramLastModifiedOn = cmd.Parameters.AddWithValue("LastModifiedOn", Now())
                paramLastModifiedOn.Direction = ParameterDirection.InputOutput

                cmd.Parameters.AddWithValue("@Code", Code)
                cmd.Parameters.AddWithValue("@Description", Description)
                cmd.Parameters.AddWithValue("@CustomerId", Customer)
                cmd.Parameters.AddWithValue("@TerritoryId", Territory)
                cmd.Parameters.AddWithValue("@IndustryId", Industry)
                cmd.Parameters.AddWithValue("@CampaignId", Campaign)
                cmd.Parameters.AddWithValue("@SalesCategoryId", SalesCategory)
                cmd.Parameters.AddWithValue("@SalesProcessId", SalesProcess)
                cmd.Parameters.AddWithValue("@SalesSourceId", SalesSource)
                cmd.Parameters.AddWithValue("@LeadStageId", LeadStage)
                'We have this habit of saving sales, and it calls these procs many times, which results in the status
                'being altered on each subsequent insert/update rather than only when the status is changed. So the 
                'concept here is to ensure that once it's changed there is a proper database level trigger so it can't
                'be changed again
                cmd.Parameters.AddWithValue("@Status", IIf(Status = OriginalStatus, DBNull.Value, Status))
                    'Automatically setting OpportunityStage
                If Me.OriginalStatus = Enumerations.SaleStatus.OpenLead AndAlso Me.Status = Enumerations.SaleStatus.OpenOpportunity AndAlso Me.OpportunityStage = 0 Then
                    ' Example: stages in this process of type Opportunity with SortOrder 2 (id 14)
                    ' and 1 (id 9) give a default of 9, and Probability takes stage 9's value. If
                    ' no such stage exists, the stage stays 0 and Probability is unchanged. The
                    ' extended properties are copied either way.
                    Dim defaultStage As Integer = If(Me.SalesProcessDetails.SalesStages.
                        OrderBy(Function(o) o.SortOrder).Where(Function(obj) obj.SalesProcess = Me.SalesProcess AndAlso obj.StageType = Enumerations.StageType.Opportunity).FirstOrDefault?.Id, 0)
                    If defaultStage > 0 Then
                        LoadProperty(_OpportunityStageProperty, defaultStage)
                        LoadProperty(_ProbabilityProperty, Me.SalesProcessDetails.SalesStages.First(Function(obj) obj.SalesProcess = Me.SalesProcess AndAlso obj.Id = Me.OpportunityStage AndAlso obj.StageType = Enumerations.StageType.Opportunity).Probability)
                    End If

                    'Copy sales custom fields from old table
                    Me.ExtendedProperties2.CopyExtendedProperties(Me)
                End If
                ' The opportunity stage parameter is added only after the conversion block, so an
                ' automatically chosen stage is the one saved.
                cmd.Parameters.AddWithValue("@OpportunityStageId", OpportunityStage)
                cmd.Parameters.AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                cmd.Parameters.AddWithValue("@CurrencyId", Currency)
                cmd.Parameters.AddWithValue("@Name", Name)
                cmd.Parameters.AddWithValue("@TradingName", TradingName)
                cmd.Parameters.AddWithValue("@Telephone", Telephone)
                cmd.Parameters.AddWithValue("@Mobile", Mobile)
                cmd.Parameters.AddWithValue("@Email", Email)
                cmd.Parameters.AddWithValue("@Website", Website)

                cmd.Parameters.AddWithValue("@PhysicalStreet", PhysicalStreet)
                cmd.Parameters.AddWithValue("@PhysicalSuburb", PhysicalSuburb)
                cmd.Parameters.AddWithValue("@PhysicalState", PhysicalState)
                cmd.Parameters.AddWithValue("@PhysicalPostCode", PhysicalPostCode)
                cmd.Parameters.AddWithValue("@PhysicalCountry", PhysicalCountry)

                cmd.Parameters.AddWithValue("@PostalStreet", PostalStreet)
                cmd.Parameters.AddWithValue("@PostalSuburb", PostalSuburb)
                cmd.Parameters.AddWithValue("@PostalState", PostalState)
                cmd.Parameters.AddWithValue("@PostalPostCode", PostalPostCode)
                cmd.Parameters.AddWithValue("@PostalCountry", PostalCountry)

                cmd.Parameters.AddWithValue("@NumberOfEmployees", NumberOfEmployees)
                ' The base-currency amounts are computed at save time from the currency cache's
                ' current BuyRate and stored next to the foreign amounts.
                cmd.Parameters.AddWithValue("@BudgetValue", BudgetValue)
                cmd.Parameters.AddWithValue("@ForeignBudgetValue", ForeignBudgetValue)
                cmd.Parameters.AddWithValue("@EstimatedValue", EstimatedValue)
                cmd.Parameters.AddWithValue("@ForeignActualValue", ForeignActualValue)
                cmd.Parameters.AddWithValue("@ActualValue", ActualValue)
                cmd.Parameters.AddWithValue("@ForeignEstimatedValue", ForeignEstimatedValue)
                ' An empty date is passed as DBNull. IIf evaluates both branches, which is
                ' harmless here because GetValueOrDefault never throws.
                cmd.Parameters.AddWithValue("@EstimatedCompletion", IIf(EstimatedCompletion.HasValue, EstimatedCompletion.GetValueOrDefault(), DBNull.Value))
                ' The four date parameters are typed DateTime and made InputOutput. The procedure
                ' can then stamp or clear them, and the values are read back below.
                Dim paramClosedEndedOn = cmd.Parameters.AddWithValue("@ClosedOn", IIf(ClosedOn.HasValue, ClosedOn.GetValueOrDefault(), DBNull.Value))
                paramClosedEndedOn.SqlDbType = SqlDbType.DateTime
                paramClosedEndedOn.Direction = ParameterDirection.InputOutput
                Dim paramConvertedOn = cmd.Parameters.AddWithValue("@ConvertedOn", IIf(ConvertedOn.HasValue, ConvertedOn.GetValueOrDefault(), DBNull.Value))
                paramConvertedOn.SqlDbType = SqlDbType.DateTime
                paramConvertedOn.Direction = ParameterDirection.InputOutput
                Dim paramWonOn = cmd.Parameters.AddWithValue("@WonOn", IIf(WonOn.HasValue, WonOn.GetValueOrDefault(), DBNull.Value))
                paramWonOn.SqlDbType = SqlDbType.DateTime
                paramWonOn.Direction = ParameterDirection.InputOutput
                Dim paramLostOn = cmd.Parameters.AddWithValue("@LostOn", IIf(LostOn.HasValue, LostOn.GetValueOrDefault(), DBNull.Value))
                paramLostOn.SqlDbType = SqlDbType.DateTime
                paramLostOn.Direction = ParameterDirection.InputOutput
                cmd.Parameters.AddWithValue("@SalesOwnerId", SalesOwner)
                cmd.Parameters.AddWithValue("@AssignedToId", AssignedTo)
                ' The probability sent here may have been replaced by the default stage's value in
                ' the conversion block above.
                cmd.Parameters.AddWithValue("@Probability", Probability)
                cmd.Parameters.AddWithValue("@Details", Details)
                cmd.Parameters.AddWithValue("@DetailsHTML", DetailsHTML)
                cmd.Parameters.AddWithValue("LastModifiedBy", Principal.CurrentPrincipal().UserName)
                cmd.Parameters.AddWithValue("ApplicationKey", "<APPLICATION_KEY>")

                ' One call to the merge procedure covers both insert and update; the @SaleId value
                ' tells them apart.
                cmd.ExecuteNonQuery()

                ' The id is taken from whatever the procedure returned, so a new sale ends up with
                ' the stored row's id.
                LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))
                _LastModifiedDateTime = DirectCast(paramLastModifiedOn.Value, DateTime)
                _LastModifiedBy = Principal.CurrentPrincipal().UserName
                ' Each stamp is reloaded from its output value, and DBNull becomes an empty Date?.
                ' OriginalStatus then reflects any stamp the procedure set, for example WonOn when
                ' a win is saved.
                If Not IsDBNull(cmd.Parameters("@ClosedOn").Value) Then
                    LoadProperty(_ClosedOnProperty, Convert.ToDateTime(cmd.Parameters("@ClosedOn").Value))
                Else
                    LoadProperty(_ClosedOnProperty, New Date?())
                End If
                If Not IsDBNull(cmd.Parameters("@ConvertedOn").Value) Then
                    LoadProperty(_ConvertedOnProperty, Convert.ToDateTime(cmd.Parameters("@ConvertedOn").Value))
                Else
                    LoadProperty(_ConvertedOnProperty, New Date?())
                End If
                If Not IsDBNull(cmd.Parameters("@WonOn").Value) Then
                    LoadProperty(_WonOnProperty, Convert.ToDateTime(cmd.Parameters("@WonOn").Value))
                Else
                    LoadProperty(_WonOnProperty, New Date?())
                End If
                If Not IsDBNull(cmd.Parameters("@LostOn").Value) Then
                    LoadProperty(_LostOnProperty, Convert.ToDateTime(cmd.Parameters("@LostOn").Value))
                Else
                    LoadProperty(_LostOnProperty, New Date?())
                End If
                ' IsNew is still True here during an insert, so the creation audit fields copy the
                ' modification values only once.
                If IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                ' Child objects are saved after the parent row exists, within the same connection
                ' scope and transaction.
                Me.FieldManager.UpdateChildren(Me)

                ' The log action is chosen by IsNew, which still distinguishes an insert from an
                ' update at this point.
                ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, Enumerations.ApplicationLogAction.Insert, Enumerations.ApplicationLogAction.Update))

            End Using
        End Using

    End Sub

    Private Sub OnDelete(ByVal Id As Integer)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The delete is logged before the procedure runs, using the id from the criteria.
            ApplicationLog.WriteEntry(Id, Me.GetType(), Enumerations.ApplicationLogAction.Delete)

            Using cmd = ctx.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[deleteSale]"
                cmd.Parameters.AddWithValue("@SaleId", Id)

                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

#End Region

#End Region

#Region " Links "

    ''' <summary>
    ''' Records at fetch time whether the sale has links, so SaleLinksExist needs no further
    ''' query.
    ''' </summary>
    Private Sub CheckSaleLinkList()
        LoadProperty(_SaleLinksExistProperty, SaleLinkList.Exists(Id, StageType))
    End Sub

#End Region

#Region " ILockableObject Interface "

    ''' <summary>
    ''' These private members satisfy ILockableObject by forwarding to the public Id and
    ''' Description.
    ''' </summary>
    Private ReadOnly Property _Id() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property

    Private ReadOnly Property _Description() As String Implements ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property

#End Region

#Region " ICloneAsNew Interface "

    ''' <summary>
    ''' The clone is marked new and given a fresh id, and its Code is reset to the placeholder or
    ''' empty. Its currency is refreshed from the customer's group, and its date stamps and lead
    ''' stage are cleared, so OriginalStatus falls back to the type-based open status. All other
    ''' values, including customer and contacts, are kept.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

        MarkNew()
        SetProperty(_IdProperty, GetNextId())
        LoadProperty(_CodeProperty, If(Me.UseAutomaticNumbering, TransactionAutoNumber.GetDefaultText(), String.Empty))
        LoadProperty(_CurrencyProperty, Me.CustomerDetails.Group.Currency.Id)
        LoadProperty(_ConvertedOnProperty, Nothing)
        LoadProperty(_ClosedOnProperty, Nothing)
        LoadProperty(_LostOnProperty, Nothing)
        LoadProperty(_WonOnProperty, Nothing)
        LoadProperty(_LeadStageProperty, 0)
        ' The Code change is raised explicitly because LoadProperty does not run rules. This makes
        ' the duplicate and default-text checks re-run for the clone.
        PropertyHasChanged(_CodeProperty.Name)

    End Sub

#End Region

End Class

End Namespace
