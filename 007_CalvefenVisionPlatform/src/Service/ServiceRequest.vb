Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Data.SqlClient
Imports System.Text
Imports Csla
Imports Csla.Core
Imports Csla.Validation

Namespace Service
''' <summary>
''' Editable CSLA root object for one service request. Scalar values live in registered property
''' fields. Lookups such as customer, status and service item are read by id from
''' Core.DetailInfoCache on every access, so they always follow the current id. Business rules both
''' validate and cascade defaults into other fields. Persistence goes through the [sv] stored
''' procedures.
''' </summary>
<Serializable()>
Public NotInheritable Class ServiceRequest
  Inherits Core.CalvefenBusinessBase(Of ServiceRequest)
  Implements Core.ILockableObject, IExtendedProperty, Core.ICloneAsNew, Common.IPictureList, Common.IDocumentStoreList, ContactManagement.IActivityStoreList, ContactManagement.ICaseFileStoreList, Core.IAutoNoOverride

#Region "Properties"

#Region "ID"

  ''' <summary>
  ''' The Id can only be assigned through LoadProperty or SetProperty inside this class: in create,
  ''' fetch, after the merge procedure returns, and in CloneAsNew. Because it also implements
  ''' IExtendedProperty.ParentID, extended properties and the document, activity, case file and
  ''' picture lists are keyed by it.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
  Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property

#End Region

#Region "Service Request Number"

  ''' <summary>
  ''' While IsAutomatic is True, CanWriteProperty refuses writes to this property. The field then
  ''' holds TransactionAutoNumber's default text until DoInsertUpdate replaces it with the next real
  ''' number, which happens on insert only.
  ''' </summary>
  Private Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
  <Required()> _
  <StringLength(25)> _
  Public Property ServiceRequestNumber As String
    Get
      Return GetProperty(_ServiceRequestNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_ServiceRequestNumberProperty, value)
    End Set
  End Property

#End Region

  Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
  <Required()> _
  <StringLength(100)> _
  Public Property Description As String
    Get
      Return GetProperty(_DescriptionProperty)
    End Get
    Set(value As String)
      SetProperty(_DescriptionProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Any change runs TemplateValueChanged, which copies the template's non-empty defaults into
  ''' area, department, type, status, priority, issue and resolution.
  ''' </summary>
  Private Shared ReadOnly _RequestTemplateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestTemplate)
  Public Property RequestTemplate As Integer
    Get
      Return GetProperty(_RequestTemplateProperty)
    End Get
    Set(value As Integer)
      SetProperty(_RequestTemplateProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' The ReferenceRequired rule validates this property. Because of the dependent-property link
  ''' added in AddBusinessRules, that rule also runs again whenever Customer changes.
  ''' </summary>
  Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
  <StringLength(25)> _
  Public Property Reference As String
    Get
      Return GetProperty(_ReferenceProperty)
    End Get
    Set(value As String)
      SetProperty(_ReferenceProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' True for every status except one whose OpenStatus is Closed. DoInsertUpdate uses it to decide
  ''' whether the inactive-record rule must be consulted before an existing request is saved.
  ''' </summary>
  Public ReadOnly Property Active As Boolean
    Get
      Return Not StatusDetails.OpenStatus = OpenStatus.Closed
    End Get
  End Property

#Region "Service Item"

  ''' <summary>
  ''' CanWriteProperty locks this property once TransactionsExist is True. A change runs
  ''' ServiceItemChanged at priority 5, after the item's other rules. That rule copies the item's
  ''' customer, invoice customer, address and contact details onto the request.
  ''' </summary>
  Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItem)
  <[Required]()>
  Public Property ServiceItem As Integer
    Get
      Return GetProperty(_ServiceItemProperty)
    End Get
    Set(value As Integer)
      SetProperty(_ServiceItemProperty, value)
    End Set
  End Property

#End Region

#Region "Area"

  ''' <summary>
  ''' Area is not marked Required, unlike department, type, status and priority. DataPortal_Create
  ''' seeds it from Defaults.SV.RequestArea, and the ValidServiceArea rule checks it.
  ''' </summary>
  Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Area)
  Public Property Area As Integer
    Get
      Return GetProperty(_AreaProperty)
    End Get
    Set(value As Integer)
      SetProperty(_AreaProperty, value)
    End Set
  End Property

#End Region

#Region "Department"

  Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Department)
  <[Required]()>
  Public Property Department As Integer
    Get
      Return GetProperty(_DepartmentProperty)
    End Get
    Set(value As Integer)
      SetProperty(_DepartmentProperty, value)
    End Set
  End Property

#End Region

#Region "Request Type"

  Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestType)
  <[Required]()>
  Public Property RequestType As Integer
    Get
      Return GetProperty(_RequestTypeProperty)
    End Get
    Set(value As Integer)
      SetProperty(_RequestTypeProperty, value)
    End Set
  End Property

#End Region

#Region "Customer"

  ''' <summary>
  ''' CanWriteProperty makes this read-only whenever the selected service item carries its own
  ''' customer (Id &gt; 0); in that case ServiceItemChanged supplies the value. When it is writable,
  ''' CustomerChanged (priority 5) derives the invoice customer and contact numbers from it.
  ''' </summary>
  Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
  <[Required]()>
  Public Property Customer As Integer
    Get
      Return GetProperty(_CustomerProperty)
    End Get
    Set(value As Integer)
      SetProperty(_CustomerProperty, value)
    End Set
  End Property

#End Region

#Region "Invoice Customer"

  ''' <summary>
  ''' ValidInvoiceCustomer checks this at priority 1, but only while the request is new or this
  ''' field is dirty. An unchanged saved request is therefore never re-blocked by a later credit or
  ''' hold change.
  ''' </summary>
  Private Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.InvoiceCustomer)
  Public Property InvoiceCustomer As Integer
    Get
      Return GetProperty(_InvoiceCustomerProperty)
    End Get
    Set(value As Integer)
      SetProperty(_InvoiceCustomerProperty, value)
    End Set
  End Property

#End Region

#Region "Status"

  ''' <summary>
  ''' Status decides Active and whether ReferenceRequired applies. Both of them read
  ''' StatusDetails.OpenStatus for this id.
  ''' </summary>
  Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Status)
  <[Required]()>
  Public Property Status As Integer
    Get
      Return GetProperty(_StatusProperty)
    End Get
    Set(value As Integer)
      SetProperty(_StatusProperty, value)
    End Set
  End Property

