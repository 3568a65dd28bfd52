' Represents one fixed asset as an editable CSLA business object, with its registered fields, its
' child collections and the existence checks for attached documents, activities, pictures, case
' files, notes and reminders. Lookup keys such as group, asset type, location and supplier are
' checked by validation rules through private detail properties. Each detail property fetches its
' lookup record again whenever its cached record no longer matches the current key.
' DataPortal_Create and DataPortal_Fetch fill the fields and load the child lists, and both insert
' and update go through DoInsertUpdate. DoInsertUpdate runs the merge stored procedure, reads back
' the Id and timestamp, and then saves the children. With automatic numbering, Code holds the
' generator's default text until a new record is saved, and only then does DoInsertUpdate swap in
' the next real number.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.LockManagement
Imports Calvefen.Vision.Platform.Core.MultiCompany
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.ContactManagement
Imports Calvefen.Vision.Platform.Core.ObjectLinking
Imports Calvefen.Vision.Platform.Security

Namespace FixedAssets

    ''' <summary>
    ''' Vision fixed asset
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FixedAsset
        Inherits CalvefenBusinessBase(Of FixedAsset)
        Implements ILockableObject, IExtendedProperty, ICloneAsNew, IPictureList, IDocumentStoreList,
                   IActivityStoreList, ICaseFileStoreList, INotesExist, IRemindersExist,
                   IFixedAssetRules, IAutoNoOverride

#Region " Business Methods "

