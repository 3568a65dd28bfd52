' Holds one serviceable item as a CSLA editable root object, linked either to a product or to a
' fixed asset, to a customer and an invoice customer, and to a service group, model and sort code,
' with contact details, an address and child lists of contracts and meters. Plain values sit in
' registered fields, while related records are looked up by integer id through the shared
' DetailInfoCache. Rules registered in AddBusinessRules both validate and cascade: a customer
' change copies billing and contact data, a fixed asset clears the product, and a model change
' replaces meters and contracts. Cascading rules check RuleState and dirty flags so they do not
' recurse. Reads go through the getServiceItem procedure, and inserts and updates share one merge
' procedure inside a transaction, followed by the children.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.ContactManagement
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Service

    ''' <summary>
    ''' Serializable lets the CSLA data portal move the object between client and server. The
    ''' constructor is private, so instances come only from the data portal's create and fetch paths
    ''' or from the shared GetObject overloads.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItem
        Inherits CalvefenBusinessBase(Of ServiceItem)
        Implements ILockableObject, IExtendedProperty, ICloneAsNew, IDocumentStoreList, IPictureList, IActivityStoreList,
                   ICaseFileStoreList, INotesExist, IRemindersExist, IServiceItemRules, IAutoNoOverride

#Region "Business Methods"

