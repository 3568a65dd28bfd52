Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace RENBEVIK
    ''' <summary>
    ''' Editable RENBEVIK import settings with their account, store, segment and supplier maps. Read
    ''' from [renbevik].[DefaultsExpanded]; each changed setting is saved through mergeDefault.
    ''' DefaultInfo is the cached read-only copy.
    ''' </summary>
    <Serializable()>
    Public Class Defaults
        Inherits CalvefenBusinessBase(Of Defaults)

        ''' <summary>
        ''' How the day's bag deposits are journalled (stored as its number).
        ''' </summary>
        Public Enum BagDepositOption
            DepositByBag = 1
            DepositByDayTotal = 2
            AccrueByBag = 3
            AccrueByDayTotal = 4
            Individual = 5
        End Enum

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _ImportPathProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ImportPath)
        Private Shared ReadOnly _ArchiveDaysProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ArchiveDays)
        Private Shared ReadOnly _ImportSalesJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportSalesJournals)
        Private Shared ReadOnly _ImportPettyCashJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportPettyCashJournals)
        Private Shared ReadOnly _ImportMonthEndJournalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportMonthEndJournals)
        Private Shared ReadOnly _ImportPurchaseTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ImportPurchaseTransactions)
        Private Shared ReadOnly _IncludePurchaseCreditsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludePurchaseCredits)
        Private Shared ReadOnly _IncludeAllSuppliersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeAllSuppliers)
        Private Shared ReadOnly _BagDepositChoiceProperty As PropertyInfo(Of BagDepositOption) = RegisterProperty(Of BagDepositOption)(Function(c) c.BagDepositChoice)
        Private Shared ReadOnly _DefaultAnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultAnalysisCode)
        Private Shared ReadOnly _DefaultProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DefaultProject)
        Private Shared ReadOnly _AccountMapsProperty As PropertyInfo(Of AccountMapList) = RegisterProperty(Of AccountMapList)(Function(c) c.AccountMaps)
        Private Shared ReadOnly _StoreMapsProperty As PropertyInfo(Of StoreMapList) = RegisterProperty(Of StoreMapList)(Function(c) c.StoreMaps)
        Private Shared ReadOnly _SegmentReportGroupsProperty As PropertyInfo(Of SegmentReportGroupList) = RegisterProperty(Of SegmentReportGroupList)(Function(c) c.SegmentReportGroups)
        Private Shared ReadOnly _SelectedSuppliersProperty As PropertyInfo(Of SelectedSupplierList) = RegisterProperty(Of SelectedSupplierList)(Function(c) c.SelectedSuppliers)

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property ImportPath() As String
            Get
                Return GetProperty(_ImportPathProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ImportPathProperty, value)
            End Set
        End Property

        Public Property ArchiveDays() As Integer
            Get
                Return GetProperty(_ArchiveDaysProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ArchiveDaysProperty, value)
            End Set
        End Property

        Public Property ImportSalesJournals() As Boolean
            Get
                Return GetProperty(_ImportSalesJournalsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ImportSalesJournalsProperty, value)
            End Set
        End Property

        Public Property ImportPettyCashJournals() As Boolean
            Get
                Return GetProperty(_ImportPettyCashJournalsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ImportPettyCashJournalsProperty, value)
            End Set
        End Property

        Public Property ImportMonthEndJournals() As Boolean
            Get
                Return GetProperty(_ImportMonthEndJournalsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ImportMonthEndJournalsProperty, value)
            End Set
        End Property

        Public Property ImportPurchaseTransactions() As Boolean
            Get
                Return GetProperty(_ImportPurchaseTransactionsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ImportPurchaseTransactionsProperty, value)
            End Set
        End Property

        Public Property IncludePurchaseCredits() As Boolean
            Get
                Return GetProperty(_IncludePurchaseCreditsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludePurchaseCreditsProperty, value)
            End Set
        End Property

        Public Property IncludeAllSuppliers() As Boolean
            Get
                Return GetProperty(_IncludeAllSuppliersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeAllSuppliersProperty, value)
            End Set
        End Property

        Public Property BagDepositChoice() As BagDepositOption
            Get
                Return GetProperty(_BagDepositChoiceProperty)
            End Get
            Set(ByVal value As BagDepositOption)
                SetProperty(_BagDepositChoiceProperty, value)
            End Set
        End Property

        Public Property DefaultAnalysisCode() As Integer
            Get
                Return GetProperty(_DefaultAnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DefaultAnalysisCodeProperty, value)
            End Set
        End Property

        Public Property DefaultProject() As Integer
            Get
                Return GetProperty(_DefaultProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DefaultProjectProperty, value)
            End Set
        End Property

        Public ReadOnly Property AccountMaps() As AccountMapList
            Get
                Return GetProperty(_AccountMapsProperty)
            End Get
        End Property

        Public ReadOnly Property StoreMaps() As StoreMapList
            Get
                Return GetProperty(_StoreMapsProperty)
            End Get
        End Property

        Public ReadOnly Property SegmentReportGroups() As SegmentReportGroupList
            Get
                Return GetProperty(_SegmentReportGroupsProperty)
            End Get
        End Property

        Public ReadOnly Property SelectedSuppliers() As SelectedSupplierList
            Get
                Return GetProperty(_SelectedSuppliersProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Public Shared Function GetObject() As Defaults
            If Not (CanEdit() OrElse CanAccess()) Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
            End If
            Return DataPortal.Fetch(Of Defaults)()
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch()
            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[renbevik].[DefaultsExpanded]")
                    Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                        If Not reader.Read Then Throw New DoesNotExistException(Me.GetType)
                        ' Settings are stored as text; text that does not parse loads as 0 / False.
                        Dim tmp As Integer
                        Dim tmpB As Boolean
                        LoadProperty(_ImportPathProperty, reader.GetString("ImportPath"))
                        Integer.TryParse(reader.GetString("ArchiveDays"), tmp)
                        LoadProperty(_ArchiveDaysProperty, tmp)
                        Boolean.TryParse(reader.GetString("ImportSalesJournals"), tmpB)
                        LoadProperty(_ImportSalesJournalsProperty, tmpB)
                        Boolean.TryParse(reader.GetString("ImportPettyCashJournals"), tmpB)
                        LoadProperty(_ImportPettyCashJournalsProperty, tmpB)
                        Boolean.TryParse(reader.GetString("ImportMonthEndJournals"), tmpB)
                        LoadProperty(_ImportMonthEndJournalsProperty, tmpB)
                        Boolean.TryParse(reader.GetString("ImportPurchaseTransactions"), tmpB)
                        LoadProperty(_ImportPurchaseTransactionsProperty, tmpB)
                        Boolean.TryParse(reader.GetString("IncludePurchaseCredits"), tmpB)
                        LoadProperty(_IncludePurchaseCreditsProperty, tmpB)
                        Boolean.TryParse(reader.GetString("IncludeAllSuppliers"), tmpB)
                        LoadProperty(_IncludeAllSuppliersProperty, tmpB)
                        Integer.TryParse(reader.GetString("BagDepositChoice"), tmp)
                        LoadProperty(_BagDepositChoiceProperty, CType(tmp, BagDepositOption))
                        Integer.TryParse(reader.GetString("DefaultAnalysisCode"), tmp)
                        LoadProperty(_DefaultAnalysisCodeProperty, tmp)
                        Integer.TryParse(reader.GetString("DefaultProject"), tmp)
                        LoadProperty(_DefaultProjectProperty, tmp)
                    End Using

                    cm.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1}", "[renbevik].[AccountMap]", "SortOrder")
                    Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                        LoadProperty(_AccountMapsProperty, AccountMapList.GetList(reader))
                    End Using
                    cm.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1}", "[renbevik].[StoreMap]", "SortOrder")
                    Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                        LoadProperty(_StoreMapsProperty, StoreMapList.GetList(reader))
                    End Using
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[gl].[Segment]")
                    Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                        LoadProperty(_SegmentReportGroupsProperty, SegmentReportGroupList.GetList(reader))
                    End Using
                    cm.CommandText = String.Format("SELECT * FROM {0}", "[cr].[Supplier]")
                    Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                        LoadProperty(_SelectedSuppliersProperty, SelectedSupplierList.GetList(reader))
                    End Using
                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Using cn As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[renbevik].[mergeDefault]"
                    SaveDefault(cm, "IMPORT_PATH", _ImportPathProperty)
                    SaveDefault(cm, "ARCHIVE_DAYS", _ArchiveDaysProperty)
                    SaveDefault(cm, "IMPORT_SALES_JOURNALS", _ImportSalesJournalsProperty)
                    SaveDefault(cm, "IMPORT_PETTY_CASH_JOURNALS", _ImportPettyCashJournalsProperty)
                    SaveDefault(cm, "IMPORT_MONTH_END_JOURNALS", _ImportMonthEndJournalsProperty)
                    SaveDefault(cm, "IMPORT_PURCHASE_TRANSACTIONS", _ImportPurchaseTransactionsProperty)
                    SaveDefault(cm, "INCLUDE_PURCHASE_CREDITS", _IncludePurchaseCreditsProperty)
                    SaveDefault(cm, "INCLUDE_ALL_SUPPLIERS", _IncludeAllSuppliersProperty)
                    SaveDefault(cm, "BAG_DEPOSIT_CHOICE", _BagDepositChoiceProperty)
                    SaveDefault(cm, "DEFAULT_ANALYSIS_CODE", _DefaultAnalysisCodeProperty)
                    SaveDefault(cm, "DEFAULT_PROJECT", _DefaultProjectProperty)
                    FieldManager.UpdateChildren(Me)
                End Using
            End Using
            DefaultInfo.InvalidateCache(True)
        End Sub

        ''' <summary>
        ''' Writes one setting when it changed since the fetch; values are stored as text.
        ''' </summary>
        Private Sub SaveDefault(cm As SqlClient.SqlCommand, optionKey As String, optionValue As Csla.Core.IPropertyInfo)
            If FieldManager.IsFieldDirty(optionValue) Then
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@OptionKey", optionKey)
                Dim value As Object = ReadProperty(optionValue)
                cm.Parameters.AddWithValue("@OptionValue", If(TypeOf value Is [Enum], CInt(value).ToString, Convert.ToString(value)))
                cm.ExecuteNonQuery()
            End If
        End Sub

#End Region

    End Class
End Namespace