#Region " Property Registrations "

        ''' <summary>
        ''' Every field goes through these registered PropertyInfo objects, so GetProperty,
        ''' SetProperty, LoadProperty and ReadProperty can find it by name. The lambda tells the
        ''' framework which public or private property each one backs.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Private Shared ReadOnly _AcquisitionRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AcquisitionRemarks)
        Private Shared ReadOnly _DisposalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DisposalRemarks)
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _AssetTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AssetType)
        Private Shared ReadOnly _PropertyTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PropertyType)
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureList) = RegisterProperty(Of PictureList)(Function(c) c.Pictures)
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c) c.Documents)
        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(c) c.Activities)
        ''' <summary>
        ''' These four flags cache a cheap existence query for when the matching list has not been
        ''' loaded. Once the list is loaded, the *Exist properties answer from the list and the flag
        ''' is no longer read.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DocumentsExist)
        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivitiesExist)
        Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFilesExist)
        Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PicturesExist)
        Private Shared ReadOnly _TechnicalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TechnicalRemarks)
        Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Make)
        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)
        Private Shared ReadOnly _ModelYearProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ModelYear)
        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
        Private Shared ReadOnly _WarrantyExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.WarrantyExpiryDate)
        Private Shared ReadOnly _MaintenanceRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceRemarks)
        Private Shared ReadOnly _AssetConditionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AssetCondition)
        Private Shared ReadOnly _UnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnderMaintenance)
        Private Shared ReadOnly _NextMaintenanceDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.NextMaintenanceDate)
        Private Shared ReadOnly _MaintenanceSupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.MaintenanceSupplier)
        Private Shared ReadOnly _InsurancePolicyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.InsurancePolicy)
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Private Shared ReadOnly _CustodianProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Custodian)
        Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
        ''' <summary>
        ''' Marked LazyLoad, but DataPortal_Create and DataPortal_Fetch both load this list straight
        ''' away, so in practice it is always present after either one.
        ''' </summary>
        Private Shared ReadOnly _InsurancesProperty As PropertyInfo(Of FixedAssetInsuranceList) = RegisterProperty(Of FixedAssetInsuranceList)(Function(c) c.Insurances, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _DepreciationBooksProperty As PropertyInfo(Of FixedAssetDepreciationBookList) = RegisterProperty(Of FixedAssetDepreciationBookList)(Function(c) c.DepreciationBooks)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties, RelationshipTypes.Child)
        ''' <summary>
        ''' These cached lookup records are for validation only. Each getter below fetches its
        ''' record again when the stored record's Id no longer equals the key field it describes.
        ''' </summary>
        Private Shared ReadOnly _GroupDetails As PropertyInfo(Of FixedAssetGroupDetailInfo) = RegisterProperty(Of FixedAssetGroupDetailInfo)(Function(c) c.GroupDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _SortCodeDetails As PropertyInfo(Of SortCodeDetailInfo) = RegisterProperty(Of SortCodeDetailInfo)(Function(c) c.SortCodeDetails, RelationshipTypes.PrivateField)
        Private Shared ReadOnly _AssetTypeDetails As PropertyInfo(Of AssetTypeDetailInfo) = RegisterProperty(Of AssetTypeDetailInfo)(Function(c) c.AssetTypeDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _PropertyTypeDetails As PropertyInfo(Of PropertyTypeDetailInfo) = RegisterProperty(Of PropertyTypeDetailInfo)(Function(c) c.PropertyTypeDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _LocationDetails As PropertyInfo(Of LocationDetailInfo) = RegisterProperty(Of LocationDetailInfo)(Function(c) c.LocationDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _AssetConditionDetails As PropertyInfo(Of AssetConditionDetailInfo) = RegisterProperty(Of AssetConditionDetailInfo)(Function(c) c.AssetConditionDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _CustodianDetails As PropertyInfo(Of CustodianDetailInfo) = RegisterProperty(Of CustodianDetailInfo)(Function(c) c.CustodianDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _MaintenanceSupplierDetails As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.MaintenanceSupplierDetails, RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(c) c.CaseFiles)
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
        ''' <summary>
        ''' Nullable on purpose: Nothing means the database has not been asked yet, and the Reset
        ''' methods put Nothing back to force a new query.
        ''' </summary>
        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(c) c.NotesExist)
        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(c) c.RemindersExist)

#End Region

        ''' <summary>
        ''' Gets the unique id of the fixed asset
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                ' On create this holds the value from GetNextId. After every save DoInsertUpdate
                ' replaces it with the value the merge procedure returns.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the code of the fixed asset
        ''' </summary>
        <Required(), StringLength(25)>
        Public Property Code As String
            Get
                ' When IsAutomatic is True on a new record, this holds
                ' TransactionAutoNumber.GetDefaultText until DoInsertUpdate puts in the next
                ' generated number.
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                ' SetProperty checks the overridden CanWriteProperty, so a direct write to Code is
                ' refused while IsAutomatic is True. Internal code that needs to change it uses
                ' LoadProperty.
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the description of the fixed asset
        ''' </summary>
        <Required(), StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the extended description of the fixed asset
        ''' </summary>
        <StringLength(100)>
        Public Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the sort code id
        ''' </summary>
        Public Property SortCode As Integer
            Get
                ' ValidSortCode only checks the sort code when the resolved SortCodeDetails has a
                ' positive Id. A key that resolves to a detail Id of zero or less passes that rule
                ' unchecked.
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the analysis code id
        ''' </summary>
        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the group id
        ''' </summary>
        <Required()>
        Public Property Group As Integer
            Get
                ' Besides the Required attribute, ValidFixedAssetGroup checks this key through the
                ' IFixedAssetRules members at the end of the class.
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the document folder of the fixed asset
        ''' </summary>
        Public Property DocumentFolder As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the acquisition remarks of the fixed asset
        ''' </summary>
        Public Property AcquisitionRemarks As String
            Get
                Return GetProperty(_AcquisitionRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AcquisitionRemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the disposal remarks of the fixed asset
        ''' </summary>
        Public Property DisposalRemarks As String
            Get
                Return GetProperty(_DisposalRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DisposalRemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the remarks of the fixed asset
        ''' </summary>
        Public Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if the fixed asset is active
        ''' </summary>
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the asset type of the fixed asset
        ''' </summary>
        Public Property AssetType As Integer
            Get
                Return GetProperty(_AssetTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AssetTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the property type of the fixed asset
        ''' </summary>
        Public Property PropertyType As Integer
            Get
                Return GetProperty(_PropertyTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PropertyTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Return the collection of pictures against this fixed asset
        ''' </summary>
        Public ReadOnly Property Pictures() As PictureList Implements IPictureList.Pictures
            Get
                ' The list is loaded on first read and then cached for the life of the object.
                ' Unlike Activities and CaseFiles, later reads do not refresh it.
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesProperty, PictureList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Return the collection of documents against this fixed asset
        ''' </summary>
        Public ReadOnly Property Documents() As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                ' Loaded once and cached. DocumentsExist depends on whether this field has been
                ' loaded to decide whether it can answer without a database query.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Return the collection of activities against this fixed asset
        ''' </summary>
        Public ReadOnly Property Activities() As ActivityStoreList Implements IActivityStoreList.Activities
            Get
                ' On first read the list is loaded. Every later read calls RefreshList, so each
                ' access to Activities goes back to the store and reflects changes made elsewhere.
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns true if and only if there are document links against this record
        ''' </summary>
        Public ReadOnly Property DocumentsExist() As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' If the list is already in memory, it is used, so unsaved additions count.
                ' Otherwise DocumentStoreList.Exists runs once and its answer is cached in the
                ' flag until the object is discarded.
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

        ''' <summary>
        ''' Returns true if and only if there are activities against this record
        ''' </summary>
        Public ReadOnly Property ActivitiesExist() As Boolean Implements IActivityStoreList.ActivitiesExist
            Get
                ' Going through Activities here also triggers its RefreshList, so when the list is
                ' loaded this answer is always freshly queried.
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    Return Activities.Any
                Else
                    If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                        LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_ActivitiesExistProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Return a value indicating if case files are attached to the fixed asset
        ''' </summary>
        Public ReadOnly Property CaseFilesExist() As Boolean Implements ICaseFileStoreList.CaseFilesExist
            Get
                ' When the list is loaded, reading CaseFiles refreshes it before Any is tested. In
                ' the other branch the inner test on the list field is always true, so the Exists
                ' query runs and overwrites the flag on every read until the list is loaded.
                If FieldManager.FieldExists(_CaseFilesProperty) Then
                    Return CaseFiles.Any
                Else
                    If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                        LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_CaseFilesExistProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Return a value indicating if pictures are attached to the fixed asset
        ''' </summary>
        Public ReadOnly Property PicturesExist() As Boolean Implements IPictureList.PicturesExist
            Get
                ' Uses the in-memory picture list when it exists. In the other branch the inner
                ' test on the list field is always true, so PictureList.Exists is queried again on
                ' every read.
                If FieldManager.FieldExists(_PicturesProperty) Then
                    Return Pictures.Any
                Else
                    If Not FieldManager.FieldExists(_PicturesProperty) Then
                        LoadProperty(_PicturesExistProperty, PictureList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_PicturesExistProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the technical remarks of the fixed asset
        ''' </summary>
        Public Property TechnicalRemarks As String
            Get
                Return GetProperty(_TechnicalRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TechnicalRemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the make of the fixed asset
        ''' </summary>
        <StringLength(50)>
        Public Property Make As String
            Get
                Return GetProperty(_MakeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MakeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the model of the fixed asset
        ''' </summary>
        <StringLength(50)>
        Public Property Model As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ModelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the model year of the asset
        ''' </summary>
        Public Property ModelYear As Integer?
            Get
                ' Nullable so that an unknown year can be stored. DoInsertUpdate only adds the
                ' @ModelYear parameter when a value is present.
                Return GetProperty(_ModelYearProperty)
            End Get
            Set(ByVal value As Integer?)
                SetProperty(_ModelYearProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the serial number of the fixed asset
        ''' </summary>
        Public Property SerialNumber As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SerialNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the warranty expiry date of the fixed asset
        ''' </summary>
        Public Property WarrantyExpiryDate As Date?
            Get
                ' Nullable. When empty, the @WarrantyExpiryDate parameter is left out of the merge
                ' call entirely instead of being sent as a value.
                Return GetProperty(_WarrantyExpiryDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_WarrantyExpiryDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maintenance remarks of the fixed asset
        ''' </summary>
        Public Property MaintenanceRemarks As String
            Get
                Return GetProperty(_MaintenanceRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MaintenanceRemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the asset condition of the fixed asset
        ''' </summary>
        Public Property AssetCondition As Integer
            Get
                Return GetProperty(_AssetConditionProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AssetConditionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if the fixed asset is under maintenance
        ''' </summary>
        Public Property UnderMaintenance As Boolean
            Get
                Return GetProperty(_UnderMaintenanceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UnderMaintenanceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the next maintenance date of the fixed asset
        ''' </summary>
        Public Property NextMaintenanceDate As Date?
            Get
                ' Nullable like the warranty date. The @NextMaintenanceDate parameter is only
                ' added when a date is set.
                Return GetProperty(_NextMaintenanceDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_NextMaintenanceDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maintenance supplier id
        ''' </summary>
        Public Property MaintenanceSupplier As Integer
            Get
                ' Key of the maintenance supplier. ValidMaintenanceSupplier resolves it through
                ' SupplierDetailInfo and rejects missing or inactive suppliers.
                Return GetProperty(_MaintenanceSupplierProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_MaintenanceSupplierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the insurance policy id
        ''' </summary>
        Public Property InsurancePolicy As Integer
            Get
                Return GetProperty(_InsurancePolicyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_InsurancePolicyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the location of the fixed asset
        ''' </summary>
        Public Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the custodian of the fixed asset
        ''' </summary>
        Public Property Custodian As Integer
            Get
                Return GetProperty(_CustodianProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustodianProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the barcode of the fixed asset
        ''' </summary>
        Public Property Barcode As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BarcodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets the collection of fixed asset insurances
        ''' </summary>
        Public ReadOnly Property Insurances As FixedAssetInsuranceList
            Get
                ' Child collection keyed by this asset's Id. Changes inside it reach the parent
                ' through OnChildChanged, and they are saved by FieldManager.UpdateChildren after
                ' the merge.
                Return GetProperty(_InsurancesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of fixed asset depreciation books
        ''' </summary>
        Public ReadOnly Property DepreciationBooks As FixedAssetDepreciationBookList
            Get
                ' Always loaded by Create and Fetch. It is saved with the other children after the
                ' asset row is merged, so it is saved with the Id the procedure returned.
                Return GetProperty(_DepreciationBooksProperty)
            End Get
        End Property

#Region " Extended Property "

        ''' <summary>
        ''' Gets the collection of assigned extended properties
        ''' </summary>
        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                ' Registered as a Child relationship and loaded using the class name plus Id. That
                ' way the list is bound to this record type, including the temporary Id given on
                ' create.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Detail Properties "

        ''' <summary>
        ''' The record is refetched when it is missing or stale. For example, if Group changes from
        ''' 3 to 7, the next read finds the cached Id 3 does not equal 7 and calls GetObject(7).
        ''' IFixedAssetRules.GroupDetails passes this to the shared group rule.
        ''' </summary>
        Private ReadOnly Property GroupDetails As FixedAssetGroupDetailInfo
            Get
                If Not FieldManager.FieldExists(_GroupDetails) OrElse ReadProperty(_GroupDetails).Id <> Group Then
                    LoadProperty(_GroupDetails, FixedAssetGroupDetailInfo.GetObject(Group))
                End If
                Return GetProperty(_GroupDetails)
            End Get
        End Property
        ''' <summary>
        ''' Same stale check as GroupDetails, keyed on SortCode. ValidSortCode tests
        ''' FixedAssetActive on this record instead of a plain Active flag.
        ''' </summary>
        Private ReadOnly Property SortCodeDetails As SortCodeDetailInfo
            Get
                If Not FieldManager.FieldExists(_SortCodeDetails) OrElse ReadProperty(_SortCodeDetails).Id <> SortCode Then
                    LoadProperty(_SortCodeDetails, SortCodeDetailInfo.GetObject(SortCode))
                End If
                Return GetProperty(_SortCodeDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when AssetType changes. ValidAssetType reads it three times, but only the first
        ''' read can trigger a fetch.
        ''' </summary>
        Private ReadOnly Property AssetTypeDetails As AssetTypeDetailInfo
            Get
                If Not FieldManager.FieldExists(_AssetTypeDetails) OrElse ReadProperty(_AssetTypeDetails).Id <> AssetType Then
                    LoadProperty(_AssetTypeDetails, AssetTypeDetailInfo.GetObject(AssetType))
                End If
                Return GetProperty(_AssetTypeDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when PropertyType no longer matches the cached record's Id.
        ''' </summary>
        Private ReadOnly Property PropertyTypeDetails As PropertyTypeDetailInfo
            Get
                If Not FieldManager.FieldExists(_PropertyTypeDetails) OrElse ReadProperty(_PropertyTypeDetails).Id <> PropertyType Then
                    LoadProperty(_PropertyTypeDetails, PropertyTypeDetailInfo.GetObject(PropertyType))
                End If
                Return GetProperty(_PropertyTypeDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when Location no longer matches the cached record's Id.
        ''' </summary>
        Private ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                If Not FieldManager.FieldExists(_LocationDetails) OrElse ReadProperty(_LocationDetails).Id <> Location Then
                    LoadProperty(_LocationDetails, LocationDetailInfo.GetObject(Location))
                End If
                Return GetProperty(_LocationDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when AssetCondition no longer matches the cached record's Id.
        ''' </summary>
        Private ReadOnly Property AssetConditionDetails As AssetConditionDetailInfo
            Get
                If Not FieldManager.FieldExists(_AssetConditionDetails) OrElse ReadProperty(_AssetConditionDetails).Id <> AssetCondition Then
                    LoadProperty(_AssetConditionDetails, AssetConditionDetailInfo.GetObject(AssetCondition))
                End If
                Return GetProperty(_AssetConditionDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when Custodian no longer matches the cached record's Id.
        ''' </summary>
        Private ReadOnly Property CustodianDetails As CustodianDetailInfo
            Get
                If Not FieldManager.FieldExists(_CustodianDetails) OrElse ReadProperty(_CustodianDetails).Id <> Custodian Then
                    LoadProperty(_CustodianDetails, CustodianDetailInfo.GetObject(Custodian))
                End If
                Return GetProperty(_CustodianDetails)
            End Get
        End Property
        ''' <summary>
        ''' Reloaded when MaintenanceSupplier no longer matches the cached record's Id.
        ''' </summary>
        Private ReadOnly Property MaintenanceSupplierDetails As SupplierDetailInfo
            Get
                If Not FieldManager.FieldExists(_MaintenanceSupplierDetails) OrElse ReadProperty(_MaintenanceSupplierDetails).Id <> MaintenanceSupplier Then
                    LoadProperty(_MaintenanceSupplierDetails, SupplierDetailInfo.GetObject(MaintenanceSupplier))
                End If
                Return GetProperty(_MaintenanceSupplierDetails)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Return the collection of case files against this fixed asset
        ''' </summary>
        Public ReadOnly Property CaseFiles() As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
            Get
                ' Behaves like Activities: the first read loads the list, and every later read
                ' calls RefreshList, so CaseFilesExist also requeries whenever the list is
                ' present.
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_CaseFilesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property


        ''' <summary>
        ''' Asks the auto-number generator whether numbering is turned on for this type. It is
        ''' private, so the class reaches it by casting itself to IAutoNoOverride.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

        ''' <summary>
        ''' Per-record switch for generated codes. CanWriteProperty only lets it change when
        ''' UseAutomaticNumbering is True, and changing it runs IsAutomaticUpdated, which rewrites
        ''' Code on new records.
        ''' </summary>
        Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property

#End Region

#Region " Validation "

        ''' <summary>
        ''' Override default child changed logic to allow specific properties to be raised
        ''' </summary>
        ''' <param name="e"></param>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            ' Turns change events from child lists and their items into a change of the matching
            ' parent property. Rules and bindings attached to Insurances, DepreciationBooks or
            ' ExtendedProperties therefore fire when a child edits.
            If TypeOf e.ChildObject Is FixedAssetInsurance OrElse
                TypeOf e.ChildObject Is FixedAssetInsuranceList Then
                PropertyHasChanged(_InsurancesProperty.Name)
            ElseIf TypeOf e.ChildObject Is FixedAssetDepreciationBookList OrElse
                TypeOf e.ChildObject Is FixedAssetDepreciationBook Then
                PropertyHasChanged(_DepreciationBooksProperty.Name)
            ElseIf TypeOf e.ChildObject Is ExtendedPropertyList OrElse
                TypeOf e.ChildObject Is ExtendedProperty Then
                PropertyHasChanged(_ExtendedPropertiesProperty.Name)
            ElseIf TypeOf e.ChildObject Is FixedAssetDepreciationBookList OrElse
                TypeOf e.ChildObject Is FixedAssetDepreciationBook Then
                PropertyHasChanged(_DepreciationBooksProperty.Name)
            End If
            ' Called last so the framework's own child-changed handling still runs after the
            ' property notices above.
            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' Returns the description of the object
        ''' </summary>
        Private ReadOnly Property ILockableObjectDescription() As String Implements ILockableObject.Description
            Get
                ' Gives the lock manager the same text as Description through an explicit
                ' interface member.
                Return Description
            End Get
        End Property

        ''' <summary>
        ''' Gets the id of the object
        ''' </summary>
        Private ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
            Get
                ' Gives the lock manager the same Id as the public property.
                Return Id
            End Get

        End Property

        ''' <summary>
        ''' Will clone a record with a new id
        ''' This id can then be saved as a new record
        ''' </summary>
        Private Overloads Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' MarkNew makes the next save go through DataPortal_Insert. The copy's children and
            ' remaining fields are kept, and the Id is replaced so the copy is not keyed to the
            ' original.
            MarkNew()
            ' Id has no public setter, so the new key is written through the registered property.
            SetProperty(_IdProperty, GetNextId)

            'load the auto number code if it is used
            LoadProperty(_CodeProperty, If(CType(Me, IAutoNoOverride).UseAutomaticNumbering _
                                           , TransactionAutoNumber.GetDefaultText, String.Empty))

            'set inactive properties
            SetProperty(_ActiveProperty, True)

            ' LoadProperty above does not run rules, so this triggers the Code rules, including
            ' the duplicate check, against the reset value.
            PropertyHasChanged(_CodeProperty.Name)
        End Sub

        ''' <summary>
        ''' Returns true if any notes
        ''' exist for the current fixed asset.
        ''' </summary>
        Private ReadOnly Property NotesExist() As Boolean Implements INotesExist.NotesExist
            Get

                ' The first read asks whether this asset's row has a non-null Notes column, and
                ' the answer is kept. Later reads reuse it until ResetExistsStatus clears it.
                If Not ReadProperty(_NotesExistsProperty).HasValue() Then

                    LoadProperty(_NotesExistsProperty,
                        ScalarCommand.RecordExists("SELECT NULL FROM [fa].[FixedAsset] 
                                                                                        WHERE FixedAssetId = @Id 
                                                                                        AND Notes IS NOT NULL", "@Id", Id))

                End If

                ' The flag was filled just above if it was empty, so the default of False only
                ' matters if the query returned nothing.
                Return GetProperty(_NotesExistsProperty).GetValueOrDefault

            End Get
        End Property

        ''' <summary>
        ''' Resets the notes exists flag
        ''' </summary>
        Private Sub ResetExistsStatus() Implements INotesExist.ResetExistsStatus

            ' Setting the flag back to Nothing makes the next NotesExist read query the table
            ' again.
            LoadProperty(_NotesExistsProperty,
                         CType(Nothing, Boolean?))

        End Sub

        ''' <summary>
        ''' Returns true if the fixed asset
        ''' has open reminders.
        ''' </summary>
        Private ReadOnly Property RemindersExist() As Boolean Implements IRemindersExist.RemindersExist
            Get
                ' Counts only reminders that are not complete, of the single reminder type fixed
                ' in the query, whose ObjectId is this asset's Id. The result is cached until
                ' ResetExistStatus.
                If Not ReadProperty(_RemindersExistsProperty).HasValue Then
                    LoadProperty(_RemindersExistsProperty,
                        ScalarCommand.RecordExists("SELECT NULL FROM [cm].[Reminder]
                                                                                             WHERE (ReminderTypeId = 8)
                                                                                             AND (IsComplete = 0) 
                                                                                             AND ObjectId = @Id", "@Id", Id))

                End If

                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault

            End Get
        End Property

        ''' <summary>
        ''' Resets the reminder exists flag
        ''' </summary>
        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus

            ' Clears the cached answer so that RemindersExist queries again on its next read.
            LoadProperty(_RemindersExistsProperty, CType(Nothing, Nullable(Of Boolean)))

        End Sub

        ''' <summary>
        ''' Adds two locks on top of the base permissions. Code is read-only while IsAutomatic is
        ''' True, and IsAutomatic is read-only when the type has automatic numbering turned off.
        ''' Since Fetch loads IsAutomatic from UseAutomaticNumbering, a fetched record with
        ''' numbering off has IsAutomatic False and cannot switch it on.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' for automatic numbering on fixed asset code
            If propertyName.Equals(NameOf(Code)) AndAlso IsAutomatic = True Then
                Return False
            ElseIf propertyName.Equals(NameOf(IsAutomatic)) _
                    AndAlso Not CType(Me, IAutoNoOverride).UseAutomaticNumbering Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Set up the validation rules for this object
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            ' Base rules are added first, and the rules for this type are then added on top of
            ' them.
            MyBase.AddBusinessRules()

            With ValidationRules

                ' Checks that Code is unique in the Code column of [fa].[FixedAsset], excluding
                ' this record by its FixedAssetId so that saving an existing asset does not clash
                ' with itself. The trailing 0 is the rule priority.
                .AddRule(Of Object, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                                                         New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty,
                                                          "[fa].[FixedAsset]",
                                                          "Code",
                                                          "FixedAssetId",
                                                          Nothing), 0)


                ' This rule does not validate anything. It keeps Code in step with IsAutomatic
                ' whenever that flag changes.
                .AddRule(Of FixedAsset)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
                ' Each of these lookup rules skips a key whose resolved detail Id is zero or less.
                ' A positive Id must exist and be active.
                .AddRule(Of FixedAsset)(AddressOf ValidAssetType, _AssetTypeProperty)
                .AddRule(Of FixedAsset)(AddressOf ValidAssetCondition, _AssetConditionProperty)
                .AddRule(Of FixedAsset)(AddressOf ValidCustodian, _CustodianProperty)
                .AddRule(Of FixedAsset)(AddressOf ValidLocation, _LocationProperty)
                .AddRule(Of FixedAsset)(AddressOf ValidPropertyType, _PropertyTypeProperty)
                .AddRule(Of FixedAsset)(AddressOf ValidMaintenanceSupplier, _MaintenanceSupplierProperty)

                ' Typed on the IFixedAssetRules interface so that the shared rule only sees Id,
                ' IsActive and GroupDetails through the private members at the end of the class.
                .AddRule(Of IFixedAssetRules)(AddressOf Validation.CommonRules.ValidFixedAssetGroup, _GroupProperty)

                .AddRule(Of FixedAsset)(AddressOf ValidSortCode, _SortCodeProperty)

                'Checks the document folder is accessible over the network
                .AddRule(AddressOf Validation.CommonRules.DocumentFolderIsOnNetwork, _DocumentFolderProperty)

            End With

        End Sub


        ''' <summary>
        ''' Returns True at once unless RuleState is None, and only changes Code on unsaved records.
        ''' Existing records keep the code they were saved with.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(target As FixedAsset, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True
            If target.IsNew Then
                ' Switching on loads the generator's default text. Switching off clears Code only
                ' if it still holds that default text. For example, a new asset showing the
                ' default text becomes empty, so the Required rule then asks the user for a real
                ' code.
                If target.IsAutomatic Then
                    ' set the new transaction number from generator
                    target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                Else
                    If target.Code.Equals(TransactionAutoNumber.GetDefaultText) Then
                        target.LoadProperty(_CodeProperty, String.Empty)
                    End If
                End If
                ' LoadProperty above bypasses validation, so the Code rules are run again by hand
                ' to update the required and duplicate results.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
            End If
            ' Always returns True, so this rule itself never marks the object invalid.
            Return True
        End Function

        ''' <summary>
        ''' Reading AssetTypeDetails may fetch the lookup. A positive detail Id that reports IsValid
        ''' False gives "does not exist", and an existing but inactive type gives "must be active".
        ''' </summary>
        Private Shared Function ValidAssetType(target As FixedAsset, e As RuleArgs) As Boolean

            If target.AssetTypeDetails.Id > 0 Then

                If Not target.AssetTypeDetails.IsValid Then

                    e.Description = "Asset type does not exist"
                    Return False

                End If

                If Not target.AssetTypeDetails.Active Then

                    e.Description = "Asset type must be active"
                    Return False

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Same pattern as ValidAssetType, applied to the asset condition lookup.
        ''' </summary>
        Private Shared Function ValidAssetCondition(target As FixedAsset, e As RuleArgs) As Boolean

            If target.AssetConditionDetails.Id > 0 Then

                If Not target.AssetConditionDetails.IsValid Then

                    e.Description = "Asset condition does not exist"
                    Return False

                End If

                If Not target.AssetConditionDetails.Active Then

                    e.Description = "Asset condition must be active"
                    Return False

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Same pattern, applied to the custodian lookup.
        ''' </summary>
        Private Shared Function ValidCustodian(target As FixedAsset, e As RuleArgs) As Boolean

            If target.CustodianDetails.Id > 0 Then

                If Not target.CustodianDetails.IsValid Then

                    e.Description = "Custodian does not exist"
                    Return False

                End If

                If Not target.CustodianDetails.Active Then

                    e.Description = "Custodian must be active"
                    Return False

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Same pattern, applied to the location lookup.
        ''' </summary>
        Private Shared Function ValidLocation(target As FixedAsset, e As RuleArgs) As Boolean

            If target.LocationDetails.Id > 0 Then

                If Not target.LocationDetails.IsValid Then

                    e.Description = "Location does not exist"
                    Return False

                End If

                If Not target.LocationDetails.Active Then

                    e.Description = "Location must be active"
                    Return False

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Same pattern, applied to the property type lookup.
        ''' </summary>
        Private Shared Function ValidPropertyType(target As FixedAsset, e As RuleArgs) As Boolean

            If target.PropertyTypeDetails.Id > 0 Then

                If Not target.PropertyTypeDetails.IsValid Then

                    e.Description = "Property type does not exist"
                    Return False

                End If

                If Not target.PropertyTypeDetails.Active Then

                    e.Description = "Property type must be active"
                    Return False

                End If

            End If

            Return True

        End Function
        ''' <summary>
        ''' Same pattern, applied to the supplier record resolved from MaintenanceSupplier.
        ''' </summary>
        Private Shared Function ValidMaintenanceSupplier(target As FixedAsset, e As RuleArgs) As Boolean

            If target.MaintenanceSupplierDetails.Id > 0 Then

                If Not target.MaintenanceSupplierDetails.IsValid Then

                    e.Description = "Maintenance supplier does not exist"
                    Return False

                End If

                If Not target.MaintenanceSupplierDetails.Active Then

                    e.Description = "Maintenance supplier must be active"
                    Return False

                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Follows the same pattern, but its active test reads FixedAssetActive from the sort code
        ''' record.
        ''' </summary>
        Private Shared Function ValidSortCode(target As FixedAsset, e As RuleArgs) As Boolean

            If target.SortCodeDetails.Id > 0 Then

                If Not target.SortCodeDetails.IsValid Then

                    e.Description = "Sort code does not exist"
                    Return False

                End If

                ' The sort code must be enabled for fixed assets specifically. The plain Active
                ' flag on the sort code is not what is checked.
                If Not target.SortCodeDetails.FixedAssetActive Then

                    e.Description = "Sort code must be active"
                    Return False

                End If

            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the data portal factory methods.
        ''' </summary>
        Private Sub New()
            'must use factory methods
        End Sub

        ''' <summary>
        ''' Returns an existing object from the database
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As FixedAsset

            ' Looks up the key by code first, then loads the full object through GetObject by Id.
            ' If no row has that code, the nullable result is empty and DoesNotExistException is
            ' thrown.
            Dim fixedAssetId As Integer? = ScalarCommand.Execute(Of Integer?)("SELECT FixedAssetId FROM [fa].[FixedAsset]
                                                    WHERE Code = @Code", "@Code", code)

            If fixedAssetId.HasValue Then Return GetObject(fixedAssetId.Value) Else Throw New DoesNotExistException(GetType(FixedAsset))

        End Function

        ''' <summary>
        ''' Called when creating a new object in the database
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            'add default values
            LoadProperty(_IdProperty, GetNextId)
            ' New assets start active. The child lists are loaded using the Id from GetNextId so
            ' that they belong to this record before it is saved.
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(FixedAsset).Name, Id))
            LoadProperty(_InsurancesProperty, FixedAssetInsuranceList.GetList(Id))
            LoadProperty(_DepreciationBooksProperty, FixedAssetDepreciationBookList.GetList(Id))

            ' load the default text for the auto number
            If CType(Me, IAutoNoOverride).UseAutomaticNumbering Then
                ' With numbering turned on, a new record starts showing the default text with
                ' IsAutomatic set. The real number is only taken in DoInsertUpdate.
                LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' Called after the defaults above, so the base create logic works on a fully set-up
            ' object.
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Called when retrieving an existing object from the database
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAsset, Integer))

            ' Uses the company connection for the platform database. The child lists below are
            ' loaded while this manager is still open.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = "SELECT * 
                                 FROM [fa].[FixedAsset] 
                                 WHERE FixedAssetId = @Id"

                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader())

                        With sdr

                            ' Only the first row is read. If there is no row,
                            ' DoesNotExistException is thrown and the object is never returned.
                            If .Read Then

                                LoadProperty(_IdProperty, .GetInteger("FixedAssetId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                ' IsAutomatic is not read from the row. It follows the current
                                ' numbering setting for the type, which in turn decides through
                                ' CanWriteProperty whether Code can be edited.
                                LoadProperty(_IsAutomaticProperty, CType(Me, IAutoNoOverride).UseAutomaticNumbering)
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                                LoadProperty(_GroupProperty, .GetInteger("GroupId"))
                                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_AcquisitionRemarksProperty, .GetString("AcquisitionRemarks"))
                                LoadProperty(_DisposalRemarksProperty, .GetString("DisposalRemarks"))
                                LoadProperty(_AssetTypeProperty, .GetInteger("AssetTypeId"))
                                LoadProperty(_PropertyTypeProperty, .GetInteger("PropertyTypeId"))
                                LoadProperty(_TechnicalRemarksProperty, .GetString("TechnicalRemarks"))
                                LoadProperty(_MakeProperty, .GetString("Make"))
                                LoadProperty(_ModelProperty, .GetString("Model"))
                                ' Nullable columns use the nullable reader methods so that an
                                ' empty year or date stays Nothing instead of defaulting.
                                LoadProperty(_ModelYearProperty, .GetNullableInteger("ModelYear"))
                                LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                                LoadProperty(_WarrantyExpiryDateProperty, .GetNullableDateTime("WarrantyExpiryDate"))
                                LoadProperty(_MaintenanceRemarksProperty, .GetString("MaintenanceRemarks"))
                                LoadProperty(_AssetConditionProperty, .GetInteger("AssetConditionId"))
                                LoadProperty(_UnderMaintenanceProperty, .GetBoolean("UnderMaintenance"))
                                LoadProperty(_NextMaintenanceDateProperty, .GetNullableDateTime("NextMaintenanceDate"))
                                LoadProperty(_MaintenanceSupplierProperty, .GetInteger("MaintenanceSupplierId"))
                                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                                LoadProperty(_CustodianProperty, .GetInteger("CustodianId"))
                                LoadProperty(_BarcodeProperty, .GetString("Barcode"))

                                ' Audit values are kept in plain fields outside the registered
                                ' properties, and DoInsertUpdate updates them after each save.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            Else
                                Throw New DoesNotExistException(GetType(FixedAsset))
                            End If
                        End With
                    End Using
                End Using

                ' The children load after the reader is closed, using the Id just read, so they
                ' match the stored record.
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(FixedAsset).Name, Id))
                LoadProperty(_InsurancesProperty, FixedAssetInsuranceList.GetList(Id))
                LoadProperty(_DepreciationBooksProperty, FixedAssetDepreciationBookList.GetList(Id))

            End Using

        End Sub

        ''' <summary>
        ''' Called when inserting a new object in the database
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()

            ' Insert and update share one path because the merge procedure handles both. The
            ' transaction attribute wraps the row and the child saves together.
            DoInsertUpdate()

        End Sub

        ''' <summary>
        ''' Called when updating an object in the database
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()

            ' Same shared path as insert. IsNew is False here, which affects the inactive check,
            ' code generation and the log action inside DoInsertUpdate.
            DoInsertUpdate()

        End Sub

        ''' <summary>
        ''' Called when deleting an object from the database
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of FixedAsset, Integer))

            ' The delete is logged before the procedure runs, and both happen inside the same
            ' transaction scope.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'Write an entry into the application log
                Call ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    ' All removal is done by this stored procedure, keyed only by the asset Id
                    ' from the criteria.
                    cmd.CommandText = "[fa].[deleteFixedAsset]"

                    With cmd.Parameters

                        .AddWithValue("@FixedAssetId", criteria.Value)

                    End With

                    cmd.ExecuteNonQuery()

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Actions that are common to create and update
        ''' </summary>
        Private Sub DoInsertUpdate()

            ' Before merging, an existing record being saved as inactive is passed to
            ' InactiveDeleteRule.CanMakeRecordInactive, which decides whether that change may go
            ' ahead.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'check if the record is being made inactive
                If Not IsNew AndAlso Not Active Then Call InactiveDeleteRule.CanMakeRecordInactive(GetType(FixedAsset), Id, True)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeFixedAsset]"

                    ' InputOutput: a new record sends the Id it was given at create time, and the
                    ' value written back by the procedure becomes the stored Id.
                    Dim idParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@FixedAssetId", Me.Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    ' Sends the current time in and reads the stored timestamp back into the audit
                    ' field after execution.
                    Dim lastModifiedOn As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedOn.Direction = ParameterDirection.InputOutput

                    ' The next generated number is only taken for new automatic records, right
                    ' before the parameters are built, so it replaces the default text that was
                    ' kept in Code until now.
                    If IsAutomatic AndAlso IsNew() Then
                        ' get the next available number
                        LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    With cmd.Parameters

                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@ExtendedDescription", Me.ExtendedDescription)
                        .AddWithValue("@IsActive", Me.Active)
                        .AddWithValue("@SortCodeId", Me.SortCode)
                        .AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .AddWithValue("@GroupId", Me.Group)
                        .AddWithValue("@DocumentFolder", Me.DocumentFolder)
                        .AddWithValue("@Remarks", Me.Remarks)
                        .AddWithValue("@AcquisitionRemarks", Me.AcquisitionRemarks)
                        .AddWithValue("@DisposalRemarks", Me.DisposalRemarks)
                        .AddWithValue("@AssetTypeId", Me.AssetType)
                        .AddWithValue("@PropertyTypeId", Me.PropertyType)
                        .AddWithValue("@TechnicalRemarks", Me.TechnicalRemarks)
                        .AddWithValue("@Make", Me.Make)
                        .AddWithValue("@Model", Me.Model)
                        ' Each optional value is added only when it has a value. When empty, the
                        ' parameter is left out of the call instead of being given a null.
                        If Me.ModelYear.HasValue Then .AddWithValue("@ModelYear", Me.ModelYear)
                        .AddWithValue("@SerialNumber", Me.SerialNumber)
                        If Me.WarrantyExpiryDate.HasValue Then .AddWithValue("@WarrantyExpiryDate", Me.WarrantyExpiryDate)
                        .AddWithValue("@MaintenanceRemarks", Me.MaintenanceRemarks)
                        .AddWithValue("@AssetConditionId", Me.AssetCondition)
                        .AddWithValue("@UnderMaintenance", Me.UnderMaintenance)
                        If Me.NextMaintenanceDate.HasValue Then .AddWithValue("@NextMaintenanceDate", Me.NextMaintenanceDate)
                        .AddWithValue("@MaintenanceSupplierId", Me.MaintenanceSupplier)
                        .AddWithValue("@LocationId", Me.Location)
                        .AddWithValue("@CustodianId", Me.Custodian)
                        .AddWithValue("@Barcode", Me.Barcode)
                        ' The saving user is taken from the current principal and sent as the
                        ' modifier.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    End With

                    cmd.ExecuteNonQuery()

                    ' Read after ExecuteNonQuery, because output parameter values are only filled
                    ' once the command has run.
                    LoadProperty(_IdProperty, DirectCast(idParameter.Value, Integer))
                    _LastModifiedDateTime = DirectCast(lastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' IsNew is still True inside DataPortal_Insert, so for a new record the
                    ' creation audit fields copy the modification values. The same test later
                    ' picks Insert or Update for the log entry.
                    If IsNew Then
                        'update audit properties
                        _CreationDateTime = _LastModifiedDateTime
                        ' The children are then saved through FieldManager.UpdateChildren, after
                        ' the Id has been read back, so they are stored against the final key.
                        _CreatedBy = _LastModifiedBy

                    End If

                    'update any children
                    FieldManager.UpdateChildren(Me)

                    'Write an entry into the application log
                    Call ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))


                End Using

            End Using


        End Sub
#End Region


        ''' <summary>
        ''' These private members are the only view the shared group rule gets of this asset: its
        ''' Id, its active flag and its group lookup.
        ''' </summary>
        Private ReadOnly Property IFixedAssetRulesId As Integer Implements IFixedAssetRules.Id
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Passes the asset's Active flag to the group rule as IsActive.
        ''' </summary>
        Private ReadOnly Property IFixedAssetRulesIsActive As Boolean Implements IFixedAssetRules.IsActive
            Get
                Return Active
            End Get
        End Property

        ''' <summary>
        ''' Returns GroupDetails, so the shared rule sees the refetch whenever Group has changed
        ''' since the last read.
        ''' </summary>
        Private ReadOnly Property IFixedAssetRulesGroupDetails As FixedAssetGroupDetailInfo Implements IFixedAssetRules.GroupDetails
            Get
                Return GroupDetails
            End Get
        End Property
    End Class

End Namespace