#End Region

#Region "Priority"

  Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
  <[Required]()>
  Public Property Priority As Integer
    Get
      Return GetProperty(_PriorityProperty)
    End Get
    Set(value As Integer)
      SetProperty(_PriorityProperty, value)
    End Set
  End Property

#End Region

  Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
  Public Property Issue As String
    Get
      Return GetProperty(_IssueProperty)
    End Get
    Set(value As String)
      SetProperty(_IssueProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Resolution)
  Public Property Resolution As String
    Get
      Return GetProperty(_ResolutionProperty)
    End Get
    Set(value As String)
      SetProperty(_ResolutionProperty, value)
    End Set
  End Property

#Region "Contact Name"

  ''' <summary>
  ''' ContactName, Telephone, Mobile, Email and InvoiceCustomer stay read-only until
  ''' ServiceItemDetails resolves to a valid item (see CanWriteProperty).
  ''' </summary>
  Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)
  <StringLength(100)> _
  Public Property ContactName As String
    Get
      Return GetProperty(_ContactNameProperty)
    End Get
    Set(value As String)
      SetProperty(_ContactNameProperty, value)
    End Set
  End Property

#End Region

#Region "Address"

#Region "Address"

  ''' <summary>
  ''' This child object is created empty in DataPortal_Create and built from the same reader row in
  ''' fetch. Changes inside it reach this object through OnChildChanged. It is saved by
  ''' FieldManager.UpdateChildren after the merge procedure.
  ''' </summary>
  Private Shared ReadOnly _AddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(c) c.Address)
  Public ReadOnly Property Address As Address
    Get
      Return GetProperty(_AddressProperty)
    End Get
  End Property

#End Region

#Region "Street"

  ''' <summary>
  ''' Street, Suburb, State, PostCode and Country have no field of their own. They read and write
  ''' straight through to the Address child, so they need Address to be loaded. Their dirty state
  ''' and rules belong to Address and surface here only via OnChildChanged.
  ''' </summary>
  Public Property Street As String
    Get
      Return Address.Street
    End Get
    Set(value As String)
      Address.Street = value
    End Set
  End Property

#End Region

#Region "Suburb"

  Public Property Suburb As String
    Get
      Return Address.Suburb
    End Get
    Set(value As String)
      Address.Suburb = value
    End Set
  End Property

#End Region

#Region "State"

  Public Property State As String
    Get
      Return Address.State
    End Get
    Set(value As String)
      Address.State = value
    End Set
  End Property

#End Region

#Region "Postcode"

  Public Property PostCode As String
    Get
      Return Address.PostCode
    End Get
    Set(value As String)
      Address.PostCode = value
    End Set
  End Property

#End Region

#Region "Country"

  Public Property Country As String
    Get
      Return Address.Country
    End Get
    Set(value As String)
      Address.Country = value
    End Set
  End Property

#End Region

#End Region

#Region "Telephone"

  Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
  <StringLength(25)> _
  Public Property Telephone As String
    Get
      Return GetProperty(_TelephoneProperty)
    End Get
    Set(value As String)
      SetProperty(_TelephoneProperty, value)
    End Set
  End Property

#End Region

#Region "Mobile"

  Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
  <StringLength(25)> _
  Public Property Mobile As String
    Get
      Return GetProperty(_MobileProperty)
    End Get
    Set(value As String)
      SetProperty(_MobileProperty, value)
    End Set
  End Property

#End Region

#Region "Email"

  Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
  <StringLength(255)>
  <RegularExpression(RegExPatterns.Email)>
  Public Property Email As String
    Get
      Return GetProperty(_EmailProperty)
    End Get
    Set(value As String)
      SetProperty(_EmailProperty, value)
    End Set
  End Property

#End Region

  Private Shared ReadOnly _EstimatedChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EstimatedCharge)
  Public Property EstimatedCharge As Decimal
    Get
      Return GetProperty(_EstimatedChargeProperty)
    End Get
    Set(value As Decimal)
      SetProperty(_EstimatedChargeProperty, value)
    End Set
  End Property

#Region "Logged On"

  ''' <summary>
  ''' Stamped with the local Date.Now in DataPortal_Create and again in CloneAsNew.
  ''' </summary>
  Private Shared ReadOnly _LoggedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LoggedOn)
  Public Property LoggedOn As Date
    Get
      Return GetProperty(_LoggedOnProperty)
    End Get
    Set(value As Date)
      SetProperty(_LoggedOnProperty, value)
    End Set
  End Property

#End Region

#Region "Started On"

  ''' <summary>
  ''' A Nothing value is passed to the merge procedure as DBNull.Value.
  ''' </summary>
  Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartedOn)
  Public Property StartedOn As Date?
    Get
      Return GetProperty(_StartedOnProperty)
    End Get
    Set(value As Date?)
      SetProperty(_StartedOnProperty, value)
    End Set
  End Property

#End Region