#Region "Properties"

        ''' <summary>
        ''' Create sets this from GetNextId, and after a save the merge procedure's output parameter
        ''' replaces it. It also serves as IExtendedProperty.ParentID, so extended properties are
        ''' keyed by it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        <System.ComponentModel.DataObjectField(True, True)>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' While IsAutomatic is set, CanWriteProperty refuses writes here, and the field holds the
        ''' auto-number default text until DoInsertUpdate swaps in the next number. Uniqueness is
        ''' checked against the Code column of [sv].[ServiceItem].
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required()> _
        <StringLength(25)> _
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Also returned as the ILockableObject description.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()> _
        <StringLength(50)> _
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        <StringLength(100)> _
        Public Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New and cloned items start active. Saving an existing item with this false first passes
        ''' through InactiveDeleteRule.CanMakeRecordInactive.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no product. Product and FixedAsset exclude each other: CanWriteProperty
        ''' refuses this one while FixedAsset is above zero, and FixedAssetChanged resets it to 0
        ''' whenever an asset is linked.
        ''' </summary>
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Public Property Product As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A value above zero locks Product and UniqueIdentifier through CanWriteProperty, copies
        ''' the asset's serial number into UniqueIdentifier, and must not already belong to another
        ''' service item row.
        ''' </summary>
        Private Shared ReadOnly _FixedAssetProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FixedAsset)
        Public Property FixedAsset As Integer
            Get
                Return GetProperty(_FixedAssetProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_FixedAssetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checked by CommonRules.ValidServiceGroup, which sees this object through the privately
        ''' implemented IServiceItemRules members at the end of the class.
        ''' </summary>
        Private Shared ReadOnly _ServiceGroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceGroup)
        <Required()> _
        Public Property ServiceGroup As Integer
            Get
                Return GetProperty(_ServiceGroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ServiceGroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A dirty change here makes ModelChanged copy the model's meters and contracts into this
        ''' item.
        ''' </summary>
        Private Shared ReadOnly _ServiceModelProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceModel)
        Public Property ServiceModel As Integer
            Get
                Return GetProperty(_ServiceModelProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ServiceModelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        Public Property SortCode As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A dirty change here makes CustomerChanged derive InvoiceCustomer and copy the address
        ''' and contact fields, replacing any values typed in before.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public Property Customer As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Filled by CustomerChanged from the customer's head office, or from the customer itself
        ''' when it has none, and still editable afterwards.
        ''' </summary>
        Private Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.InvoiceCustomer)
        Public Property InvoiceCustomer As Integer
            Get
                Return GetProperty(_InvoiceCustomerProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_InvoiceCustomerProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only while a fixed asset is linked, because the asset's serial number is loaded
        ''' into it. On an update of a linked item the merge receives DBNull instead of this value.
        ''' </summary>
        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
        <StringLength(255)> _
        Public Property UniqueIdentifier As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UniqueIdentifierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded in create and fetch from the type name and Id, so Id must be set before it is
        ''' loaded.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Public Property DocumentFolder As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OutlookFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OutlookFolder)
        Public Property OutlookFolder As String
            Get
                Return GetProperty(_OutlookFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_OutlookFolderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ContactNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContactName)
        <StringLength(100)> _
        Public Property ContactName As String
            Get
                Return GetProperty(_ContactNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ContactNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Child object with rules of its own. The Street to Country properties below read and
        ''' write through it, so it must exist before they are used, and create and fetch both load
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _AddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(c) c.Address)
        Public ReadOnly Property Address As Address
            Get
                Return GetProperty(_AddressProperty)
            End Get
        End Property

        ''' <summary>
        ''' Street, Suburb, State, PostCode and Country keep no field of their own and only pass
        ''' through to Address. Changes reach this object as an Address child change, which
        ''' OnChildChanged reports under the Address property name.
        ''' </summary>
        Public Property Street As String
            Get
                Return Me.Address.Street
            End Get
            Set(ByVal value As String)
                Me.Address.Street = value
            End Set
        End Property

        Public Property Suburb As String
            Get
                Return Me.Address.Suburb
            End Get
            Set(ByVal value As String)
                Me.Address.Suburb = value
            End Set
        End Property

        Public Property State As String
            Get
                Return Me.Address.State
            End Get
            Set(ByVal value As String)
                Me.Address.State = value
            End Set
        End Property

        Public Property PostCode As String
            Get
                Return Me.Address.PostCode
            End Get
            Set(ByVal value As String)
                Me.Address.PostCode = value
            End Set
        End Property

        Public Property Country As String
            Get
                Return Me.Address.Country
            End Get
            Set(ByVal value As String)
                Me.Address.Country = value
            End Set
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)
        <StringLength(25)> _
        Public Property Telephone As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TelephoneProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)
        <StringLength(25)> _
        Public Property Mobile As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MobileProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Checked against the shared email pattern in RegExPatterns as well as the 255 length
        ''' limit.
        ''' </summary>
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)
        <StringLength(255)> _
        <RegularExpression(RegExPatterns.Email)> _
        Public Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded on first access for this Id and type, then reused without reloading. Compare
        ''' Activities and CaseFiles, which reload on each read.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c) c.Documents)
        Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                ' FieldExists is false until the first LoadProperty, which is what makes this load
                ' lazy.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, Common.DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(c) c.Activities)
        ''' <summary>
        ''' The first read loads the list, and each later read calls RefreshList, so every access
        ''' goes back to the store. ActivitiesExist inherits that cost once the list exists.
        ''' </summary>
        Public ReadOnly Property Activities As ActivityStoreList Implements IActivityStoreList.Activities
            Get
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(c) c.CaseFiles)
        ''' <summary>
        ''' Same pattern as Activities: the first read loads the list, and each later read refreshes
        ''' it from the store.
        ''' </summary>
        Public ReadOnly Property CaseFiles As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
            Get
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_CaseFilesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded once on first access, like Documents, and not refreshed afterwards.
        ''' </summary>
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureList) = RegisterProperty(Of PictureList)(Function(c) c.Pictures)
        Public ReadOnly Property Pictures As PictureList Implements IPictureList.Pictures
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesProperty, PictureList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nothing is stored on this object. Each read asks DetailInfoCache for the current Product
        ''' id, so the result follows the id at once. The rules treat a returned Id of 0 as no link.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Product)
            End Get
        End Property

        Public ReadOnly Property FixedAssetDetails As FixedAssetDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of FixedAssetDetailInfo)(Me.FixedAsset)
            End Get
        End Property

        Public ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Customer)
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerDetails As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(InvoiceCustomer)
            End Get
        End Property

        ''' <summary>
        ''' Returned through IServiceItemRules.GroupDetails to the shared service group rule.
        ''' </summary>
        Public ReadOnly Property ServiceGroupDetails As ServiceGroupDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceGroupDetailInfo)(ServiceGroup)
            End Get
        End Property

        Public ReadOnly Property ServiceModelDetails As ServiceModelDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceModelDetailInfo)(ServiceModel)
            End Get
        End Property

        Public ReadOnly Property SortCodeDetails As SortCodeDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of SortCodeDetailInfo)(SortCode)
            End Get
        End Property

        ''' <summary>
        ''' When the full list is already loaded, the answer comes from it. Otherwise a cheaper
        ''' Exists query runs once, and its result is kept in this field for later reads.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DocumentsExist)
        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Documents.Any
                End If
                If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                    LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
                End If
                Return ReadProperty(_DocumentsExistProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivitiesExist)
        Public ReadOnly Property ActivitiesExist As Boolean Implements IActivityStoreList.ActivitiesExist
            Get
                ' Once Activities has been loaded, this path goes through its getter, which
                ' refreshes the list before Any is evaluated.
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    Return Activities.Any
                End If
                If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                    LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Id, Me.GetType))
                End If
                Return ReadProperty(_ActivitiesExistProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFilesExist)
        Public ReadOnly Property CaseFilesExist As Boolean Implements ICaseFileStoreList.CaseFilesExist
            Get
                ' A loaded case file list answers directly, after the refresh done by the
                ' CaseFiles getter.
                If FieldManager.FieldExists(_CaseFilesProperty) Then
                    Return CaseFiles.Any
                End If
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Id, Me.GetType))
                End If
                Return ReadProperty(_CaseFilesExistProperty)
            End Get
        End Property

        Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PicturesExist)
        Public ReadOnly Property PicturesExist As Boolean Implements IPictureList.PicturesExist
            Get
                ' Same two-step lookup as DocumentsExist: the loaded list is used when present,
                ' otherwise the cached Exists result.
                If FieldManager.FieldExists(_PicturesProperty) Then
                    Return Pictures.Any
                End If
                If Not FieldManager.FieldExists(_PicturesExistProperty) Then
                    LoadProperty(_PicturesExistProperty, PictureList.Exists(Id, Me.GetType))
                End If
                Return ReadProperty(_PicturesExistProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child list: created empty in create, fetched by Id, saved through UpdateChildren after
        ''' the parent row, and replaced by ModelChanged when the model supplies contracts.
        ''' </summary>
        Private Shared ReadOnly _ContractsProperty As PropertyInfo(Of ServiceItemContractList) = RegisterProperty(Of ServiceItemContractList)(Function(c) c.Contracts)
        Public ReadOnly Property Contracts As ServiceItemContractList
            Get
                Return GetProperty(_ContractsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Active meters here make Customer and InvoiceCustomer mandatory. ModelChanged replaces
        ''' the list when the chosen model defines meters.
        ''' </summary>
        Private Shared ReadOnly _MetersProperty As PropertyInfo(Of ServiceItemMeterList) = RegisterProperty(Of ServiceItemMeterList)(Function(c) c.Meters)
        Public ReadOnly Property Meters As ServiceItemMeterList
            Get
                Return GetProperty(_MetersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Setting held per type by TransactionAutoNumber. When it is false, CanWriteProperty
        ''' refuses writes to IsAutomatic, and create and clone leave Code for the user to enter.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

        ''' <summary>
        ''' Not read from the database. Fetch sets it from UseAutomaticNumbering, so an existing
        ''' item of an auto-numbered type keeps a read-only Code.
        ''' </summary>
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
        Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property

#End Region

#Region "Business Rules"

        ''' <summary>
        ''' Turns child events into a change on the owning property, so that property's rules run
        ''' and bindings are notified. A meter edit thus reruns the Customer rules through the
        ''' dependency set up in AddBusinessRules. The base runs first so its own handling is in
        ''' place before that.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is ServiceItemContract OrElse
           TypeOf e.ChildObject Is ServiceItemContractList Then
                PropertyHasChanged(_ContractsProperty.Name)
            ElseIf TypeOf e.ChildObject Is ServiceItemMeter OrElse
                TypeOf e.ChildObject Is ServiceItemMeterList Then
                PropertyHasChanged(_MetersProperty.Name)
            ElseIf TypeOf e.ChildObject Is Address Then
                PropertyHasChanged(_AddressProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Address rules run first so its broken rules are current before this object's rules, some
        ''' of which read address-derived values, are evaluated.
        ''' </summary>
        Public Overrides Sub CheckRules()
            Address.CheckRules()
            MyBase.CheckRules()
        End Sub

        ''' <summary>
        ''' Example: with FixedAsset = 12 and Product = 0, Product and UniqueIdentifier are refused
        ''' while FixedAsset stays writable. With both at 0, whichever is set first locks out the
        ''' other. Code and IsAutomatic are matched by literal names, so renaming those properties
        ''' means editing these strings as well.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals("Code") AndAlso IsAutomatic Then Return False
            If propertyName.Equals("IsAutomatic") AndAlso Not (Me).UseAutomaticNumbering Then Return False
            If _ProductProperty.Name.Equals(propertyName) AndAlso Me.FixedAsset > 0 Then Return False
            If _FixedAssetProperty.Name.Equals(propertyName) AndAlso Me.Product > 0 Then Return False
            If _UniqueIdentifierProperty.Name.Equals(propertyName) AndAlso Me.FixedAsset > 0 Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Duplicate check on Code against the Code column of [sv].[ServiceItem], with
            ' ServiceItemId passed as the key column, at priority 0.
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf CommonRules.NoDuplicatesAllowed,
                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[ServiceItem]", "Code", "ServiceItemId", Nothing), 0)

            ' This rule shares the args type with the duplicate check but receives the business
            ' object's type instead of table details.
            ValidationRules.AddRule(Of ServiceItem, CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf CommonRules.CheckUseOfDefaultText,
                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, Me.GetType()))

            ' Registered on IsAutomatic, so toggling the flag rewrites Code on new items.
            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf IsAutomaticUpdated,
                _IsAutomaticProperty)

            ' Typed against IServiceItemRules, which this class implements privately, so the
            ' shared rule can serve any type that offers Id, IsActive and GroupDetails.
            ValidationRules.AddRule(Of IServiceItemRules)(
               AddressOf CommonRules.ValidServiceGroup, _ServiceGroupProperty)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf ValidProduct,
                _ProductProperty)

            ValidationRules.AddRule(Of ServiceItem)(
               AddressOf ValidFixedAsset,
               _FixedAssetProperty)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf ValidCustomer,
                _CustomerProperty)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf ValidInvoiceCustomer,
                _InvoiceCustomerProperty)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf ValidServiceModel,
                _ServiceModelProperty)

            ' Rules at priority 5 run after the priority 0 checks on the same property, so the
            ' validity checks see the new value before the cascade copies data from it.
            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf CustomerChanged,
                _CustomerProperty, 5)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf FixedAssetChanged,
                _FixedAssetProperty, 5)

            ValidationRules.AddRule(Of ServiceItem)(
                AddressOf ModelChanged,
                _ServiceModelProperty, 5)

            ' Makes a Meters change, which OnChildChanged reports, also rerun the Customer rules
            ' that require a customer when active meters exist.
            ValidationRules.AddDependentProperty(_MetersProperty, _CustomerProperty)
        End Sub

        ''' <summary>
        ''' Acts only on new items. Turning the flag on loads the default text into Code. Turning it
        ''' off clears Code only when it still holds that text, so a code the user typed survives.
        ''' The Code rules are then rerun, because LoadProperty triggers none.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean

            ' A nonzero RuleState means this runs inside another rule's recheck, so nothing is
            ' changed there.
            If target.RuleState Then Return True

            If target.IsNew Then
                If target.IsAutomatic Then
                    target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                ElseIf target.Code.Equals(TransactionAutoNumber.GetDefaultText) Then
                    target.LoadProperty(Of String)(_CodeProperty, String.Empty)
                End If
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Id 0 from the cache means no model, and that passes. Otherwise the record must exist
        ''' (IsValid), and then it must be active. The first failure sets the message and stops.
        ''' </summary>
        Private Shared Function ValidServiceModel(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean
            If target.ServiceModelDetails.Id > 0 Then
                If Not target.ServiceModelDetails.IsValid Then
                    e.Description = "Service model does not exist"
                    Return False
                End If
                If Not target.ServiceModelDetails.Active Then
                    e.Description = "Service model must be active"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Same three outcomes as ValidServiceModel, applied to the linked product.
        ''' </summary>
        Private Shared Function ValidProduct(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean
            If target.ProductDetails.Id > 0 Then
                If Not target.ProductDetails.IsValid Then
                    e.Description = "Product does not exist"
                    Return False
                End If
                If Not target.ProductDetails.Active Then
                    e.Description = "Product must be active"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Beyond the existence and active checks, the asset may belong to one service item only.
        ''' </summary>
        Private Shared Function ValidFixedAsset(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean
            If target.FixedAssetDetails.Id > 0 Then
                If Not target.FixedAssetDetails.IsValid Then
                    e.Description = "Fixed asset does not exist"
                    Return False
                End If
                If Not target.FixedAssetDetails.Active Then
                    e.Description = "Fixed asset must be active"
                    Return False
                End If
                ' Looks for any other row with the same FixedAssetId, leaving out this item's own
                ' Id. Example: if asset 12 sits on item 5 and item 9 picks it, a row is found and
                ' the rule breaks.
                If ScalarCommand.RecordExists(String.Format(
                    "SELECT NULL FROM {0} WHERE {1} = @FixedAssetId AND {2} <> @Id",
                                            "[sv].[ServiceItem]", "FixedAssetId", "ServiceItemId"),
                                             New Dictionary(Of String, Object)() From {{"@FixedAssetId", target.FixedAsset},
                                                                                       {"@Id", target.Id}}) Then
                    e.Description = "Fixed asset is already linked to another service item"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Example: Customer 0 with one active meter breaks the rule, while Customer 0 with only
        ''' inactive meters passes. A customer flagged StopService yields a warning, not an error,
        ''' and only for new items or a changed customer field.
        ''' </summary>
        Private Shared Function ValidCustomer(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean
            If target.Customer <= 0 AndAlso target.Meters.Any(Function(obj) obj.Active) Then
                e.Description = "Customer is required when active meters are applied"
                Return False
            End If
            If target.Customer > 0 Then
                If Not CommonRules.ValidCustomer(target, e) Then
                    Return False
                End If
                If target.CustomerDetails.StopService Then
                    ' CustomerChanged later marks this field clean, so once that rule has run the
                    ' stop-service warning is not raised again for an unchanged customer.
                    If target.IsNew OrElse target.FieldManager.IsFieldDirty(_CustomerProperty) Then
                        e.Severity = RuleSeverity.Warning
                        e.Description = "Customer is configured to stop service"
                        Return False
                    End If
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors ValidCustomer for InvoiceCustomer. The StopService warning here reads
        ''' InvoiceCustomerDetails and the dirty state of the InvoiceCustomer field.
        ''' </summary>
        Private Shared Function ValidInvoiceCustomer(ByVal target As ServiceItem, ByVal e As RuleArgs) As Boolean
            If target.InvoiceCustomer <= 0 AndAlso target.Meters.Any(Function(obj) obj.Active) Then
                e.Description = "Invoice Customer is required when active meters are applied"
                Return False
            End If
            If target.InvoiceCustomer > 0 Then
                If Not CommonRules.ValidCustomer(target, e) Then
                    Return False
                End If
                If target.InvoiceCustomerDetails.StopService Then
                    If target.IsNew OrElse target.FieldManager.IsFieldDirty(_InvoiceCustomerProperty) Then
                        e.Severity = RuleSeverity.Warning
                        e.Description = "Customer is configured to stop service"
                        Return False
                    End If
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs once per real change. It derives the invoice customer, copies the physical address,
        ''' then picks contact data from the primary contact, from the customer's own phones and
        ''' email, or clears them. Values go through the property setters, so their own rules and
        ''' change notices fire.
        ''' </summary>
        Private Shared Function CustomerChanged(target As ServiceItem, e As RuleArgs) As Boolean

            If target.RuleState OrElse Not target.FieldManager.IsFieldDirty(_CustomerProperty) Then Return True

            ' Example: customer 40 with head office 7 gives InvoiceCustomer 7, and with head
            ' office 0 it gives 40.
            target.InvoiceCustomer = If(target.CustomerDetails.HeadOffice <> 0,
                target.CustomerDetails.HeadOffice, target.CustomerDetails.Id)

            Dim newAddress As AddressDetailInfo = target.CustomerDetails.PhysicalAddress
            target.Street = newAddress.Street
            target.Suburb = newAddress.Suburb
            target.State = newAddress.State
            target.PostCode = newAddress.PostCode
            target.Country = newAddress.Country

            If target.CustomerDetails.PrimaryContact.IsValid Then
                Dim newContact = target.CustomerDetails.PrimaryContact
                ' Trim removes the joining space when one name part is empty, so "Ann" with no
                ' last name becomes "Ann".
                target.ContactName = String.Format("{0} {1}", newContact.FirstName, newContact.LastName).Trim
                target.Telephone = newContact.Telephone
                target.Mobile = newContact.Mobile
                target.Email = newContact.Email
            ElseIf target.CustomerDetails.IsValid Then
                target.Telephone = target.CustomerDetails.Telephone1
                target.Mobile = target.CustomerDetails.Telephone2
                target.Email = target.CustomerDetails.Email
            Else
                target.ContactName = String.Empty
                target.Telephone = String.Empty
                target.Mobile = String.Empty
                target.Email = String.Empty
            End If

            ' Marking the field clean stops later rechecks of Customer, for example from meter
            ' changes, from copying over fields the user has since edited.
            target.FieldManager.GetFieldData(_CustomerProperty).MarkClean()
            Return True
        End Function

        ''' <summary>
        ''' Runs on every FixedAsset rule check; when an asset is linked it clears Product so the
        ''' two links stay exclusive. LoadProperty bypasses CanWriteProperty and does
        ''' not fire rules, so Product and UniqueIdentifier are rechecked explicitly. The recheck
        ''' uses the OnFetch state so that state-guarded rules skip. It is only done from a plain
        ''' pass, to avoid nesting.
        ''' </summary>
        Private Shared Function FixedAssetChanged(target As ServiceItem, e As RuleArgs) As Boolean
            ' Setting FixedAsset back to 0 changes nothing here: Product stays 0 and
            ' UniqueIdentifier keeps the copied serial number.
            If target.FixedAsset <= 0 Then Return True
            target.LoadProperty(_ProductProperty, 0)
            target.LoadProperty(_UniqueIdentifierProperty, target.FixedAssetDetails.SerialNumber)
            If target.RuleState = ValidationRuleState.None Then
                target.CheckRules(ValidationRuleState.OnFetch, _ProductProperty)
                target.CheckRules(ValidationRuleState.OnFetch, _UniqueIdentifierProperty)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Acts only in a plain pass after a real model change. A model with no meters or no
        ''' contracts leaves that list as it is. Once the model is marked clean, the customer rules
        ''' are rechecked, because the copied meters may now demand customers.
        ''' </summary>
        Private Shared Function ModelChanged(target As ServiceItem, e As RuleArgs) As Boolean
            If target.RuleState = ValidationRuleState.None AndAlso target.FieldManager.IsFieldDirty(_ServiceModelProperty) Then
                If target.ServiceModelDetails.Meters.Any Then
                    target.Meters.Clear()
                    target.Meters.AddRange(target.ServiceModelDetails.Meters)
                End If
                If target.ServiceModelDetails.Contracts.Any Then
                    target.Contracts.Clear()
                    target.Contracts.AddRange(target.ServiceModelDetails.Contracts)
                End If
                target.FieldManager.GetFieldData(_ServiceModelProperty).MarkClean()
                ' The OnFetch state makes state-guarded rules such as CustomerChanged skip, so
                ' this recheck validates without cascading.
                target.CheckRules(ValidationRuleState.OnFetch, _CustomerProperty)
                target.CheckRules(ValidationRuleState.OnFetch, _InvoiceCustomerProperty)
            End If

            Return True
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Data binding's IEditableObject calls are turned off for this object, so BeginEdit and
        ''' CancelEdit from bound controls are ignored.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Finds the id for a code with a parameterised scalar query, then loads through the
        ''' id-based fetch. No match yields Nothing in the nullable result and a
        ''' DoesNotExistException. Shadows hides the base overload, so callers get this lookup.
        ''' </summary>
        Public Shared Shadows Function GetObject(ByVal code As String) As ServiceItem
            Dim itemId = ScalarCommand.Execute(Of Integer?)(
                String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ServiceItemId", "[sv].[ServiceItem]", "Code"),
                                               "@Code", code)
            If itemId.HasValue Then
                Return CalvefenGeneralBusinessBase(Of ServiceItem).GetObject(itemId.Value)
            Else
                Throw New DoesNotExistException(GetType(ServiceItem))
            End If
        End Function

        Protected Overrides Sub DataPortal_Create()

            ' Id comes first because the extended property list below is keyed by it.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(Me.GetType.Name, Me.Id))
            ' For auto-numbered types, Code holds the default text until the insert fetches a real
            ' number, so no number is used by items that are never saved.
            If (Me).UseAutomaticNumbering Then
                LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If
            LoadProperty(_ContractsProperty, ServiceItemContractList.NewList)
            LoadProperty(_MetersProperty, ServiceItemMeterList.NewList)
            ' Empty child objects are created here so the address pass-through properties and the
            ' meter and contract rules have something to work on before any edit.
            LoadProperty(_AddressProperty, Address.NewObject())

            ' The base create runs last, after every field has a starting value.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads one row through the getServiceItem procedure into every field, including the
        ''' Address child built from the same reader and the audit fields. A missing row raises
        ''' DoesNotExistException. The child lists are loaded after the reader is disposed.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceItem, Integer))
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItem]"
                    cmd.Parameters.AddWithValue("@ServiceItemId", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            If .Read Then
                                LoadProperty(_IdProperty, .GetInteger("ServiceItemId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                ' Not a stored column. It follows the type's auto-number setting,
                                ' so an existing item of an auto-numbered type has a read-only
                                ' Code.
                                LoadProperty(_IsAutomaticProperty, (Me).UseAutomaticNumbering)
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                                LoadProperty(_FixedAssetProperty, .GetInteger("FixedAssetId"))
                                LoadProperty(_ServiceGroupProperty, .GetInteger("ServiceGroupId"))
                                LoadProperty(_ServiceModelProperty, .GetInteger("ServiceModelId"))
                                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
                                LoadProperty(_InvoiceCustomerProperty, .GetInteger("InvoiceCustomerId"))
                                LoadProperty(_UniqueIdentifierProperty, .GetString("UniqueIdentifier"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                                LoadProperty(_OutlookFolderProperty, .GetString("OutlookFolder"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_ContactNameProperty, .GetString("ContactName"))
                                LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                                LoadProperty(_MobileProperty, .GetString("Mobile"))
                                LoadProperty(_EmailProperty, .GetString("EmailAddress"))
                                LoadProperty(_AddressProperty, Address.GetObject(dr))
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            Else
                                Throw New DoesNotExistException(GetType(ServiceItem))
                            End If
                        End With
                    End Using
                End Using

                ' Extended properties and the contract and meter lists load only after the main
                ' row has set Id.
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ServiceItem).Name, Me.Id))
                LoadProperty(_ContractsProperty, ServiceItemContractList.GetList(Me.Id))
                LoadProperty(_MetersProperty, ServiceItemMeterList.GetList(Me.Id))
            End Using
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Insert and update share DoInsertUpdate and run inside a TransactionScope, so the merge,
        ''' the child updates and the log entry all fall within one ambient transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The delete runs by id through deleteServiceItem. The log entry is written first, inside
        ''' the same transaction scope as the delete.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceItem, Integer))
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceItem]"
                    With cmd
                        .Parameters.AddWithValue("@ServiceItemId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The order matters here. The inactive check runs before any write. The code number is
        ''' taken just before the parameters are read. The parent row is merged before the children
        ''' so they can use its final Id, and audit fields and the log entry follow the merge.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Applies only when an existing item is being saved as inactive. Passing True asks
                ' the inactive rule to act on a refusal rather than just return it.
                If Not MyBase.IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(ServiceItem), Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceItem]"
                    With cmd
                        ' Input/output, so one merge procedure can take the current Id and hand
                        ' back the id the database keeps, which is loaded back after the call.
                        Dim idParam = .Parameters.AddWithValue("@ServiceItemId", Me.Id)
                        idParam.Direction = ParameterDirection.InputOutput

                        ' Sent as the local time, and the procedure's output value becomes the
                        ' recorded modification time.
                        Dim lastModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        lastModifiedOn.Direction = ParameterDirection.InputOutput

                        ' The real number is drawn only on the first save of an automatic item.
                        ' Updates keep the code already stored.
                        If Me.IsAutomatic AndAlso (Me).IsNew Then
                            LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType))
                        End If

                        With .Parameters
                            .AddWithValue("@Code", Me.Code)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@ExtendedDescription", Me.ExtendedDescription)
                            .AddWithValue("@IsActive", Me.Active)
                            .AddWithValue("@ProductId", Me.Product)
                            .AddWithValue("@FixedAssetId", Me.FixedAsset)
                            .AddWithValue("@ServiceGroupId", Me.ServiceGroup)
                            .AddWithValue("@ServiceModelId", Me.ServiceModel)
                            .AddWithValue("@SortCodeId", Me.SortCode)
                            .AddWithValue("@CustomerId", Me.Customer)
                            .AddWithValue("@InvoiceCustomerId", Me.InvoiceCustomer)
                            'Ensure when related to fixed asset that the identifier is synchronised
                            .AddWithValue("@UniqueIdentifier", IIf((Me).IsNew OrElse Me.FixedAsset = 0, Me.UniqueIdentifier, DBNull.Value))
                            .AddWithValue("@SerialNumberId", DBNull.Value)
                            .AddWithValue("@DocumentFolder", Me.DocumentFolder)
                            .AddWithValue("@OutlookFolder", Me.OutlookFolder)
                            .AddWithValue("@ContactName", Me.ContactName)
                            .AddWithValue("@Telephone", Me.Telephone)
                            .AddWithValue("@Mobile", Me.Mobile)
                            .AddWithValue("@EmailAddress", Me.Email)
                            .AddWithValue("@Street", Me.Street)
                            .AddWithValue("@Suburb", Me.Suburb)
                            .AddWithValue("@State", Me.State)
                            .AddWithValue("@PostCode", Me.PostCode)
                            .AddWithValue("@Country", Me.Country)
                            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With
                        .ExecuteNonQuery()

                        ' Needed for new rows, whose stored id comes back here before the children
                        ' are saved.
                        LoadProperty(_IdProperty, CType(idParam.Value, Integer))

                        _LastModifiedDateTime = CType(lastModifiedOn.Value, DateTime)
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' IsNew is still true during the insert, because the data portal marks the
                        ' object old only after this method returns, so creation audit fields are
                        ' filled only for new rows.
                        If MyBase.IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If
                        ' Saves every child held by the field manager, such as the contract and
                        ' meter lists and the address, after the parent row and Id are in place.
                        FieldManager.UpdateChildren(Me)

                        ' The same IsNew test chooses Add or Update as the logged action.
                        ApplicationLog.WriteEntry(Me.Id, Me.GetType, If((Me).IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Update))

                    End With
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "ILockableObject"

        ''' <summary>
        ''' Private interface members expose Id and Description to locking code without adding
        ''' public members.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

#End Region

#Region "ICloneAsNew"

        ''' <summary>
        ''' Turns a fetched item into an unsaved copy: MarkNew makes the next save an insert, a
        ''' fresh Id and Active = True are set, and Code is reset to the default text or emptied.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
            SetProperty(_ActiveProperty, True)
            LoadProperty(_CodeProperty, If((Me).UseAutomaticNumbering,
                                               TransactionAutoNumber.GetDefaultText, String.Empty))
            ' LoadProperty fires no rules, so the Code rules, including the duplicate check, are
            ' rerun here.
            PropertyHasChanged(_CodeProperty.Name)
        End Sub

#End Region

#Region "INotesExist"

        ''' <summary>
        ''' Nothing in the nullable field means not yet asked. The first read checks whether this
        ''' item's row has a non-null Notes column, and the result stays cached until
        ''' ResetExistsStatus clears it.
        ''' </summary>
        Private ReadOnly Property NotesExist As Boolean Implements INotesExist.NotesExist
            Get
                If Not ReadProperty(_NotesExistsProperty).HasValue Then
                    LoadProperty(_NotesExistsProperty, ScalarCommand.RecordExists(
                        String.Format("SELECT NULL FROM {0} 
                                                                                        WHERE {1} = @Id 
                                                                                        AND {2} IS NOT NULL", "[sv].[ServiceItem]", "ServiceItemId", "Notes"),
                                                                                        "@Id", Me.Id))
                End If
                Return GetProperty(_NotesExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(c) c.NotesExist)
        ''' <summary>
        ''' Loading an empty nullable makes the next NotesExist read query again.
        ''' </summary>
        Private Sub ResetExistsStatus() Implements INotesExist.ResetExistsStatus
            LoadProperty(_NotesExistsProperty, New Nullable(Of Boolean))
        End Sub

#End Region

#Region "IRemindersExist"

        ''' <summary>
        ''' Cached in the same way as NotesExist. The query looks for reminders whose ObjectId
        ''' equals this Id, filtered on a fixed ReminderTypeId value and IsComplete = 0.
        ''' </summary>
        Private ReadOnly Property RemindersExist As Boolean Implements IRemindersExist.RemindersExist
            Get
                If Not ReadProperty(_RemindersExistsProperty).HasValue Then
                    If Not ReadProperty(_RemindersExistsProperty).HasValue Then
                        LoadProperty(_RemindersExistsProperty,
                                              ScalarCommand.RecordExists(
                                                  String.Format("SELECT NULL FROM {0}
                                                                                             WHERE ({1} = 10)
                                                                                             AND ({2} = 0) 
                                                                                             AND {3} = @Id", "[cm].[Reminder]", "ReminderTypeId", "IsComplete", "ObjectId"), "@Id", Id))
                    End If
                End If
                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(c) c.RemindersExist)
        ''' <summary>
        ''' Clearing the cached value makes the next RemindersExist read query again.
        ''' </summary>
        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus
            LoadProperty(_RemindersExistsProperty, New Nullable(Of Boolean))
        End Sub

#End Region

#Region "IServiceItemRules"

        ''' <summary>
        ''' These private members let rules written against IServiceItemRules, such as
        ''' CommonRules.ValidServiceGroup, read the Id, the active flag and the service group
        ''' details.
        ''' </summary>
        Private ReadOnly Property IServiceItemRules_Id As Integer Implements IServiceItemRules.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property IsActive As Boolean Implements IServiceItemRules.IsActive
            Get
                Return Active
            End Get
        End Property

        Private ReadOnly Property GroupDetails As ServiceGroupDetailInfo Implements IServiceItemRules.GroupDetails
            Get
                Return ServiceGroupDetails
            End Get
        End Property

#End Region

    End Class

End Namespace
