' Loads one fixed asset row from [fa].[FixedAsset] into a read-only CSLA object, looked up either
' by id or by code. The code lookup first resolves the code to an id with a scalar query and then
' follows the same id path. DataPortal_Fetch loads the plain columns straight into registered
' properties. Foreign keys go into private integer fields, and each related object is fetched by
' its own GetObject only when its property is first read. Depreciation books are fetched the same
' lazy way from the asset's Id. The fetch must therefore run before any of those getters, because
' it is what fills the ids.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets

    ''' <summary>
    ''' Marked serializable because CSLA's data portal serializes business objects when it returns
    ''' them from a fetch.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FixedAssetDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of FixedAssetDetailInfo)

#Region "Business Properties"

        ''' <summary>
        ''' Each registered PropertyInfo is shared by all instances and is the key that GetProperty
        ''' and LoadProperty use to reach this object's value in the field manager.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id and can only be set by the fetch. It stays at the Integer default
        ''' of 0 when no row matched.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the raw foreign key read during the fetch. It is a plain field rather than a
        ''' registered property, so only the lazy SortCode getter reads it.
        ''' </summary>
        Private _SortCodeId As Integer
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Common.SortCodeDetailInfo) = RegisterProperty(Of Common.SortCodeDetailInfo)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode As Common.SortCodeDetailInfo
            Get
                ' FieldExists stays false until the first LoadProperty. The first read of SortCode
                ' therefore calls SortCodeDetailInfo.GetObject(_SortCodeId) and caches the result,
                ' and later reads skip the query. The other lazy getters in this class follow the
                ' same pattern.
                If Not FieldManager.FieldExists(_SortCodeProperty) Then
                    LoadProperty(_SortCodeProperty, Common.SortCodeDetailInfo.GetObject(_SortCodeId))
                End If
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key kept from the fetch and used only by the AnalysisCode getter on its first
        ''' read.
        ''' </summary>
        Private _AnalysisCodeId As Integer
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Common.AnalysisCodeDetailInfo) = RegisterProperty(Of Common.AnalysisCodeDetailInfo)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Common.AnalysisCodeDetailInfo
            Get
                ' Only the first read runs the analysis code lookup. After that the cached object
                ' in the field manager is returned.
                If Not FieldManager.FieldExists(_AnalysisCodeProperty) Then
                    LoadProperty(_AnalysisCodeProperty, Common.AnalysisCodeDetailInfo.GetObject(_AnalysisCodeId))
                End If
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key read from the GroupId column and used only when Group is first accessed.
        ''' </summary>
        Private _GroupId As Integer
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of FixedAssetGroupDetailInfo) = RegisterProperty(Of FixedAssetGroupDetailInfo)(Function(c) c.Group)
        ''' <summary>
        ''' Brackets are needed because Group is a reserved word in Visual Basic.
        ''' </summary>
        Public ReadOnly Property [Group] As FixedAssetGroupDetailInfo
            Get
                If Not FieldManager.FieldExists(_GroupProperty) Then
                    LoadProperty(_GroupProperty, FixedAssetGroupDetailInfo.GetObject(_GroupId))
                End If
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _AcquisitionRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AcquisitionRemarks)
        Public ReadOnly Property AcquisitionRemarks As String
            Get
                Return GetProperty(_AcquisitionRemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _DisposalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DisposalRemarks)
        Public ReadOnly Property DisposalRemarks As String
            Get
                Return GetProperty(_DisposalRemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the asset type. It is resolved lazily, like the other id fields.
        ''' </summary>
        Private _AssetTypeId As Integer
        Private Shared ReadOnly _AssetTypeProperty As PropertyInfo(Of AssetTypeDetailInfo) = RegisterProperty(Of AssetTypeDetailInfo)(Function(c) c.AssetType)
        Public ReadOnly Property AssetType As AssetTypeDetailInfo
            Get
                ' The first access loads the asset type from _AssetTypeId. A second access finds
                ' the field already present and returns the same instance.
                If Not FieldManager.FieldExists(_AssetTypeProperty) Then
                    LoadProperty(_AssetTypeProperty, AssetTypeDetailInfo.GetObject(_AssetTypeId))
                End If
                Return GetProperty(_AssetTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the property type. It is read from PropertyTypeId during the fetch.
        ''' </summary>
        Private _PropertyTypeId As Integer
        Private Shared ReadOnly _PropertyTypeProperty As PropertyInfo(Of PropertyTypeDetailInfo) = RegisterProperty(Of PropertyTypeDetailInfo)(Function(c) c.PropertyType)
        Public ReadOnly Property PropertyType As PropertyTypeDetailInfo
            Get
                If Not FieldManager.FieldExists(_PropertyTypeProperty) Then
                    LoadProperty(_PropertyTypeProperty, PropertyTypeDetailInfo.GetObject(_PropertyTypeId))
                End If
                Return GetProperty(_PropertyTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TechnicalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TechnicalRemarks)
        Public ReadOnly Property TechnicalRemarks As String
            Get
                Return GetProperty(_TechnicalRemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Make)
        Public ReadOnly Property Make As String
            Get
                Return GetProperty(_MakeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)
        Public ReadOnly Property Model As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, so a database null in ModelYear arrives as Nothing rather than a year.
        ''' </summary>
        Private Shared ReadOnly _ModelYearProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ModelYear)
        Public ReadOnly Property ModelYear As Integer?
            Get
                Return GetProperty(_ModelYearProperty)
            End Get
        End Property

        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
        Public ReadOnly Property SerialNumber As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, so an asset with no warranty date has no value instead of a default date.
        ''' </summary>
        Private Shared ReadOnly _WarrantyExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.WarrantyExpiryDate)
        Public ReadOnly Property WarrantyExpiryDate As Date?
            Get
                Return GetProperty(_WarrantyExpiryDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaintenanceRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceRemarks)
        Public ReadOnly Property MaintenanceRemarks As String
            Get
                Return GetProperty(_MaintenanceRemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the asset condition. It is used only by the lazy AssetCondition getter.
        ''' </summary>
        Private _AssetConditionId As Integer
        Private Shared ReadOnly _AssetConditionProperty As PropertyInfo(Of AssetConditionDetailInfo) = RegisterProperty(Of AssetConditionDetailInfo)(Function(c) c.AssetCondition)
        Public ReadOnly Property AssetCondition As AssetConditionDetailInfo
            Get
                ' Each lazy navigation property costs one extra fetch the first time it is read.
                ' Reading all nine such properties means nine queries on top of the main one.
                If Not FieldManager.FieldExists(_AssetConditionProperty) Then
                    LoadProperty(_AssetConditionProperty, AssetConditionDetailInfo.GetObject(_AssetConditionId))
                End If
                Return GetProperty(_AssetConditionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnderMaintenance)
        Public ReadOnly Property UnderMaintenance As Boolean
            Get
                Return GetProperty(_UnderMaintenanceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, so an unscheduled maintenance date is Nothing.
        ''' </summary>
        Private Shared ReadOnly _NextMaintenanceDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.NextMaintenanceDate)
        Public ReadOnly Property NextMaintenanceDate As Date?
            Get
                Return GetProperty(_NextMaintenanceDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the maintenance supplier, which lives in the Creditors namespace rather
        ''' than FixedAssets.
        ''' </summary>
        Private _MaintenanceSupplierId As Integer
        Private Shared ReadOnly _MaintenanceSupplierProperty As PropertyInfo(Of Creditors.SupplierDetailInfo) = RegisterProperty(Of Creditors.SupplierDetailInfo)(Function(c) c.MaintenanceSupplier)
        Public ReadOnly Property MaintenanceSupplier As Creditors.SupplierDetailInfo
            Get
                If Not FieldManager.FieldExists(_MaintenanceSupplierProperty) Then
                    LoadProperty(_MaintenanceSupplierProperty, Creditors.SupplierDetailInfo.GetObject(_MaintenanceSupplierId))
                End If
                Return GetProperty(_MaintenanceSupplierProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the location. It is read from LocationId and resolved on first access.
        ''' </summary>
        Private _LocationId As Integer
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of LocationDetailInfo) = RegisterProperty(Of LocationDetailInfo)(Function(c) c.Location)
        Public ReadOnly Property Location As LocationDetailInfo
            Get
                If Not FieldManager.FieldExists(_LocationProperty) Then
                    LoadProperty(_LocationProperty, LocationDetailInfo.GetObject(_LocationId))
                End If
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        ''' <summary>
        ''' Foreign key for the custodian. It is read from CustodianId and resolved on first access.
        ''' </summary>
        Private _CustodianId As Integer
        Private Shared ReadOnly _CustodianProperty As PropertyInfo(Of CustodianDetailInfo) = RegisterProperty(Of CustodianDetailInfo)(Function(c) c.Custodian)
        Public ReadOnly Property Custodian As CustodianDetailInfo
            Get
                If Not FieldManager.FieldExists(_CustodianProperty) Then
                    LoadProperty(_CustodianProperty, CustodianDetailInfo.GetObject(_CustodianId))
                End If
                Return GetProperty(_CustodianProperty)
            End Get
        End Property

        Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
        Public ReadOnly Property Barcode As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Exposes a list of associated depreciation books assigned to this asset.
        ''' </summary>
        Private Shared ReadOnly _DepreciationBooksProperty As PropertyInfo(Of FixedAssetDepreciationBookDetailInfoList) = RegisterProperty(Of FixedAssetDepreciationBookDetailInfoList)(Function(c) c.DepreciationBooks)
        Public ReadOnly Property DepreciationBooks As FixedAssetDepreciationBookDetailInfoList
            Get
                If Not FieldManager.FieldExists(_DepreciationBooksProperty) Then
                    ' Keyed by the Id property rather than a stored foreign key. If the fetch
                    ' found no row, Id is 0 and the list is requested for id 0.
                    LoadProperty(_DepreciationBooksProperty, FixedAssetDepreciationBookDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_DepreciationBooksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Starts False and is set True only inside the fetch when the reader returns a row.
        ''' Callers need it because the factory methods return an object even when no asset matched.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="FixedAssetDetailInfo"/> object, based on the given id.
        ''' </summary>
        ''' <param name="Id">The id.</param>
        ''' <returns>A reference to the fetched <see cref="FixedAssetDetailInfo"/> object.</returns>
        Public Shared Function GetObject(ByVal Id As Integer) As FixedAssetDetailInfo
            ' DataPortal.Fetch creates the instance and invokes DataPortal_Fetch, passing the id
            ' wrapped in a SingleCriteria of matching type.
            Return DataPortal.Fetch(Of FixedAssetDetailInfo)(New SingleCriteria(Of FixedAssetDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Factory method - load by code
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As FixedAssetDetailInfo
            ' Table and column names are fixed strings placed by String.Format, while the code
            ' value travels as the @Code parameter. When no row matches, the nullable result is
            ' empty and GetValueOrDefault turns it into 0.
            Dim id As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                                                     "FixedAssetId",
                                                                                     "[fa].[FixedAsset]",
                                                                                     "Code"),
                                    "@Code", code).GetValueOrDefault(0)

            ' Hands the resolved id to the id-based factory. A code with no match still yields an
            ' object, which is IsValid False unless a row has FixedAssetId 0.
            Return GetObject(id)
        End Function

        ''' <summary>
        ''' Called by the data portal, not by user code. Its criteria type must match the
        ''' SingleCriteria built in GetObject(Integer) for the portal to route the fetch here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetDetailInfo, Integer))
            ' Using ensures the connection manager is disposed when the fetch ends, including when
            ' the query throws.
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    ' SELECT * returns every column, and the reads below pick out the ones they
                    ' need by name. The id goes in through @Id rather than into the text.
                    command.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[FixedAsset]", "FixedAssetId")
                    command.Parameters.AddWithValue("@Id", criteria.Value)

                    ' The ExtendedSafeDataReader wrapper supplies the typed getters by column name
                    ' that the loads below rely on.
                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        With dr
                            ' Only the first row is consumed. If none comes back, every property
                            ' keeps its default and _isValid stays False.
                            If .Read Then
                                ' Set as soon as a row exists, before any column is read.
                                _isValid = True
                                ' LoadProperty writes straight into the field manager, the way a
                                ' read-only object is populated, since it has no setters.
                                LoadProperty(_IdProperty, .GetInteger("FixedAssetId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' Only ids are stored here. Each related object is fetched later
                                ' by its property getter, so this method runs a single query.
                                _SortCodeId = .GetInteger("SortCodeId")
                                _AnalysisCodeId = .GetInteger("AnalysisCodeId")
                                _GroupId = .GetInteger("GroupId")
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                                LoadProperty(_AcquisitionRemarksProperty, .GetString("AcquisitionRemarks"))
                                LoadProperty(_DisposalRemarksProperty, .GetString("DisposalRemarks"))
                                _AssetTypeId = .GetInteger("AssetTypeId")
                                _PropertyTypeId = .GetInteger("PropertyTypeId")
                                LoadProperty(_TechnicalRemarksProperty, .GetString("TechnicalRemarks"))
                                LoadProperty(_MakeProperty, .GetString("Make"))
                                LoadProperty(_ModelProperty, .GetString("Model"))
                                ' The nullable getters map database nulls to Nothing, which
                                ' matches the nullable property types above.
                                LoadProperty(_ModelYearProperty, .GetNullableInteger("ModelYear"))
                                LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                                LoadProperty(_WarrantyExpiryDateProperty, .GetNullableDateTime("WarrantyExpiryDate"))
                                LoadProperty(_MaintenanceRemarksProperty, .GetString("MaintenanceRemarks"))
                                _AssetConditionId = .GetInteger("AssetConditionId")
                                ' UnderMaintenance is a plain Boolean loaded directly, unlike the
                                ' nullable maintenance date beside it.
                                LoadProperty(_UnderMaintenanceProperty, .GetBoolean("UnderMaintenance"))
                                LoadProperty(_NextMaintenanceDateProperty, .GetNullableDateTime("NextMaintenanceDate"))
                                ' These last foreign keys feed the MaintenanceSupplier, Location
                                ' and Custodian getters, which stay unloaded until first read.
                                _MaintenanceSupplierId = .GetInteger("MaintenanceSupplierId")
                                _LocationId = .GetInteger("LocationId")
                                _CustodianId = .GetInteger("CustodianId")
                                ' Barcode is the final column read. Nothing else is done with the
                                ' reader after this row.
                                LoadProperty(_BarcodeProperty, .GetString("Barcode"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