#Region "Completed On"

  ''' <summary>
  ''' CompletedOn and CancelledOn exclude each other. For example, once CancelledOn has a value,
  ''' CanWriteProperty returns False for CompletedOn, and the reverse also holds. Clearing one makes
  ''' the other writable again.
  ''' </summary>
  Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.CompletedOn)
  Public Property CompletedOn As Date?
    Get
      Return GetProperty(_CompletedOnProperty)
    End Get
    Set(value As Date?)
      SetProperty(_CompletedOnProperty, value)
    End Set
  End Property

#End Region

#Region "Cancelled On"

  Private Shared ReadOnly _CancelledOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.CancelledOn)
  Public Property CancelledOn As Date?
    Get
      Return GetProperty(_CancelledOnProperty)
    End Get
    Set(value As Date?)
      SetProperty(_CancelledOnProperty, value)
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Loaded from the MeterId column on fetch only. It has no setter and is not sent by
  ''' DoInsertUpdate.
  ''' </summary>
  Private Shared ReadOnly _MeterProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Meter)
  Public ReadOnly Property Meter As Integer
    Get
      Return GetProperty(_MeterProperty)
    End Get
  End Property

  Private Shared ReadOnly _ServiceItemMeterProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemMeter)
  Friend Property ServiceItemMeter As Integer
    Get
      Return GetProperty(_ServiceItemMeterProperty)
    End Get
    Set(value As Integer)
      SetProperty(_ServiceItemMeterProperty, value)
    End Set
  End Property

#Region "Extended Properties"

  ''' <summary>
  ''' Loaded by type name and Id, both in DataPortal_Create and after the fetch reader closes. It
  ''' therefore needs Id to be assigned first.
  ''' </summary>
  Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
  Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
    Get
      Return GetProperty(_ExtendedPropertiesProperty)
    End Get
  End Property

#End Region

#Region "Documents"

  ''' <summary>
  ''' Loaded lazily on first access from DocumentStoreList.GetList(Id, type). Later reads return the
  ''' same cached list without querying again.
  ''' </summary>
  Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of Common.DocumentStoreList) = RegisterProperty(Of Common.DocumentStoreList)(Function(c) c.Documents)
  Public ReadOnly Property Documents As Common.DocumentStoreList Implements IDocumentStoreList.Documents
    Get
      If Not FieldManager.FieldExists(_DocumentsProperty) Then
        LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
      End If
      Return GetProperty(_DocumentsProperty)
    End Get
  End Property

#End Region

#Region "Activities"

  ''' <summary>
  ''' The first access loads the list. Every later access calls RefreshList, so each read of this
  ''' property queries again, unlike Documents and Pictures.
  ''' </summary>
  Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ContactManagement.ActivityStoreList) = RegisterProperty(Of ContactManagement.ActivityStoreList)(Function(c) c.Activities)
  Public ReadOnly Property Activities As ContactManagement.ActivityStoreList Implements ContactManagement.IActivityStoreList.Activities
    Get
      If Not FieldManager.FieldExists(_ActivitiesProperty) Then
        LoadProperty(_ActivitiesProperty, ContactManagement.ActivityStoreList.GetList(Id, Me.GetType))
      Else
        GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType)
      End If
      Return GetProperty(_ActivitiesProperty)
    End Get
  End Property

#End Region

#Region "Case Files"

  ''' <summary>
  ''' Same pattern as Activities: load on first access, then RefreshList on every later read.
  ''' </summary>
  Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of ContactManagement.CaseFileStoreList) = RegisterProperty(Of ContactManagement.CaseFileStoreList)(Function(c) c.CaseFiles)
  Public ReadOnly Property CaseFiles As ContactManagement.CaseFileStoreList Implements ContactManagement.ICaseFileStoreList.CaseFiles
    Get
      If Not FieldManager.FieldExists(_CaseFilesProperty) Then
        LoadProperty(_CaseFilesProperty, ContactManagement.CaseFileStoreList.GetList(Id, Me.GetType))
      Else
        GetProperty(_CaseFilesProperty).RefreshList(Id, Me.GetType)
      End If
      Return GetProperty(_CaseFilesProperty)
    End Get
  End Property

#End Region

#Region "Pictures"

  ''' <summary>
  ''' Loaded once on first access and cached after that, like Documents.
  ''' </summary>
  Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of Common.PictureList) = RegisterProperty(Of Common.PictureList)(Function(c) c.Pictures)
  Public ReadOnly Property Pictures As Common.PictureList Implements IPictureList.Pictures
    Get
      If Not FieldManager.FieldExists(_PicturesProperty) Then
        LoadProperty(_PicturesProperty, Common.PictureList.GetList(Id, Me.GetType))
      End If
      Return GetProperty(_PicturesProperty)
    End Get
  End Property

#End Region

#End Region

#Region "Child objects"

#Region "Object Links"

  ''' <summary>
  ''' Looked up in the shared DetailInfoCache on every access instead of being held. A change to
  ''' ServiceItem is therefore seen immediately by the rules and by CanWriteProperty.
  ''' </summary>
  Private ReadOnly Property ServiceItemDetails As ServiceItemDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(Me.ServiceItem)
    End Get
  End Property

  Public ReadOnly Property UniqueIdentifier As String
    Get
      Return ServiceItemDetails.UniqueIdentifier
    End Get
  End Property

  Private ReadOnly Property RequestTemplateDetails As RequestTemplateDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of RequestTemplateDetailInfo)(Me.RequestTemplate)
    End Get
  End Property

  ''' <summary>
  ''' Each of the following detail properties resolves its id through DetailInfoCache at the moment
  ''' it is read. They reflect the current field value, not the value loaded at fetch.
  ''' </summary>
  Public ReadOnly Property DepartmentDetails As DepartmentDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of DepartmentDetailInfo)(Me.Department)
    End Get
  End Property

  Public ReadOnly Property RequestTypeDetails As RequestTypeDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of RequestTypeDetailInfo)(Me.RequestType)
    End Get
  End Property

  Public ReadOnly Property CustomerDetails As CustomerDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.Customer)
    End Get
  End Property

  Public ReadOnly Property InvoiceCustomerDetails As CustomerDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.InvoiceCustomer)
    End Get
  End Property

  Public ReadOnly Property AreaDetails As AreaDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of AreaDetailInfo)(Me.Area)
    End Get
  End Property

  Public ReadOnly Property StatusDetails As Common.StatusDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of Common.StatusDetailInfo)(Me.Status)
    End Get
  End Property

  Public ReadOnly Property PriorityDetails As Common.PriorityDetailInfo
    Get
      Return Core.DetailInfoCache.GetCache.GetObject(Of Common.PriorityDetailInfo)(Me.Priority)
    End Get
  End Property

#End Region

#Region "Exists"

#Region "Documents"

  ''' <summary>
  ''' If the full list has already been loaded, the answer comes from it. Otherwise a lighter
  ''' DocumentStoreList.Exists query runs once, and its result is kept in its own field for later
  ''' reads.
  ''' </summary>
  Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DocumentsExist)

  Public ReadOnly Property DocumentsExist As Boolean Implements Common.IDocumentStoreList.DocumentsExist
    Get
      If FieldManager.FieldExists(_DocumentsProperty) Then
        Return Documents.Any
      Else
        If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
          LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
        End If
        Return ReadProperty(_DocumentsExistProperty)
      End If
    End Get
  End Property

#End Region

