Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Common

    ''' <summary>
    ''' Trading terms: when an invoice falls due (cash, days from invoice …) for customers, suppliers or both.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TradingTerm
        Inherits CalvefenBusinessBase(Of TradingTerm)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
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

        Private Shared ReadOnly _TermProperty As PropertyInfo(Of TradingTermType) = RegisterProperty(Of TradingTermType)(Function(c) c.Term)
        Public Property Term As TradingTermType
            Get
                Return GetProperty(_TermProperty)
            End Get
            Set(ByVal value As TradingTermType)
                SetProperty(_TermProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NumberOfDaysProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberOfDays)
        Public Property NumberOfDays As Integer
            Get
                Return GetProperty(_NumberOfDaysProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_NumberOfDaysProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomersActive)
        Public Property CustomersActive As Boolean
            Get
                Return GetProperty(_CustomersActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CustomersActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SuppliersActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SuppliersActive)
        Public Property SuppliersActive As Boolean
            Get
                Return GetProperty(_SuppliersActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SuppliersActiveProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_CustomersActiveProperty, True)
            LoadProperty(_SuppliersActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TradingTerm, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cm].[TradingTerm] WHERE TradingTermId = @Id"
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(TradingTerm))
                        LoadProperty(_IdProperty, dr.GetInteger("TradingTermId"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_TermProperty, dr.GetEnum(Of TradingTermType)("TradingTermTypeId"))
                        LoadProperty(_NumberOfDaysProperty, dr.GetInteger("NumberOfDays"))
                        LoadProperty(_CustomersActiveProperty, dr.GetBoolean("CustomersActive"))
                        LoadProperty(_SuppliersActiveProperty, dr.GetBoolean("SuppliersActive"))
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
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of TradingTerm, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteTradingTerm]"
                    cmd.Parameters.AddWithValue("@TradingTermId", criteria.Value)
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
                    cmd.CommandText = "[cm].[mergeTradingTerm]"
                    Dim parId = cmd.Parameters.AddWithValue("@TradingTermId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@TradingTermTypeId", Term)
                    cmd.Parameters.AddWithValue("@NumberOfDays", NumberOfDays)
                    cmd.Parameters.AddWithValue("@CustomersActive", CustomersActive)
                    cmd.Parameters.AddWithValue("@SuppliersActive", SuppliersActive)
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
