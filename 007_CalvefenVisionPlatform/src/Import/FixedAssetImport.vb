' Represents one fixed asset row during a data import as a CSLA business object, with every column
' that can be imported exposed as a registered managed property. The GetFixedAsset factory looks
' up an existing asset by code in the export view. If it finds one, DataPortal_Fetch copies the
' row's values in. If not, it falls back to DataPortal_Create, which returns a new object that
' already holds the requested code. AddBusinessRules attaches rules that resolve each lookup id
' through DetailInfoCache and reject missing or inactive records. CanWriteProperty locks Code once
' it has text, and the private IFixedAssetRules members let the shared group rule read this
' object.
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Creditors


Namespace Import


    ''' <summary>
    ''' Serializable so the object can travel through the CSLA data portal. The type description
    ''' provider is generic over this class so its descriptors are built for FixedAssetImport
    ''' specifically.
    ''' </summary>
    <Serializable()>
    <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of FixedAssetImport)))>
    Public Class FixedAssetImport
        Inherits ImportBusinessBase(Of FixedAssetImport)
        Implements IExtendedProperty
        Implements IFixedAssetRules

#Region " Properties "

        ''' <summary>
        ''' Gets the unique identifier.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                ' Id is read-only here and also serves as IExtendedProperty.ParentID. It is set
                ' only by LoadProperty, either from the FixedAssetId column or from GetNextId when
                ' a new asset is created.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lambda names the property, so RegisterProperty records "Id" as the key that
        ''' GetProperty and LoadProperty use.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)

        ''' <summary>
        ''' Gets or sets the code.
        ''' </summary>
        <RequiredForUpdate>
        <RequiredForNew>
        <StringLength(25)>
        <ImportProperty("@Code")>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                ' SetProperty goes through CanWriteProperty, which this class overrides so that
                ' Code can be assigned only while it is still blank.
                SetProperty(_CodeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Code is required for both new and updated rows and is capped at 25 characters. It is
        ''' also the lookup key that GetFixedAsset passes as the fetch criteria.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)

        ''' <summary>
        ''' Gets or sets the description.
        ''' </summary>
        <RequiredForNew>
        <StringLength(50)>
        <ImportProperty("@Description")>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                ' Description is required only when the row creates a new asset, and it is limited
                ' to 50 characters.
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)

        ''' <summary>
        ''' Gets or sets the extended description.
        ''' </summary>
        <StringLength(100)>
        <ImportProperty("@ExtendedDescription")>
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                ' The extended description has no required attribute, only a 100 character limit.
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ExtendedDescription)

        ''' <summary>
        ''' Gets or sets the active.
        ''' </summary>
        <ImportProperty("@IsActive")>
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                ' Brand-new assets default this flag to True in DataPortal_Create. A fetched asset
                ' takes the stored value instead.
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsActive)

        ''' <summary>
        ''' Gets or sets the group.
        ''' </summary>
        <RequiredForNew>
        <ImportProperty("@GroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemFixedAssetGroupLookupEdit")>
        Public Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                ' Group is required for new rows. It is validated by the shared
                ' ValidFixedAssetGroup rule, which sees this object through IFixedAssetRules.
                SetProperty(_GroupProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Group)

        ''' <summary>
        ''' Gets or sets the sort code.
        ''' </summary>
        <ImportProperty("@SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit",
                   "FilterBy", SortCodeFilterType.FixedAsset)>
        Public Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                ' The lookup editor for sort codes is filtered to fixed-asset sort codes.
                ' ValidSortCode then checks the chosen code's fixed-asset active flag rather than
                ' a general one.
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SortCode)

        ''' <summary>
        ''' Gets or sets the analysis code.
        ''' </summary>
        <ImportProperty("@AnalysisCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAnalysisCodeLookUpEdit",
                   "FilterBy", AnalysisCodeFilterType.FixedAssetsActive)>
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                ' The analysis code editor is filtered to active fixed-asset analysis codes.
                ' AddBusinessRules registers no existence or active rule for this property.
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)

        ''' <summary>
        ''' Gets or sets the asset type.
        ''' </summary>
        <ImportProperty("@AssetTypeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAssetTypeLookupEdit")>
        Public Property AssetType() As Integer
            Get
                Return GetProperty(_AssetTypeProperty)
            End Get
            Set(ByVal value As Integer)
                ' A value of zero normally means no asset type was chosen. ValidAssetType only
                ' checks the record when the cached detail's Id is positive.
                SetProperty(_AssetTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AssetTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AssetType)

        ''' <summary>
        ''' Gets or sets the property type.
        ''' </summary>
        <ImportProperty("@PropertyTypeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemPropertyTypeLookupEdit")>
        Public Property PropertyType() As Integer
            Get
                Return GetProperty(_PropertyTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PropertyTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PropertyTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.PropertyType)

        ''' <summary>
        ''' Gets or sets the location.
        ''' </summary>
        <ImportProperty("@LocationId", "Calvefen.Vision.WinUI.Controls.RepositoryItemFixedAssetLocationLookupEdit")>
        Public Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As Integer)
                ' Location, like the other integer lookups, is an id whose existence and active
                ' state are checked by ValidLocation through the cached detail info.
                SetProperty(_LocationProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Location)

        ''' <summary>
        ''' Gets or sets the custodian.
        ''' </summary>
        <ImportProperty("@CustodianId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustodianLookupEdit")>
        Public Property Custodian() As Integer
            Get
                Return GetProperty(_CustodianProperty)
            End Get
            Set(ByVal value As Integer)
                ' Custodian is an optional id checked by ValidCustodian in the same way as the
                ' other lookup fields.
                SetProperty(_CustodianProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CustodianProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Custodian)

        ''' <summary>
        ''' Gets or sets the barcode.
        ''' </summary>
        ''' <value>
        ''' The barcode.
        ''' </value>
        <ImportProperty("@Barcode", "")>
        Public Property Barcode() As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
            Set(ByVal value As String)
                ' Barcode carries no length or required attribute, so only downstream storage
                ' limits apply.
                SetProperty(_BarcodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Barcode)

        ''' <summary>
        ''' Gets or sets the remarks.
        ''' </summary>
        <StringLength(32767)>
        <WarnPossibleTruncation>
        <ImportProperty("@Remarks")>
        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                ' Remarks can hold up to 32767 characters. WarnPossibleTruncation flags values
                ' that may be cut at that limit.
                SetProperty(_RemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Remarks)

        ''' <summary>
        ''' Gets or sets the acquisition remarks.
        ''' </summary>
        <ImportProperty("@AcquisitionRemarks", "")>
        Public Property AcquisitionRemarks() As String
            Get
                Return GetProperty(_AcquisitionRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AcquisitionRemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AcquisitionRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AcquisitionRemarks)

        ''' <summary>
        ''' Gets or sets the disposal remarks.
        ''' </summary>
        <ImportProperty("@DisposalRemarks", "")>
        Public Property DisposalRemarks() As String
            Get
                Return GetProperty(_DisposalRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DisposalRemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DisposalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DisposalRemarks)

        ''' <summary>
        ''' Gets or sets the make.
        ''' </summary>
        <ImportProperty("@Make", "")>
        Public Property Make() As String
            Get
                Return GetProperty(_MakeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MakeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Make)

        ''' <summary>
        ''' Gets or sets the model.
        ''' </summary>
        <ImportProperty("@Model", "")>
        Public Property Model() As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ModelProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Model)

        ''' <summary>
        ''' Gets or sets the model year.
        ''' </summary>
        <ImportProperty("@ModelYear", "")>
        Public Property ModelYear() As Nullable(Of Integer)
            Get
                ' ModelYear is nullable so a blank cell stays Nothing instead of becoming zero.
                ' The fetch reads it with GetNullableInteger to keep database nulls intact.
                Return GetProperty(_ModelYearProperty)
            End Get
            Set(ByVal value As Nullable(Of Integer))
                SetProperty(_ModelYearProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ModelYearProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(p) p.ModelYear)

        ''' <summary>
        ''' Gets or sets the serial number.
        ''' </summary>
        <ImportProperty("@SerialNumber", "")>
        Public Property SerialNumber() As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SerialNumberProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SerialNumber)

        ''' <summary>
        ''' Gets or sets the warranty expiry date.
        ''' </summary>
        <ImportProperty("@WarrantyExpiryDate", "")>
        Public Property WarrantyExpiryDate() As Nullable(Of Date)
            Get
                Return GetProperty(_WarrantyExpiryDateProperty)
            End Get
            Set(ByVal value As Nullable(Of Date))
                ' The warranty date is nullable. A missing date is stored as Nothing, not as a
                ' default date value.
                SetProperty(_WarrantyExpiryDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _WarrantyExpiryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(p) p.WarrantyExpiryDate)

        ''' <summary>
        ''' Gets or sets the technical remarks.
        ''' </summary>
        <ImportProperty("@TechnicalRemarks", "")>
        Public Property TechnicalRemarks() As String
            Get
                Return GetProperty(_TechnicalRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TechnicalRemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TechnicalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TechnicalRemarks)

        ''' <summary>
        ''' Gets or sets the maintenance supplier.
        ''' </summary>
        <ImportProperty("@MaintenanceSupplierId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSupplierLookUpEdit")>
        Public Property MaintenanceSupplier() As Integer
            Get
                Return GetProperty(_MaintenanceSupplierProperty)
            End Get
            Set(ByVal value As Integer)
                ' The maintenance supplier id is resolved as SupplierDetailInfo from the creditors
                ' area and checked by ValidMaintenanceSupplier.
                SetProperty(_MaintenanceSupplierProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MaintenanceSupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.MaintenanceSupplier)

        ''' <summary>
        ''' Gets or sets the condition.
        ''' </summary>
        <ImportProperty("@AssetConditionId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAssetConditionLookupEdit")>
        Public Property AssetCondition() As Integer
            Get
                Return GetProperty(_AssetConditionProperty)
            End Get
            Set(ByVal value As Integer)
                ' Asset condition is an optional lookup id validated by ValidAssetCondition.
                SetProperty(_AssetConditionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AssetConditionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AssetCondition)

        ''' <summary>
        ''' Gets or sets the next maintenance date.
        ''' </summary>
        <ImportProperty("@NextMaintenanceDate", "")>
        Public Property NextMaintenanceDate() As Nullable(Of Date)
            Get
                Return GetProperty(_NextMaintenanceDateProperty)
            End Get
            Set(ByVal value As Nullable(Of Date))
                ' The next maintenance date is nullable and is read with GetNullableDateTime
                ' during fetch.
                SetProperty(_NextMaintenanceDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _NextMaintenanceDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(p) p.NextMaintenanceDate)

        ''' <summary>
        ''' Gets or sets the under maintenance.
        ''' </summary>
        <ImportProperty("@UnderMaintenance", "")>
        Public Property UnderMaintenance() As Boolean
            Get
                Return GetProperty(_UnderMaintenanceProperty)
            End Get
            Set(ByVal value As Boolean)
                ' UnderMaintenance is a plain Boolean, so a missing value reads as False.
                SetProperty(_UnderMaintenanceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _UnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.UnderMaintenance)

        ''' <summary>
        ''' Gets or sets the maintenance remarks.
        ''' </summary>
        <ImportProperty("@MaintenanceRemarks", "")>
        Public Property MaintenanceRemarks() As String
            Get
                Return GetProperty(_MaintenanceRemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MaintenanceRemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MaintenanceRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.MaintenanceRemarks)

        ''' <summary>
        ''' Gets or sets the notes.
        ''' </summary>
        ''' <value>The notes.</value>
        <StringLength(32767)>
        <WarnPossibleTruncation>
        <ImportProperty("@Notes")>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                ' Notes shares the 32767 character limit and truncation warning used by Remarks.
                SetProperty(_NotesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)

        ''' <summary>
        ''' Gets or sets the document folder.
        ''' </summary>
        ''' <value>The document folder.</value>
        <ImportProperty("@DocumentFolder", "")>
        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                ' DocumentFolder is checked by CommonRules.DocumentFolderIsOnNetwork.
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.DocumentFolder)