#Region "Activities"

  ''' <summary>
  ''' Once the list is loaded, calling Activities also refreshes it, so every call to this property
  ''' queries again. Before the list is loaded, the Exists result is cached like the documents flag.
  ''' </summary>
  Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivitiesExist)

  Public ReadOnly Property ActivitiesExist As Boolean Implements ContactManagement.IActivityStoreList.ActivitiesExist
    Get
      If FieldManager.FieldExists(_ActivitiesProperty) Then
        Return Activities.Any
      Else
        If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
          LoadProperty(_ActivitiesExistProperty, ContactManagement.ActivityStoreList.Exists(Id, Me.GetType))
        End If
        Return ReadProperty(_ActivitiesExistProperty)
      End If
    End Get
  End Property

#End Region

#Region "Case Files"

  Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFilesExist)

  ''' <summary>
  ''' When the case file list is loaded, the answer comes from that list, which is refreshed on each
  ''' read. Otherwise it comes from CaseFileStoreList.Exists, stored in its own flag field.
  ''' </summary>
  Public ReadOnly Property CaseFilesExist As Boolean Implements ContactManagement.ICaseFileStoreList.CaseFilesExist
    Get
      If FieldManager.FieldExists(_CaseFilesProperty) Then
        Return CaseFiles.Any
      Else
        If Not FieldManager.FieldExists(_CaseFilesProperty) Then
          LoadProperty(_CaseFilesExistProperty, ContactManagement.CaseFileStoreList.Exists(Id, Me.GetType))
        End If
        Return ReadProperty(_CaseFilesExistProperty)
      End If
    End Get
  End Property

#End Region

#Region "Pictures"

  Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PicturesExist)

  ''' <summary>
  ''' Same approach as DocumentsExist: answer from the loaded list, or from a cached
  ''' PictureList.Exists result.
  ''' </summary>
  Public ReadOnly Property PicturesExist As Boolean Implements Common.IPictureList.PicturesExist
    Get
      If FieldManager.FieldExists(_PicturesProperty) Then
        Return Pictures.Any
      Else
        If Not FieldManager.FieldExists(_PicturesExistProperty) Then
          LoadProperty(_PicturesExistProperty, Common.PictureList.Exists(Id, Me.GetType))
        End If
        Return ReadProperty(_PicturesExistProperty)
      End If
    End Get
  End Property

#End Region

#Region "Transactions"

  Private Shared ReadOnly _TransactionsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TransactionsExist)

  ''' <summary>
  ''' A new request always reports False without querying. For a saved request, the query looks for
  ''' any row with this ServiceRequestId in [trn].[PostSC] or [trn].[PostSI]. A True result is
  ''' cached. A False result is not cached, so the query repeats on each read until a row appears.
  ''' </summary>
  Public ReadOnly Property TransactionsExist As Boolean
    Get
      If Not ReadProperty(_TransactionsExistProperty) AndAlso Not IsNew Then
        LoadProperty(_TransactionsExistProperty, ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = @Id UNION ALL SELECT NULL FROM  {2} WHERE {3} = @Id", _
                                                              "[trn].[PostSC]", "ServiceRequestId", _
                                                              "[trn].[PostSI]", "ServiceRequestId"), "@Id", Id))
      End If
      Return GetProperty(_TransactionsExistProperty)
    End Get
  End Property

#End Region

#End Region

#End Region

  ''' <summary>
  ''' Whether this type is configured for generated numbers, as
  ''' TransactionAutoNumber.UseAutoGenerator reports. It is private and reachable through the
  ''' IAutoNoOverride interface. It gates IsAutomatic writes and seeds the number in create, fetch
  ''' and clone.
  ''' </summary>
  Private ReadOnly Property UseAutomaticNumbering As Boolean Implements Core.IAutoNoOverride.UseAutomaticNumbering
    Get
      Return Common.TransactionAutoNumber.UseAutoGenerator(Me.GetType)
    End Get
  End Property

#Region "IsAutomatic"

  Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
  ''' <summary>
  ''' Set to True in create when auto numbering is on; on fetch it mirrors the configuration, not
  ''' stored data. Toggling it on a new object runs IsAutomaticUpdated, which swaps the number
  ''' between the default text and blank.
  ''' </summary>
  Public Property IsAutomatic As Boolean Implements Core.IAutoNoOverride.IsAutomatic
    Get
      Return GetProperty(_IsAutomaticProperty)
    End Get
    Set(value As Boolean)
      SetProperty(_IsAutomaticProperty, value)
    End Set
  End Property

