Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

    ''' <summary>
    ''' A stock location, with the general ledger accounts its stock movements post to (ids of the accounts).
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Location
        Inherits CalvefenBusinessBase(Of Location)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(25)>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesAccount)
        Public Property SalesAccount As Integer
            Get
                Return GetProperty(_SalesAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PurchasesAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesAccount)
        Public Property PurchasesAccount As Integer
            Get
                Return GetProperty(_PurchasesAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ClosingInventoryAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ClosingInventoryAccount)
        Public Property ClosingInventoryAccount As Integer
            Get
                Return GetProperty(_ClosingInventoryAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ClosingInventoryAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfSaleAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfSaleAccount)
        Public Property CostOfSaleAccount As Integer
            Get
                Return GetProperty(_CostOfSaleAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfSaleAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfPurchaseAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfPurchaseAccount)
        Public Property CostOfPurchaseAccount As Integer
            Get
                Return GetProperty(_CostOfPurchaseAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfPurchaseAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfManufacturingAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfManufacturingAccount)
        Public Property CostOfManufacturingAccount As Integer
            Get
                Return GetProperty(_CostOfManufacturingAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfManufacturingAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfJobAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfJobAccount)
        Public Property CostOfJobAccount As Integer
            Get
                Return GetProperty(_CostOfJobAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfJobAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfServiceAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfServiceAccount)
        Public Property CostOfServiceAccount As Integer
            Get
                Return GetProperty(_CostOfServiceAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfServiceAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostOfInventoryAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostOfInventoryAccount)
        Public Property CostOfInventoryAccount As Integer
            Get
                Return GetProperty(_CostOfInventoryAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostOfInventoryAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _InventoryAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.InventoryAccount)
        Public Property InventoryAccount As Integer
            Get
                Return GetProperty(_InventoryAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_InventoryAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesAccrualAccount)
        Public Property SalesAccrualAccount As Integer
            Get
                Return GetProperty(_SalesAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesAccrualAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PurchasesAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesAccrualAccount)
        Public Property PurchasesAccrualAccount As Integer
            Get
                Return GetProperty(_PurchasesAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesAccrualAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobAccrualAccount)
        Public Property JobAccrualAccount As Integer
            Get
                Return GetProperty(_JobAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_JobAccrualAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceAccrualAccount)
        Public Property ServiceAccrualAccount As Integer
            Get
                Return GetProperty(_ServiceAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ServiceAccrualAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LabourAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourAccount)
        Public Property LabourAccount As Integer
            Get
                Return GetProperty(_LabourAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LabourAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourAccrualAccount)
        Public Property LabourAccrualAccount As Integer
            Get
                Return GetProperty(_LabourAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourAccrualAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OverheadAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OverheadAccount)
        Public Property OverheadAccount As Integer
            Get
                Return GetProperty(_OverheadAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_OverheadAccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OverheadAccrualAccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OverheadAccrualAccount)
        Public Property OverheadAccrualAccount As Integer
            Get
                Return GetProperty(_OverheadAccrualAccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_OverheadAccrualAccountProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[ic].[Location]", "Code", "LocationId", Nothing), 0)
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Location, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [ic].[Location] WHERE LocationId = @Id"
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(Location))
                        LoadProperty(_IdProperty, dr.GetInteger("LocationId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_SalesAccountProperty, dr.GetInteger("SalesAccountId"))
                        LoadProperty(_PurchasesAccountProperty, dr.GetInteger("PurchasesAccountId"))
                        LoadProperty(_ClosingInventoryAccountProperty, dr.GetInteger("ClosingInventoryAccountId"))
                        LoadProperty(_CostOfSaleAccountProperty, dr.GetInteger("CostOfSaleAccountId"))
                        LoadProperty(_CostOfPurchaseAccountProperty, dr.GetInteger("CostOfPurchaseAccountId"))
                        LoadProperty(_CostOfManufacturingAccountProperty, dr.GetInteger("CostOfManufacturingAccountId"))
                        LoadProperty(_CostOfJobAccountProperty, dr.GetInteger("CostOfJobAccountId"))
                        LoadProperty(_CostOfServiceAccountProperty, dr.GetInteger("CostOfServiceAccountId"))
                        LoadProperty(_CostOfInventoryAccountProperty, dr.GetInteger("CostOfInventoryAccountId"))
                        LoadProperty(_InventoryAccountProperty, dr.GetInteger("InventoryAccountId"))
                        LoadProperty(_SalesAccrualAccountProperty, dr.GetInteger("SalesAccrualAccountId"))
                        LoadProperty(_PurchasesAccrualAccountProperty, dr.GetInteger("PurchasesAccrualAccountId"))
                        LoadProperty(_JobAccrualAccountProperty, dr.GetInteger("JobAccrualAccountId"))
                        LoadProperty(_ServiceAccrualAccountProperty, dr.GetInteger("ServiceAccrualAccountId"))
                        LoadProperty(_LabourAccountProperty, dr.GetInteger("LabourAccountId"))
                        LoadProperty(_LabourAccrualAccountProperty, dr.GetInteger("LabourAccrualAccountId"))
                        LoadProperty(_OverheadAccountProperty, dr.GetInteger("OverheadAccountId"))
                        LoadProperty(_OverheadAccrualAccountProperty, dr.GetInteger("OverheadAccrualAccountId"))
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                    End Using
                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Location, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteLocation]"
                    cmd.Parameters.AddWithValue("@LocationId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The merge procedure adds or changes the row and hands back its id and modification time.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                If Not Me.IsNew AndAlso Not Active Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(Location), Me.Id, True)
                End If

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeLocation]"
                    Dim parId = cmd.Parameters.AddWithValue("@LocationId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@SalesAccountId", SalesAccount)
                    cmd.Parameters.AddWithValue("@PurchasesAccountId", PurchasesAccount)
                    cmd.Parameters.AddWithValue("@ClosingInventoryAccountId", ClosingInventoryAccount)
                    cmd.Parameters.AddWithValue("@CostOfSaleAccountId", CostOfSaleAccount)
                    cmd.Parameters.AddWithValue("@CostOfPurchaseAccountId", CostOfPurchaseAccount)
                    cmd.Parameters.AddWithValue("@CostOfManufacturingAccountId", CostOfManufacturingAccount)
                    cmd.Parameters.AddWithValue("@CostOfJobAccountId", CostOfJobAccount)
                    cmd.Parameters.AddWithValue("@CostOfServiceAccountId", CostOfServiceAccount)
                    cmd.Parameters.AddWithValue("@CostOfInventoryAccountId", CostOfInventoryAccount)
                    cmd.Parameters.AddWithValue("@InventoryAccountId", InventoryAccount)
                    cmd.Parameters.AddWithValue("@SalesAccrualAccountId", SalesAccrualAccount)
                    cmd.Parameters.AddWithValue("@PurchasesAccrualAccountId", PurchasesAccrualAccount)
                    cmd.Parameters.AddWithValue("@JobAccrualAccountId", JobAccrualAccount)
                    cmd.Parameters.AddWithValue("@ServiceAccrualAccountId", ServiceAccrualAccount)
                    cmd.Parameters.AddWithValue("@LabourAccountId", LabourAccount)
                    cmd.Parameters.AddWithValue("@LabourAccrualAccountId", LabourAccrualAccount)
                    cmd.Parameters.AddWithValue("@OverheadAccountId", OverheadAccount)
                    cmd.Parameters.AddWithValue("@OverheadAccrualAccountId", OverheadAccrualAccount)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", Core.Data.Database.APPLICATION_KEY)
                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, CInt(parId.Value))
                    _LastModifiedDateTime = CDate(parLastModifiedOn.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End Using

                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
            End Using
        End Sub

#End Region

    End Class

End Namespace
