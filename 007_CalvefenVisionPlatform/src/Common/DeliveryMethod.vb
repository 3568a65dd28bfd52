Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Common

    ''' <summary>
    ''' A way goods are delivered (carrier, courier …), with the account held with it and the day's cut-off time.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DeliveryMethod
        Inherits CalvefenBusinessBase(Of DeliveryMethod)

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

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public Property AccountNumber As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountNumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CutOffTimeProperty As PropertyInfo(Of TimeSpan?) = RegisterProperty(Of TimeSpan?)(Function(c) c.CutOffTime)
        Public Property CutOffTime As TimeSpan?
            Get
                Return GetProperty(_CutOffTimeProperty)
            End Get
            Set(ByVal value As TimeSpan?)
                SetProperty(_CutOffTimeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomerActive)
        Public Property CustomerActive As Boolean
            Get
                Return GetProperty(_CustomerActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CustomerActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SupplierActive)
        Public Property SupplierActive As Boolean
            Get
                Return GetProperty(_SupplierActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SupplierActiveProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[DeliveryMethod]", "Code", "DeliveryMethodId", Nothing), 0)
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_CustomerActiveProperty, True)
            LoadProperty(_SupplierActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DeliveryMethod, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[DeliveryMethod] WHERE DeliveryMethodId = @Id"
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(DeliveryMethod))
                        LoadProperty(_IdProperty, dr.GetInteger("DeliveryMethodId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_AccountNumberProperty, dr.GetString("AccountNumber"))
                        LoadProperty(_CutOffTimeProperty, dr.GetNullableTimeSpan("CutOffTime"))
                        LoadProperty(_CustomerActiveProperty, dr.GetBoolean("CustomerActive"))
                        LoadProperty(_SupplierActiveProperty, dr.GetBoolean("SupplierActive"))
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
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of DeliveryMethod, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteDeliveryMethod]"
                    cmd.Parameters.AddWithValue("@DeliveryMethodId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The merge procedure adds or changes the row and hands back its id and modification time.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeDeliveryMethod]"
                    Dim parId = cmd.Parameters.AddWithValue("@DeliveryMethodId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@AccountNumber", AccountNumber)
                    cmd.Parameters.AddWithValue("@CutOffTime", If(CutOffTime.HasValue, CObj(CutOffTime.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@CustomerActive", CustomerActive)
                    cmd.Parameters.AddWithValue("@SupplierActive", SupplierActive)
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