#End Region


  ''' <summary>
  ''' The Address child's rules run first, so its broken rules are current before the parent's rules
  ''' are evaluated.
  ''' </summary>
  Public Overrides Sub CheckRules()
    Address.CheckRules()
    MyBase.CheckRules()
  End Sub

  ''' <summary>
  ''' Address edits do not go through any registered field on this object. Raising
  ''' PropertyHasChanged for the Address property marks the parent dirty and re-runs the rules
  ''' attached to Address.
  ''' </summary>
  Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
    MyBase.OnChildChanged(e)
    If TypeOf e.ChildObject Is Address Then
      PropertyHasChanged(_AddressProperty.Name)
    End If
  End Sub

  ''' <summary>
  ''' Field-level write authorization, evaluated before the base class. Several branches return
  ''' their own answer and never consult MyBase.CanWriteProperty.
  ''' </summary>
  Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

    ' A generated number cannot be typed over. The code sets it internally through LoadProperty
    ' instead.
    If propertyName.Equals("ServiceRequestNumber") AndAlso Me.IsAutomatic Then
      Return False
    End If

    ' The cast is needed because UseAutomaticNumbering is a private interface implementation. When
    ' the type does not use the auto generator, IsAutomatic cannot be toggled.
    If propertyName.Equals("IsAutomatic") AndAlso Not DirectCast(Me, Core.IAutoNoOverride).UseAutomaticNumbering Then
      Return False
    End If

    ' The customer is fixed by the service item whenever the item has one. ServiceItemChanged sets
    ' it under BypassPropertyChecks.
    If _CustomerProperty.Name.Equals(propertyName) AndAlso Me.ServiceItemDetails.Customer.Id > 0 Then
      Return False
    End If
    If _InvoiceCustomerProperty.Name.Equals(propertyName) OrElse _ContactNameProperty.Name.Equals(propertyName) _
        OrElse _TelephoneProperty.Name.Equals(propertyName) OrElse _MobileProperty.Name.Equals(propertyName) _
        OrElse _EmailProperty.Name.Equals(propertyName) Then
      ' Until a valid service item is chosen, these contact and billing fields stay read-only.
      If Not Me.ServiceItemDetails.IsValid Then
        Return False
      End If
    End If
    If _ServiceItemProperty.Name.Equals(propertyName) Then
      ' This returns directly, so ServiceItem authorization depends only on whether posted
      ' transactions reference this request.
      Return Not Me.TransactionsExist
    End If
    If _CancelledOnProperty.Name.Equals(propertyName) Then
      Return Not Me.CompletedOn.HasValue
    End If
    If _CompletedOnProperty.Name.Equals(propertyName) Then
      Return Not Me.CancelledOn.HasValue
    End If
    Return MyBase.CanWriteProperty(propertyName)
  End Function

  ''' <summary>
  ''' Lower priority numbers run first. Priority 0 checks such as CommonRules.ValidCustomer run
  ''' before ValidCustomer and ValidInvoiceCustomer (1), which run before the cascading
  ''' ServiceItemChanged and CustomerChanged (5). Under CSLA's rule processing, a broken rule above
  ''' priority 0 stops later-priority rules for that property.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()

    'duplicate rules for base property
    ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_ServiceRequestNumberProperty, "[sv].[ServiceRequest]", "ServiceRequestNumber", "ServiceRequestId", Nothing), 0)
    ' The duplicate check above compares the number with the ServiceRequestNumber column of
    ' [sv].[ServiceRequest], passing ServiceRequestId as the key column. This second rule on the
    ' same property is given only the property and this type.
    ValidationRules.AddRule(Of ServiceRequest, NoDuplicatesAllowedArgs)(AddressOf CheckUseOfDefaultText, New NoDuplicatesAllowedArgs(_ServiceRequestNumberProperty, GetType(ServiceRequest)))

    ValidationRules.AddRule(Of ServiceRequest)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServiceItem, _ServiceItemProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServiceDepartment, _DepartmentProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServiceRequestType, _RequestTypeProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServiceStatus, _StatusProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServicePriority, _PriorityProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidServiceArea, _AreaProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidInvoiceCustomer, _InvoiceCustomerProperty, 1)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf TemplateValueChanged, _RequestTemplateProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ServiceItemChanged, _ServiceItemProperty, 5)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf CustomerChanged, _CustomerProperty, 5)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ReferenceRequired, _ReferenceProperty)
    ValidationRules.AddRule(Of ServiceRequest)(AddressOf ValidCustomer, _CustomerProperty, 1)
    ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidCustomer, _CustomerProperty, 0)
    ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidCustomer, _InvoiceCustomerProperty, 0)
    ' ReferenceRequired reads the customer's ReferenceRequired flag, so changing Customer must
    ' re-validate Reference.
    ValidationRules.AddDependentProperty(_CustomerProperty, _ReferenceProperty)
  End Sub

  ''' <summary>
  ''' The side effects here run only in the Default rule state. The re-check issued below runs under
  ''' PropertyHasChanged, so it does not trigger this rule's writes again.
  ''' </summary>
  Private Shared Function IsAutomaticUpdated(target As ServiceRequest, e As RuleArgs) As Boolean
    If target.RuleState <> ValidationRuleState.Default Then Return True
    ' Only new requests are affected, so a saved number is never rewritten. Switching off blanks
    ' the number only if it still equals the default text. A number the user typed is kept.
    ' LoadProperty is used because CanWriteProperty blocks the number while IsAutomatic is on.
    If target.IsNew Then
      If target.IsAutomatic Then
        target.LoadProperty(_ServiceRequestNumberProperty, Common.TransactionAutoNumber.GetDefaultText())
      Else
        If target.ServiceRequestNumber.Equals(Common.TransactionAutoNumber.GetDefaultText) Then
          target.LoadProperty(_ServiceRequestNumberProperty, String.Empty)
        End If
      End If

      ' The number was changed with LoadProperty, which runs no rules. This explicit check brings
      ' the Required, length and duplicate results up to date.
      target.CheckRules(ValidationRuleState.PropertyHasChanged, _ServiceRequestNumberProperty)
    End If

    Return True
  End Function

  Private Shared Function ServiceItemChanged(target As ServiceRequest, e As RuleArgs) As Boolean
    If target.RuleState <> ValidationRuleState.Default Then Return True

    ' If the item id does not resolve to valid details, every dependent field is left as it was.
    If target.ServiceItemDetails.IsValid Then
      'temporarily stop rules being checked
      Using target.BypassPropertyChecks
        If target.ServiceItemDetails.Customer.Id <> 0 Then
          target.Customer = target.ServiceItemDetails.Customer.Id
          target.CheckRules(_CustomerProperty)
        End If
        If target.ServiceItemDetails.InvoiceCustomer.Id <> 0 Then
          target.InvoiceCustomer = target.ServiceItemDetails.InvoiceCustomer.Id
          target.CheckRules(_InvoiceCustomerProperty)
        End If
      End Using

      'duplicate for address
      Dim addressLine As String = String.Format("{0}{1}{2}{3}{4}", target.ServiceItemDetails.Street, target.ServiceItemDetails.Suburb, _
      target.ServiceItemDetails.State, target.ServiceItemDetails.PostCode, target.ServiceItemDetails.Country)
      If Not String.IsNullOrWhiteSpace(addressLine) Then
        Using target.BypassPropertyChecks
          target.Street = target.ServiceItemDetails.Street
          target.Suburb = target.ServiceItemDetails.Suburb
          target.State = target.ServiceItemDetails.State
          target.PostCode = target.ServiceItemDetails.PostCode
          target.Country = target.ServiceItemDetails.Country
        End Using
        target.CheckRules(_AddressProperty)
      End If

      'default to Customer Address if ServiceItem and Customer are blank
      If target.ServiceItemDetails.Customer.Id = 0 AndAlso String.IsNullOrWhiteSpace(addressLine) Then
        Using target.BypassPropertyChecks
          target.Street = target.CustomerDetails.PhysicalAddress.Street
          target.Suburb = target.CustomerDetails.PhysicalAddress.Suburb
          target.State = target.CustomerDetails.PhysicalAddress.State
          target.PostCode = target.CustomerDetails.PhysicalAddress.PostCode
          target.Country = target.CustomerDetails.PhysicalAddress.Country
        End Using
        target.CheckRules(_AddressProperty)
      End If
      ' The contact name is taken from the item only when the item has a customer; otherwise the
      ' existing name is kept. These last four assignments use the normal setters, so
      ' authorization and rules apply.
      target.ContactName = If(target.ServiceItemDetails.Customer.Id > 0, target.ServiceItemDetails.ContactName, target.ContactName)
      ' The customer's value is used only when the item's value is blank and the item has no
      ' customer. For example, if the item telephone is blank but the item customer is 12, the
      ' request's Telephone becomes blank. Mobile and Email follow the same rule, using Telephone2
      ' and Email.
      target.Telephone = If(String.IsNullOrWhiteSpace(target.ServiceItemDetails.Telephone) AndAlso _
                             target.ServiceItemDetails.Customer.Id = 0, target.CustomerDetails.Telephone1, _
                             target.ServiceItemDetails.Telephone)
      target.Mobile = If(String.IsNullOrWhiteSpace(target.ServiceItemDetails.Mobile) AndAlso _
                             target.ServiceItemDetails.Customer.Id = 0, target.CustomerDetails.Telephone2, _
                             target.ServiceItemDetails.Mobile)
      target.Email = If(String.IsNullOrWhiteSpace(target.ServiceItemDetails.Email) AndAlso _
                             target.ServiceItemDetails.Customer.Id = 0, target.CustomerDetails.Email, _
                             target.ServiceItemDetails.Email)

    End If

    Return True
  End Function

  ''' <summary>
  ''' This runs only when the service item has no customer of its own; otherwise Customer is locked
  ''' and these values come from the item. The contact numbers and email are overwritten with the
  ''' customer's values on each change.
  ''' </summary>
  Private Shared Function CustomerChanged(target As ServiceRequest, e As RuleArgs) As Boolean
    If target.RuleState <> ValidationRuleState.Default Then Return True

    If target.ServiceItemDetails.Customer.Id = 0 Then
      Using target.BypassPropertyChecks
        ' Invoices go to the head office if one is set. For example, customer 42 with HeadOffice 7
        ' gives InvoiceCustomer 7; with HeadOffice 0 it gives 42.
        target.InvoiceCustomer = If(target.CustomerDetails.HeadOffice = 0, target.Customer, target.CustomerDetails.HeadOffice)
        target.Telephone = target.CustomerDetails.Telephone1
        target.Mobile = target.CustomerDetails.Telephone2
        target.Email = target.CustomerDetails.Email
      End Using
      target.CheckRules(_InvoiceCustomerProperty)
    End If

    Return True
  End Function

  Private Shared Function ValidInvoiceCustomer(target As ServiceRequest, e As RuleArgs) As Boolean
    ' Skipped for saved requests whose invoice customer is unchanged. The checks run in order:
    ' prospective, then credit limit, then service hold. The first failure returns, so only one
    ' message is shown.
    If target.IsNew OrElse target.FieldManager.IsFieldDirty(_InvoiceCustomerProperty) Then
      If target.InvoiceCustomerDetails.IsProspective Then
        e.Description = "Prospective customers are not valid on service requests"
        Return False
      End If

      'Check credit limit
      If target.InvoiceCustomerDetails.CreditLimit > 0 Then
        If ScalarCommand.Execute(Of Decimal)(String.Format("SELECT SUM({0}) FROM {1} WHERE {2} = @CustomerId", _
                                                          "ForeignOutstanding", "[trn].[PostDR]", _
                                                          "CustomerId"), _
                                                          "@CustomerId", target.InvoiceCustomer) > target.InvoiceCustomerDetails.CreditLimit Then
          ' Users allowed to process over the credit limit get a warning; everyone else gets an
          ' error.
          If Debtors.Transaction.SalesTransactionExtendedSecurity.CanProcessOverCreditLimit Then
            e.Severity = RuleSeverity.Warning
          Else
            e.Severity = RuleSeverity.Error
          End If
          e.Description = "Customer has exceeded credit limit!"
          Return False
        End If
      End If

      If target.InvoiceCustomerDetails.StopService Then
        e.Severity = RuleSeverity.Error
        e.Description = "Customer is on service hold!"
        Return False
      End If
    End If

    Return True
  End Function

  Private Shared Function ValidCustomer(target As ServiceRequest, e As RuleArgs) As Boolean
    ' Same gating as ValidInvoiceCustomer: only while new or while Customer is dirty. There is no
    ' credit check here, because billing goes to the invoice customer.
    If target.IsNew OrElse target.FieldManager.IsFieldDirty(_CustomerProperty) Then
      If target.CustomerDetails.IsProspective Then
        e.Description = "Prospective customers are not valid on service requests"
        Return False
      End If

      If target.CustomerDetails.StopService Then
        e.Severity = RuleSeverity.Error
        e.Description = "Customer is on service hold!"
        Return False
      End If
    End If

    Return True
  End Function

  Private Shared Function ReferenceRequired(target As ServiceRequest, e As RuleArgs) As Boolean
    ' Closed requests never require a reference. Otherwise the reference is required only when the
    ' customer resolves to valid details and has its ReferenceRequired flag set.
    If target.StatusDetails.OpenStatus = OpenStatus.Closed Then
      Return True
    End If
    If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
      e.Severity = RuleSeverity.Error
      e.Description = "Reference requires a value"
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Like the other cascading rules, this one does nothing outside the Default rule state.
  ''' </summary>
  Private Shared Function TemplateValueChanged(target As ServiceRequest, e As RuleArgs) As Boolean
    If target.RuleState <> ValidationRuleState.Default Then Return True

    'set defaults for other properties
    If target.RequestTemplateDetails.IsValid Then
      ' Inactive or unresolved templates change nothing. For an active template, each default is
      ' copied only when it is set, meaning a non-zero id or non-blank text. The assignments go
      ' through the normal setters, so each target property's own rules run.
      If target.RequestTemplateDetails.Active Then
        Dim x As RequestTemplateDetailInfo = target.RequestTemplateDetails
        If x.Area.Id <> 0 Then
          target.Area = x.Area.Id
        End If
        If x.Department.Id <> 0 Then
          target.Department = x.Department.Id
        End If
        If x.RequestType.Id <> 0 Then
          target.RequestType = x.RequestType.Id
        End If
        If x.Status.Id <> 0 Then
          target.Status = x.Status.Id
        End If
        If x.Priority.Id <> 0 Then
          target.Priority = x.Priority.Id
        End If
        If (Not String.IsNullOrWhiteSpace(x.Issue)) Then
          target.Issue = x.Issue
        End If
        If (Not String.IsNullOrWhiteSpace(x.Resolution)) Then
          target.Resolution = x.Resolution
        End If
      End If
    End If

    Return True
  End Function