#End Region

#Region " Extended Properties "

        ''' <summary>
        ''' List of extended properties defined for the fixed asset.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                ' The list has no setter. It is replaced only by LoadProperty during fetch, where
                ' it is keyed by Id, or during create, where it is keyed by zero.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered like the scalar properties so CSLA tracks the child list with the object's
        ''' other managed fields.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties)

#End Region


#Region " Detail Properties "

        ''' <summary>
        ''' Each detail property below asks DetailInfoCache for a fresh lookup keyed by the current
        ''' field value. Nothing is stored on this object, so a rule always sees the record matching
        ''' the latest id.
        ''' </summary>
        Private ReadOnly Property AssetTypeDetails As AssetTypeDetailInfo
            Get
                ' The generic argument picks which kind of detail record is looked up for the
                ' given id.
                Return DetailInfoCache.GetCache.GetObject(Of AssetTypeDetailInfo)(Me.AssetType)
            End Get
        End Property

        Private ReadOnly Property AssetConditionDetails As AssetConditionDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssetConditionDetailInfo)(Me.AssetCondition)
            End Get
        End Property

        Private ReadOnly Property CustodianDetails As CustodianDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustodianDetailInfo)(Me.Custodian)
            End Get
        End Property

        Private ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Private ReadOnly Property PropertyTypeDetails As PropertyTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of PropertyTypeDetailInfo)(Me.PropertyType)
            End Get
        End Property

        Private ReadOnly Property MaintenanceSupplierDetails As SupplierDetailInfo
            Get
                ' Supplier details come from the creditors namespace but are keyed the same way,
                ' by the integer held in MaintenanceSupplier.
                Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Me.MaintenanceSupplier)
            End Get
        End Property

        Private ReadOnly Property FixedAssetGroupDetails() As FixedAssetGroupDetailInfo
            Get
                ' This property feeds IFixedAssetRules.GroupDetails, which is how the shared group
                ' rule reaches the group record.
                Return DetailInfoCache.GetCache.GetObject(Of FixedAssetGroupDetailInfo)(Group)
            End Get
        End Property

        Private ReadOnly Property SortCodeDetails() As SortCodeDetailInfo
            Get
                ' Sort code details expose FixedAssetActive, which ValidSortCode uses as the
                ' active test.
                Return DetailInfoCache.GetCache.GetObject(Of SortCodeDetailInfo)(Me.SortCode)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Code becomes write-once through property setters. Any other property defers to the base
        ''' class authorization.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' The comparison uses the registered property name, which is the name SetProperty
            ' passes in when Code is assigned.
            If propertyName.Equals(_CodeProperty.Name) Then
                ' With Code Nothing, empty or "   ", writes are allowed. With Code "FA001", they
                ' are refused. LoadProperty in the data portal methods does not go through this
                ' check, so fetch and create can still set Code.
                Return String.IsNullOrWhiteSpace(Me.Code)
            Else
                ' Every property other than Code falls back to the base class rules.
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Use the AddBusinessRules function to add custom validation rules
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules run first so the attribute-driven checks, such as required and length,
            ' are registered before the lookup rules.
            MyBase.AddBusinessRules()

            ' Each lookup rule is registered against its own property with priority 5, which
            ' orders it after the default-priority rules on that property.
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidAssetType, _AssetTypeProperty, 5)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidAssetCondition, _AssetConditionProperty, 5)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidCustodian, _CustodianProperty, 5)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidLocation, _LocationProperty, 5)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidPropertyType, _PropertyTypeProperty, 5)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidMaintenanceSupplier, _MaintenanceSupplierProperty, 5)
            ' The group rule is a shared common rule typed to IFixedAssetRules. It reads Id,
            ' IsActive and GroupDetails through the private interface members at the end of the
            ' class, and it uses the default priority.
            ValidationRules.AddRule(Of IFixedAssetRules)(AddressOf Validation.CommonRules.ValidFixedAssetGroup, _GroupProperty)
            ValidationRules.AddRule(Of FixedAssetImport)(AddressOf ValidSortCode, _SortCodeProperty, 5)

            ' This registration uses the non-generic overload, so the shared rule receives the
            ' target without a typed wrapper.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.DocumentFolderIsOnNetwork, _DocumentFolderProperty, 5)
        End Sub

        ''' <summary>
        ''' Lets an empty asset type pass. For a positive cached Id, it fails first when the record
        ''' does not exist and then when it is inactive.
        ''' </summary>
        Private Shared Function ValidAssetType(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
            ' A detail Id that is not positive is treated as "not set", which keeps the field
            ' optional.
            If target.AssetTypeDetails.Id > 0 Then
                ' Existence is tested before the active flag, so a record that does not exist
                ' reports "does not exist" rather than "must be active".
                If Not target.AssetTypeDetails.IsValid Then
                    e.Description = "Asset type does not exist"
                    Return False
                End If
                ' For example, if AssetType 7 resolves to a valid but inactive record, this branch
                ' sets "Asset type must be active" and returns False.
                If Not target.AssetTypeDetails.Active Then
                    e.Description = "Asset type must be active"
                    Return False
                End If
            End If
            ' Reached when no type is set, or when the type exists and is active.
            Return True
        End Function

        ''' <summary>
        ''' Follows the same three steps as ValidAssetType for the condition lookup: skip when the
        ''' Id is not positive, then require that the record exists, then require that it is active.
        ''' </summary>
        Private Shared Function ValidAssetCondition(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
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
        ''' Performs the same existence-then-active check for the custodian id.
        ''' </summary>
        Private Shared Function ValidCustodian(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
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
        ''' Performs the same existence-then-active check for the location id.
        ''' </summary>
        Private Shared Function ValidLocation(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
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
        ''' Performs the same existence-then-active check for the property type id.
        ''' </summary>
        Private Shared Function ValidPropertyType(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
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
        ''' Performs the same existence-then-active check for the maintenance supplier. Each access
        ''' to MaintenanceSupplierDetails repeats the cache lookup.
        ''' </summary>
        Private Shared Function ValidMaintenanceSupplier(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean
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
        ''' Performs SortCode Validation
        ''' </summary>
        ''' <param name="target">The Actual Business Rule Target object.</param>
        ''' <param name="e">The rule arguments.</param>
        ''' <remarks></remarks>
        Private Shared Function ValidSortCode(target As FixedAssetImport, e As Csla.Validation.RuleArgs) As Boolean

            'Sort code is optional.
            If target.SortCodeDetails.Id > 0 Then

                ' A positive Id whose record is not valid means the sort code cannot be used.
                If Not target.SortCodeDetails.IsValid Then
                    e.Description = "Sort code does not exist"
                    Return False
                End If

                ' The fixed-asset specific active flag is checked, not a general active flag,
                ' which matches the FixedAsset filter on the lookup editor.
                If Not target.SortCodeDetails.FixedAssetActive Then
                    e.Description = "Sort code must be active"
                    Return False
                End If

            End If

            ' Passing here covers both the "no sort code" case and the "valid and active" case.
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Never comes back empty for an unknown code. If no row matches, the fetch builds a new
        ''' object instead, so GetFixedAsset("NEW01") returns an unsaved asset with Code "NEW01",
        ''' IsActive True and a fresh Id.
        ''' </summary>
        Public Shared Function GetFixedAsset(Code As String) As FixedAssetImport
            Return DataPortal.Fetch(Of FixedAssetImport)(New SingleCriteria(Of FixedAssetImport, String)(Code))
        End Function
        ''' <summary>
        ''' Loads Object based on code
        ''' </summary>
        ''' <param name="criteria">The code of the object to retrieve from the database</param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of FixedAssetImport, String))

            ' Uses the Platform connection from ConnectionManager. Both the connection manager and
            ' the command are disposed by the Using blocks.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand

                    cm.CommandType = CommandType.Text
                    ' Produces "SELECT * FROM [fa].[FixedAssetExport] WHERE FixedAssetCode =
                    ' @Code". The newlines and fifteen tabs only affect layout. Only the view and
                    ' column names are formatted into the text, while the code value itself goes
                    ' in as the @Code parameter.
                    cm.CommandText = String.Format("SELECT * " & vbCrLf & StrDup(15, vbTab) & "  FROM {0} " & vbCrLf &
                                                   StrDup(15, vbTab) & " WHERE {1} = @Code", "[fa].[FixedAssetExport]", "FixedAssetCode")
                    ' Add required parameters 
                    cm.Parameters.AddWithValue("@Code", criteria.Value)

                    ' Load using Data Reader.
                    Using dr = New ExtendedSafeDataReader(cm.ExecuteReader())
                        ' Check if row was returned.
                        If Not dr.Read Then
                            ' No items found
                            DataPortal_Create(criteria)
                            ' The new-object path runs CheckRules so that required and lookup
                            ' failures show up straight away for an unmatched code.
                            CheckRules()
                            ' Leaves early so none of the column loads below run against a reader
                            ' with no current row.
                            Exit Sub
                        End If

                        ' Column names in the view differ from the property names, for example
                        ' FixedAssetCode loads Code and FixedAssetDescription loads Description.
                        With dr
                            ' Load properties.
                            LoadProperty(_IdProperty, .GetInteger("FixedAssetId"))
                            ' LoadProperty skips CanWriteProperty, which is why Code can be filled
                            ' here even though the setter would refuse a second value.
                            LoadProperty(_CodeProperty, .GetString("FixedAssetCode"))
                            LoadProperty(_DescriptionProperty, .GetString("FixedAssetDescription"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            ' Lookup ids are read as plain integers, so their existence and active
                            ' state are checked only when the rules run.
                            LoadProperty(_GroupProperty, .GetInteger("GroupId"))
                            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_AssetTypeProperty, .GetInteger("AssetTypeId"))
                            LoadProperty(_PropertyTypeProperty, .GetInteger("PropertyTypeId"))
                            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                            LoadProperty(_CustodianProperty, .GetInteger("CustodianId"))
                            LoadProperty(_BarcodeProperty, .GetString("Barcode"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_AcquisitionRemarksProperty, .GetString("AcquisitionRemarks"))
                            LoadProperty(_DisposalRemarksProperty, .GetString("DisposalRemarks"))
                            LoadProperty(_MakeProperty, .GetString("Make"))
                            LoadProperty(_ModelProperty, .GetString("Model"))
                            ' The nullable readers keep database nulls as Nothing for ModelYear
                            ' and the two date columns.
                            LoadProperty(_ModelYearProperty, .GetNullableInteger("ModelYear"))
                            LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                            LoadProperty(_WarrantyExpiryDateProperty, .GetNullableDateTime("WarrantyExpiryDate"))
                            LoadProperty(_TechnicalRemarksProperty, .GetString("TechnicalRemarks"))
                            LoadProperty(_MaintenanceSupplierProperty, .GetInteger("MaintenanceSupplierId"))
                            LoadProperty(_AssetConditionProperty, .GetInteger("AssetConditionId"))
                            LoadProperty(_NextMaintenanceDateProperty, .GetNullableDateTime("NextMaintenanceDate"))
                            LoadProperty(_UnderMaintenanceProperty, .GetBoolean("UnderMaintenance"))
                            LoadProperty(_MaintenanceRemarksProperty, .GetString("MaintenanceRemarks"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            ' This is the last scalar column. The extended property list loaded
                            ' after it is keyed by Id, so Id must already be loaded above.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))

                            ' Load extended property values
                            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("FixedAsset", Id))

                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loads default values for Create method.
        ''' </summary>
        ''' <remarks>Called By DataPortal_Create</remarks>
        Private Sub DataPortal_Create(criteria As SingleCriteria(Of FixedAssetImport, String))
            ' Set default values.
            LoadProperty(_IdProperty, GetNextId())
            ' New assets start active. If the import row does not set IsActive, the new asset
            ' keeps this default.
            LoadProperty(_IsActiveProperty, True)

            ' Get a blank ExtendedPropertyList object
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("FixedAsset", 0))
            ' The requested code is stored with LoadProperty, so the write-once check on Code does
            ' not block it.
            LoadProperty(_CodeProperty, criteria.Value)

            ' Base creation runs after the defaults are loaded.
            MyBase.DataPortal_Create()

            ' Marking the object new means saving it takes the insert path, not the update path.
            MarkNew()
        End Sub

#End Region

#Region " IFixedAssetRules members "

        ''' <summary>
        ''' Private explicit implementation that forwards to the public Id, so shared rules typed to
        ''' IFixedAssetRules can read this object.
        ''' </summary>
        Private ReadOnly Property IId As Integer Implements IFixedAssetRules.Id
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Forwards the import row's active flag to the shared group rule.
        ''' </summary>
        Private ReadOnly Property IIsActive As Boolean Implements IFixedAssetRules.IsActive
            Get
                Return IsActive
            End Get
        End Property

        ''' <summary>
        ''' Hands the shared group rule the group record that DetailInfoCache resolves from Group.
        ''' </summary>
        Private ReadOnly Property IGroupDetails As FixedAssetGroupDetailInfo Implements IFixedAssetRules.GroupDetails
            Get
                Return FixedAssetGroupDetails
            End Get
        End Property

#End Region

    End Class

End Namespace
