' Holds a read-only, enquiry-side view of one fixed asset, built with CSLA on top of
' CalvefenReadOnlyBase. GetObject sends the asset id through the data portal to DataPortal_Fetch,
' which reads one row from the expanded fixed-asset view and loads every scalar field, several of
' them pre-formatted as code-and-description text. The related data (financials, documents,
' reminders, pictures, change log and the many history objects) is not fetched up front. Each of
' those properties loads itself on first read, keyed by the already loaded Id, and keeps the
' result for later reads. Custom view datasets are cached per view name in a private dictionary.
Imports System.Reflection
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Csla.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Enquiry

Namespace FixedAssets.Enquiry


    ''' <summary>
    ''' Marked serializable so the object can be serialized, which the CSLA data portal relies on
    ''' when it moves the fetched object back to the caller across a process boundary.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class FixedAsset
        Inherits CalvefenReadOnlyBase(Of FixedAsset)
        Implements ICustomViewData

        ''' <summary>
        ''' Each registered PropertyInfo is the key the CSLA field manager uses to store and read a
        ''' field. The scalar ones are set only inside DataPortal_Fetch through LoadProperty, so the
        ''' public getters just read them back.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Unlike the scalar fields, this field is never set by the fetch; the Financial getter
        ''' fills it on first access, so the first read costs an extra fetch.
        ''' </summary>
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Private Shared ReadOnly _AcquisitionRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AcquisitionRemarks)
        Private Shared ReadOnly _DisposalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DisposalRemarks)
        Private Shared ReadOnly _AssetTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetType)
        Private Shared ReadOnly _PropertyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyType)
        Private Shared ReadOnly _TechnicalRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TechnicalRemarks)
        Private Shared ReadOnly _MakeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Make)
        Private Shared ReadOnly _ModelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Model)
        Private Shared ReadOnly _ModelYearProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ModelYear)
        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)
        Private Shared ReadOnly _WarrantyExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.WarrantyExpiryDate)
        Private Shared ReadOnly _MaintenanceRemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceRemarks)
        Private Shared ReadOnly _AssetConditionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssetCondition)
        Private Shared ReadOnly _UnderMaintenanceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnderMaintenance)
        Private Shared ReadOnly _NextMaintenanceDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.NextMaintenanceDate)
        Private Shared ReadOnly _MaintenanceSupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MaintenanceSupplier)
        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Private Shared ReadOnly _CustodianProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Custodian)
        Private Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Documents is filled lazily from DocumentFolder rather than Id, and CallbackMethod can
        ''' also replace its content from an async result.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of ReminderInfoList) = RegisterProperty(Of ReminderInfoList)(Function(c) c.Reminders)
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        ''' <summary>
        ''' One change-log field backs three public properties: ChangeLog, ChangeLogHistory and
        ''' ClearChangeLogHistory. Whichever is read first triggers the single ChangeLogInfoList
        ''' fetch, and the other two reuse it.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistory) = RegisterProperty(Of ActivityHistory)(Function(c) c.ActivityHistory)
        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistory) = RegisterProperty(Of CaseFileHistory)(Function(c) c.CaseFileHistory)
        Private Shared ReadOnly _ServiceHistoryProperty As PropertyInfo(Of ServiceHistory) = RegisterProperty(Of ServiceHistory)(Function(c) c.ServiceHistory)
        ''' <summary>
        ''' TransactionHistory and DepreciationBookHistory share the TransactionHistory type but
        ''' have separate fields, so each is fetched and cached independently with different
        ''' GetObject arguments.
        ''' </summary>
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)
        Private Shared ReadOnly _JournalHistoryProperty As PropertyInfo(Of JournalHistory) = RegisterProperty(Of JournalHistory)(Function(c) c.JournalHistory)
        Private Shared ReadOnly _DepreciationBookHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.DepreciationBookHistory)
        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of FixedAssetSavedTransactionHistory) = RegisterProperty(Of FixedAssetSavedTransactionHistory)(Function(c) c.SavedTransactions)
        Private Shared ReadOnly _RequisitionsProperty As PropertyInfo(Of RequisitionHistory) = RegisterProperty(Of RequisitionHistory)(Function(c) c.Requisitions)
        Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of OrderHistory) = RegisterProperty(Of OrderHistory)(Function(c) c.Orders)
        Private Shared ReadOnly _DeliveriesProperty As PropertyInfo(Of DeliveryHistory) = RegisterProperty(Of DeliveryHistory)(Function(c) c.Deliveries)
        Private Shared ReadOnly _InvoicesProperty As PropertyInfo(Of InvoiceHistory) = RegisterProperty(Of InvoiceHistory)(Function(c) c.Invoices)
        Private Shared ReadOnly _DepreciationRunHistoryProperty As PropertyInfo(Of DepreciationRunHistory) = RegisterProperty(Of DepreciationRunHistory)(Function(c) c.DepreciationRunHistory)

        ''' <summary>
        ''' Per-instance cache of custom view results keyed by the view name. It is not a registered
        ''' CSLA field, and entries are only ever added in the shown code, so a view fetched once
        ''' stays cached for the life of this object.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

        ''' <summary>
        ''' Overrides the base class's Id; the value is the FixedAssetId column loaded by
        ''' DataPortal_Fetch, and every lazy property below passes it on as its lookup key.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Financial As FinancialInfo
            Get
                ' Lazy-load pattern repeated throughout: FieldExists is false until LoadProperty
                ' has run once for that field, so the fetch happens only on the first read and
                ' later reads return the stored object.
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Id))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from Description and Code, e.g. Description "Forklift" and Code
        ''' "FA-001" give "Forklift (FA-001)"; an empty Description still yields " (FA-001)".
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return String.Format("{0} ({1})", Description, Code)
            End Get
        End Property

        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Group and the other lookup-style properties (SortCode, AnalysisCode, AssetType,
        ''' PropertyType, AssetCondition, MaintenanceSupplier, Location, Custodian) hold already
        ''' formatted text from CommonCommands.FormatCodeAndDescription, not raw codes.
        ''' </summary>
        Public ReadOnly Property Group As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Public ReadOnly Property SortCode As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property Remarks As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Public ReadOnly Property AcquisitionRemarks As String
            Get
                Return GetProperty(_AcquisitionRemarksProperty)
            End Get
        End Property

        Public ReadOnly Property DisposalRemarks As String
            Get
                Return GetProperty(_DisposalRemarksProperty)
            End Get
        End Property

        Public ReadOnly Property AssetType As String
            Get
                Return GetProperty(_AssetTypeProperty)
            End Get
        End Property

        Public ReadOnly Property PropertyType As String
            Get
                Return GetProperty(_PropertyTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TechnicalRemarks As String
            Get
                Return GetProperty(_TechnicalRemarksProperty)
            End Get
        End Property

        Public ReadOnly Property Make As String
            Get
                Return GetProperty(_MakeProperty)
            End Get
        End Property

        Public ReadOnly Property Model As String
            Get
                Return GetProperty(_ModelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the fetch reads ModelYear with GetNullableInteger, so a missing year
        ''' stays Nothing instead of a numeric default.
        ''' </summary>
        Public ReadOnly Property ModelYear As Integer?
            Get
                Return GetProperty(_ModelYearProperty)
            End Get
        End Property

        Public ReadOnly Property SerialNumber As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetNullableDateTime, so Nothing here means the row had no warranty expiry
        ''' value.
        ''' </summary>
        Public ReadOnly Property WarrantyExpiryDate As Date?
            Get
                Return GetProperty(_WarrantyExpiryDateProperty)
            End Get
        End Property

        Public ReadOnly Property MaintenanceRemarks As String
            Get
                Return GetProperty(_MaintenanceRemarksProperty)
            End Get
        End Property

        Public ReadOnly Property AssetCondition As String
            Get
                Return GetProperty(_AssetConditionProperty)
            End Get
        End Property

        Public ReadOnly Property UnderMaintenance As Boolean
            Get
                Return GetProperty(_UnderMaintenanceProperty)
            End Get
        End Property

        Public ReadOnly Property NextMaintenanceDate As Date?
            Get
                Return GetProperty(_NextMaintenanceDateProperty)
            End Get
        End Property

        Public ReadOnly Property MaintenanceSupplier As String
            Get
                Return GetProperty(_MaintenanceSupplierProperty)
            End Get
        End Property

        Public ReadOnly Property Location As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Public ReadOnly Property Custodian As String
            Get
                Return GetProperty(_CustodianProperty)
            End Get
        End Property

        Public ReadOnly Property Barcode As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' A display string, not a date: the fetch stores "&lt;CreatedBy&gt; - &lt;CreatedOn as
        ''' short date&gt;", so callers cannot sort or compare it as a Date.
        ''' </summary>
        Public ReadOnly Property CreatedOn As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Keyed by DocumentFolder, so it depends on the fetch having loaded that field; with a
        ''' different folder value the list would point elsewhere even for the same Id.
        ''' </summary>
        Public ReadOnly Property Documents As DocumentInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentFolder As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    ' Extended properties are looked up by the asset Id alone.
                    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property Reminders As ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' ReminderType.FixedAsset scopes the reminder lookup so reminders of other
                    ' record kinds with the same numeric id are not mixed in.
                    LoadProperty(_RemindersProperty, ReminderInfoList.GetList(Id, ReminderType.FixedAsset))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property

        Public ReadOnly Property Pictures As PictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    ' Passes the type FixedAssets.FixedAsset, not this Enquiry class, together
                    ' with Id, so pictures are looked up under that type.
                    LoadProperty(_PicturesProperty, PictureInfoList.GetList(Id, GetType(FixedAssets.FixedAsset)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentStore As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Uses the same Id-plus-FixedAssets.FixedAsset type key as Pictures.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Id, GetType(FixedAssets.FixedAsset)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the list's own ClearChangeLogHistory string rather than the list, but loads and
        ''' caches the shared change-log list if it is not there yet.
        ''' </summary>
        Public ReadOnly Property ClearChangeLogHistory As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property

        Public ReadOnly Property ChangeLog As String
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                ' Produces the change log as text with the newest entries first via
                ' ChangeLogOrder.Descending; ChangeLogHistory gives the list itself for other
                ' orderings.
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property

        Public ReadOnly Property ChangeLogHistory As ChangeLogInfoList
            Get
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList.GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property

        Public ReadOnly Property ActivityHistory As ActivityHistory
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    ' The history objects below follow the same lazy pattern, each fetched by Id
                    ' through its own GetObject on first access.
                    LoadProperty(_ActivityHistoryProperty, ActivityHistory.GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFileHistory As CaseFileHistory
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, CaseFileHistory.GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceHistory As ServiceHistory
            Get
                If Not FieldManager.FieldExists(_ServiceHistoryProperty) Then
                    LoadProperty(_ServiceHistoryProperty, ServiceHistory.GetObject(Id))
                End If
                Return GetProperty(_ServiceHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionHistory As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    LoadProperty(_TransactionHistoryProperty, TransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property JournalHistory As JournalHistory
            Get
                If Not FieldManager.FieldExists(_JournalHistoryProperty) Then
                    LoadProperty(_JournalHistoryProperty, JournalHistory.GetObject(Id))
                End If
                Return GetProperty(_JournalHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property DepreciationBookHistory As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_DepreciationBookHistoryProperty) Then
                    ' Fully qualified to the FixedAssets.Enquiry TransactionHistory type; the
                    ' extra False argument is what sets this result apart from the plain
                    ' TransactionHistory property, which calls GetObject(Id) alone.
                    LoadProperty(_DepreciationBookHistoryProperty, FixedAssets.Enquiry.TransactionHistory.GetObject(Id, False))
                End If
                Return GetProperty(_DepreciationBookHistoryProperty)
            End Get
        End Property

        Public ReadOnly Property SavedTransactions As FixedAssetSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    ' Saved transactions use a fixed-asset-specific history type, fetched by Id
                    ' like the others.
                    LoadProperty(_SavedTransactionsProperty, FixedAssetSavedTransactionHistory.GetObject(Id))
                End If
                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property

        Public ReadOnly Property Requisitions As RequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionsProperty) Then
                    LoadProperty(_RequisitionsProperty, RequisitionHistory.GetObject(Id))
                End If
                Return GetProperty(_RequisitionsProperty)
            End Get
        End Property

        Public ReadOnly Property Orders As OrderHistory
            Get
                If Not FieldManager.FieldExists(_OrdersProperty) Then
                    LoadProperty(_OrdersProperty, OrderHistory.GetObject(Id))
                End If
                Return GetProperty(_OrdersProperty)
            End Get
        End Property

        Public ReadOnly Property Deliveries As DeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveriesProperty) Then
                    LoadProperty(_DeliveriesProperty, DeliveryHistory.GetObject(Id))
                End If
                Return GetProperty(_DeliveriesProperty)
            End Get
        End Property

        Public ReadOnly Property Invoices As InvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoicesProperty) Then
                    LoadProperty(_InvoicesProperty, InvoiceHistory.GetObject(Id))
                End If
                Return GetProperty(_InvoicesProperty)
            End Get
        End Property

        Public ReadOnly Property DepreciationRunHistory As DepreciationRunHistory
            Get
                If Not FieldManager.FieldExists(_DepreciationRunHistoryProperty) Then
                    ' Last of the lazily loaded histories; like the rest it is fetched once and
                    ' then reused for as long as this object lives.
                    LoadProperty(_DepreciationRunHistoryProperty, DepreciationRunHistory.GetObject(Id))
                End If
                Return GetProperty(_DepreciationRunHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Async completion handler: stores the portal result's object as the Documents field, then
        ''' raises PropertyChanged for that field name so bound views refresh. After this, the
        ''' Documents getter sees the field as present and does not fetch again.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(ByVal sender As Object, ByVal e As DataPortalResult(Of T))
            LoadProperty(_DocumentsProperty, e.Object)
            OnPropertyChanged(_DocumentsProperty.Name)
        End Sub

        ''' <summary>
        ''' Private so instances can only come from the data portal via GetObject, which guarantees
        ''' the fetch has populated Id and the scalar fields.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Wraps the id in a SingleCriteria so the data portal routes the call to the
        ''' DataPortal_Fetch overload that takes that criteria type, and returns the loaded object
        ''' or lets its exception propagate.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As FixedAsset
            Return DataPortal.Fetch(Of FixedAsset)(New SingleCriteria(Of FixedAsset, Integer)(Id))
        End Function

        ''' <summary>
        ''' Loads every scalar field from one row of the expanded fixed-asset view; related lists
        ''' are left for the lazy getters.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAsset, Integer))
            ' The table and key column are fixed literals here, so String.Format only inserts
            ' these names into the SQL; the id value itself goes in as the @Id parameter.
            Dim tbl = "[fa].[FixedAssetExpanded]"
            Dim pk = "FixedAssetId"

            ' Opens the Platform connection through ConnectionManager; the nested Using blocks
            ' dispose reader, command and connection manager in reverse order even if a load step
            ' throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", tbl, pk)
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' No matching row raises DoesNotExistException for FixedAsset; if
                            ' several rows match, only the first is read and the rest are ignored.
                            If Not .Read Then
                                Throw New DoesNotExistException(GetType(FixedAsset))
                            End If

                            ' Id is loaded first; every lazy getter and GetCustomViewData use it
                            ' as their key.
                            LoadProperty(_IdProperty, .GetInteger("FixedAssetId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                            LoadProperty(_NotesProperty, .GetString("Notes"))

                            ' DocumentFolder must be set here because the Documents getter uses
                            ' it, not Id, as its lookup key.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_AcquisitionRemarksProperty, .GetString("AcquisitionRemarks"))
                            LoadProperty(_DisposalRemarksProperty, .GetString("DisposalRemarks"))
                            LoadProperty(_TechnicalRemarksProperty, .GetString("TechnicalRemarks"))
                            LoadProperty(_MakeProperty, .GetString("Make"))
                            LoadProperty(_ModelProperty, .GetString("Model"))
                            ' ModelYear, WarrantyExpiryDate and NextMaintenanceDate use the
                            ' nullable readers so missing values reach the properties as Nothing.
                            LoadProperty(_ModelYearProperty, .GetNullableInteger("ModelYear"))
                            LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                            LoadProperty(_WarrantyExpiryDateProperty, .GetNullableDateTime("WarrantyExpiryDate"))
                            LoadProperty(_MaintenanceRemarksProperty, .GetString("MaintenanceRemarks"))
                            LoadProperty(_UnderMaintenanceProperty, .GetBoolean("UnderMaintenance"))
                            LoadProperty(_NextMaintenanceDateProperty, .GetNullableDateTime("NextMaintenanceDate"))
                            LoadProperty(_BarcodeProperty, .GetString("Barcode"))

                            ' Each lookup field joins a code column and its description column
                            ' into one display string through FormatCodeAndDescription, so only
                            ' the combined text is kept and the separate code is not available
                            ' from this object.
                            LoadProperty(_MaintenanceSupplierProperty, CommonCommands.FormatCodeAndDescription(.GetString("MaintenanceSupplierCode"), .GetString("MaintenanceSupplierName")))
                            LoadProperty(_GroupProperty, CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription")))
                            LoadProperty(_CustodianProperty, CommonCommands.FormatCodeAndDescription(.GetString("CustodianCode"), .GetString("CustodianDescription")))
                            LoadProperty(_AssetTypeProperty, CommonCommands.FormatCodeAndDescription(.GetString("AssetTypeCode"), .GetString("AssetTypeDescription")))
                            LoadProperty(_AssetConditionProperty, CommonCommands.FormatCodeAndDescription(.GetString("AssetConditionCode"), .GetString("AssetConditionDescription")))
                            LoadProperty(_PropertyTypeProperty, CommonCommands.FormatCodeAndDescription(.GetString("PropertyTypeCode"), .GetString("PropertyTypeDescription")))
                            LoadProperty(_LocationProperty, CommonCommands.FormatCodeAndDescription(.GetString("LocationCode"), .GetString("LocationDescription")))

                            ' Sort code and analysis code follow the same code-plus-description
                            ' pattern, reading the SortCodeCode/SortCodeDescription and
                            ' AnalysisCodeCode/AnalysisCodeDescription column pairs.
                            LoadProperty(_SortCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("SortCodeCode"), .GetString("SortCodeDescription")))
                            LoadProperty(_AnalysisCodeProperty, CommonCommands.FormatCodeAndDescription(.GetString("AnalysisCodeCode"), .GetString("AnalysisCodeDescription")))

                            '-- Added Columns --
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            ' Same shape as CreatedOn: the user name, " - ", then the date in the
                            ' current culture's short date pattern ({1:d}), so the time of day is
                            ' dropped and the text varies with the culture.
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))

                        End With
                    End Using
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Returns the DataSet for a custom view, fetching it through CustomView.GetCustomViewData
        ''' with this asset's Id only the first time a given info.Name is requested. Later calls
        ''' with the same name, even with different settings on info, get the cached DataSet back.
        ''' </summary>
        Public Function GetCustomViewData(ByVal info As ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Id))
            End If
            ' Reads the entry added above or on an earlier call, so the key is always present
            ' here.
            Return _customViewData(info.Name)
        End Function

    End Class

End Namespace