#Region "Factory Methods"

  ''' <summary>
  ''' The private constructor means instances come only through the data portal factory methods.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Overloads Shared Function GetObject(number As String) As ServiceRequest
    Dim result As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Number", _
                                                    "ServiceRequestId", "[sv].[ServiceRequest]", _
                                                    "ServiceRequestNumber"), "@Number", _
                                                    number)

    If result.HasValue Then
      Return GetObject(result.Value)
    Else
      Throw New DoesNotExistException(GetType(ServiceRequest))
    End If
  End Function

#End Region

#Region "Data Access"

#Region "Create"

  ''' <summary>
  ''' Id must be assigned before ExtendedPropertyList.GetList, which is keyed by it. The lookup ids
  ''' are seeded from Defaults.SV before any rule can read them.
  ''' </summary>
  Protected Overrides Sub DataPortal_Create()
    LoadProperty(_IdProperty, GetNextId())
    LoadProperty(_LoggedOnProperty, Date.Now)
    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(Me.GetType.Name, Id))
    LoadProperty(_AddressProperty, Address.NewObject())
    LoadProperty(_RequestTypeProperty, Defaults.SV.RequestRequestType)
    LoadProperty(_PriorityProperty, Defaults.SV.RequestPriority)
    LoadProperty(_AreaProperty, Defaults.SV.RequestArea)
    LoadProperty(_StatusProperty, Defaults.SV.RequestStatus)
    LoadProperty(_DepartmentProperty, Defaults.SV.RequestDepartment)

    ' With auto numbering on, the number holds the default text until DoInsertUpdate allocates the
    ' real number at insert time.
    If Me.UseAutomaticNumbering Then
      'set up flag and default text
      LoadProperty(_ServiceRequestNumberProperty, Common.TransactionAutoNumber.GetDefaultText())
      LoadProperty(_IsAutomaticProperty, True)
    End If

    MyBase.DataPortal_Create()
  End Sub

#End Region

#Region "Fetch"

  ''' <summary>
  ''' Reads one row from [sv].[getServiceRequest]. An empty result raises DoesNotExistException.
  ''' LoadProperty is used throughout, so no rules or dirty flags are triggered while loading.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceRequest, Integer))
    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd = ctx.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[getServiceRequest]"
        cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.Value)

        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

          If dr.Read Then

            LoadProperty(_IdProperty, dr.GetInteger("ServiceRequestId"))
            LoadProperty(_ServiceRequestNumberProperty, dr.GetString("ServiceRequestNumber"))
            ' IsAutomatic is taken from the current configuration, not from stored data. It has no
            ' effect on saved numbers, because IsAutomaticUpdated and DoInsertUpdate act only on
            ' new objects.
            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
            LoadProperty(_DescriptionProperty, dr.GetString("Description"))
            LoadProperty(_RequestTemplateProperty, dr.GetInteger("ServiceRequestTemplateId"))
            LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
            LoadProperty(_ServiceItemProperty, dr.GetInteger("ServiceItemId"))
            LoadProperty(_MeterProperty, dr.GetInteger("MeterId"))
            LoadProperty(_ServiceItemMeterProperty, dr.GetInteger("ServiceItemMeterId"))
            LoadProperty(_DepartmentProperty, dr.GetInteger("DepartmentId"))
            LoadProperty(_RequestTypeProperty, dr.GetInteger("RequestTypeId"))
            LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
            LoadProperty(_InvoiceCustomerProperty, dr.GetInteger("InvoiceCustomerId"))
            LoadProperty(_AreaProperty, dr.GetInteger("AreaId"))
            LoadProperty(_StatusProperty, dr.GetInteger("StatusId"))
            LoadProperty(_PriorityProperty, dr.GetInteger("PriorityId"))
            LoadProperty(_LoggedOnProperty, dr.GetDateTime("LoggedOn"))
            LoadProperty(_StartedOnProperty, dr.GetNullableDateTime("StartedOn"))
            LoadProperty(_CompletedOnProperty, dr.GetNullableDateTime("CompletedOn"))
            LoadProperty(_CancelledOnProperty, dr.GetNullableDateTime("CancelledOn"))

            LoadProperty(_ContactNameProperty, dr.GetString("ContactName"))
            ' The Address child reads its own columns from the same current reader row.
            LoadProperty(_AddressProperty, Address.GetObject(dr))
            LoadProperty(_TelephoneProperty, dr.GetString("Telephone"))
            LoadProperty(_MobileProperty, dr.GetString("Mobile"))
            LoadProperty(_EmailProperty, dr.GetString("EmailAddress"))

            LoadProperty(_IssueProperty, dr.GetString("Issue"))
            LoadProperty(_ResolutionProperty, dr.GetString("Resolution"))

            ' The audit fields are written directly to the base-class fields rather than through
            ' managed properties.
            _CreatedBy = dr.GetString("CreatedBy")
            _CreationDateTime = dr.GetDateTime("CreatedOn")
            _LastModifiedBy = dr.GetString("LastModifiedBy")
            _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

            dr.NextResult()
          Else
            Throw New DoesNotExistException(GetType(ServiceRequest))
          End If

        End Using
      End Using
      ' Loaded after the reader is disposed but while the connection manager is still open, using
      ' the Id just read.
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(Me.GetType.Name, Id))
    End Using
  End Sub

#End Region

#Region "Insert"

  ''' <summary>
  ''' Insert and update share one path. The TransactionScope covers the merge, the child updates and
  ''' the log entry together.
  ''' </summary>
  <Transactional(TransactionalTypes.TransactionScope)>
  Protected Overrides Sub DataPortal_Insert()
    DoInsertUpdate()
  End Sub

#End Region

#Region "Update"

  <Transactional(TransactionalTypes.TransactionScope)>
  Protected Overrides Sub DataPortal_Update()
    DoInsertUpdate()
  End Sub

#End Region

#Region "Delete"

  ''' <summary>
  ''' The log entry is written before the delete procedure. Both calls run inside the same
  ''' TransactionScope and the same connection manager.
  ''' </summary>
  <Transactional(TransactionalTypes.TransactionScope)>
  Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of ServiceRequest, Integer))
    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
      Using cmd As SqlCommand = CType(ctx.Connection.CreateCommand, SqlCommand)

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[deleteServiceRequest]"
        With cmd.Parameters
          .AddWithValue("@ServiceRequestId", criteria.Value)
        End With
        cmd.ExecuteNonQuery()

      End Using
    End Using
  End Sub

#End Region

#Region "Helpers"

  Private Sub DoInsertUpdate()
    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      ' Before a closed, already-saved request is saved, InactiveDeleteRule.CanMakeRecordInactive
      ' is called for it with True.
      If Not IsNew AndAlso Not Active Then
        'make inactive rule
        InactiveDeleteRule.CanMakeRecordInactive(GetType(ServiceRequest), Id, True)
      End If
      Using cmd As SqlCommand = CType(ctx.Connection.CreateCommand, SqlCommand)

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[sv].[mergeServiceRequest]"
        With cmd.Parameters
          Dim p = .AddWithValue("@ServiceRequestId", Id)
          p.Direction = ParameterDirection.InputOutput
          Dim p2 = .AddWithValue("@LastModifiedOn", Now)
          p2.Direction = ParameterDirection.InputOutput

          ' The real generated number is allocated only at this point, inside the transaction, and
          ' only for new automatic requests. LoadProperty is used because CanWriteProperty refuses
          ' writes to the number while IsAutomatic is on.
          If IsAutomatic AndAlso IsNew Then
            LoadProperty(_ServiceRequestNumberProperty, Common.TransactionAutoNumber.GetNext(Me.GetType))
          End If

          .AddWithValue("@ServiceRequestNumber", ServiceRequestNumber)
          .AddWithValue("@Description", Description)
          .AddWithValue("@ServiceRequestTemplateId", RequestTemplate)
          .AddWithValue("@Reference", Reference)
          .AddWithValue("@ServiceItemId", ServiceItem)
          .AddWithValue("@CustomerId", Customer)
          .AddWithValue("@InvoiceCustomerId", InvoiceCustomer)
          .AddWithValue("@ServiceItemMeterId", ServiceItemMeter)
          .AddWithValue("@AreaId", Area)
          .AddWithValue("@DepartmentId", Department)
          .AddWithValue("@RequestTypeId", RequestType)
          .AddWithValue("@StatusId", Status)
          .AddWithValue("@PriorityId", Priority)

          .AddWithValue("@Issue", Issue)
          .AddWithValue("@Resolution", Resolution)
          .AddWithValue("@ContactName", ContactName)
          .AddWithValue("@Street", Street)
          .AddWithValue("@Suburb", Suburb)
          .AddWithValue("@State", State)
          .AddWithValue("@PostCode", PostCode)
          .AddWithValue("@Country", Country)

          .AddWithValue("@Telephone", Telephone)
          .AddWithValue("@Mobile", Mobile)
          .AddWithValue("@EmailAddress", Email)

          .AddWithValue("@EstimatedCharge", EstimatedCharge)

          .AddWithValue("@LoggedOn", LoggedOn)

          ' IIf returns Object, so a Nothing date is sent as DBNull.Value rather than as a typed
          ' default.
          .AddWithValue("@StartedOn", IIf(StartedOn.HasValue, StartedOn.GetValueOrDefault(), DBNull.Value))
          .AddWithValue("@CompletedOn", IIf(CompletedOn.HasValue, CompletedOn.GetValueOrDefault(), DBNull.Value))
          .AddWithValue("@CancelledOn", IIf(CancelledOn.HasValue, CancelledOn.GetValueOrDefault(), DBNull.Value))

          .AddWithValue("@LastModifiedBy", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName)
          .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")



          cmd.ExecuteNonQuery()
          ' Id and LastModifiedDateTime are read back from the output parameters, so a new request
          ' takes the Id the procedure stored.
          LoadProperty(_IdProperty, CInt(p.Value))
          _LastModifiedDateTime = CDate(p2.Value)
          _LastModifiedBy = Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName
          ' IsNew is still True at this point during an insert, so the creation audit fields copy
          ' the modification values just returned.
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
        End With

        ' Children are saved after the parent row, so they can use the final Id.
        FieldManager.UpdateChildren(Me)
        ' IsNew still reflects whether this call was an insert or an update.
        Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
      End Using
    End Using
  End Sub

#End Region

#End Region

#Region "Cloneable"

  ''' <summary>
  ''' The ILockableObject members expose the record Id, and use the request number as the lock
  ''' description.
  ''' </summary>
  Private ReadOnly Property ILID As Integer Implements Core.ILockableObject.Id
    Get
      Return Id
    End Get
  End Property

  Private ReadOnly Property Descrip As String Implements Core.ILockableObject.Description
    Get
      Return ServiceRequestNumber
    End Get
  End Property

  ''' <summary>
  ''' After this runs, the next save inserts a new record. Dates are reset and the number goes back
  ''' to the default text or blank. Status is set to the default through SetProperty so its rules
  ''' run. IsAutomatic is left unchanged.
  ''' </summary>
  Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
    'Need to mark object as new
    MarkNew()
    'Assign a new unique number
    SetProperty(_IdProperty, GetNextId)

    'Clear some properties
    LoadProperty(_LoggedOnProperty, Date.Now)

    'Started, Completed and Cancelled On
    LoadProperty(_StartedOnProperty, Nothing)
    LoadProperty(_CompletedOnProperty, Nothing)
    LoadProperty(_CancelledOnProperty, Nothing)

    If Me.UseAutomaticNumbering Then
      LoadProperty(_ServiceRequestNumberProperty, Common.TransactionAutoNumber.GetDefaultText())
    Else
      LoadProperty(_ServiceRequestNumberProperty, String.Empty)
    End If
    ' The number was reset with LoadProperty, which runs no rules. Raising PropertyHasChanged
    ' re-validates it and notifies bound views.
    SetProperty(_StatusProperty, Defaults.SV.RequestStatus)
    PropertyHasChanged(_ServiceRequestNumberProperty.Name)

  End Sub

#End Region

End Class
End Namespace
