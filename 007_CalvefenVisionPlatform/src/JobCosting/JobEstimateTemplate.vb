Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace JobCosting
    ''' <summary>
    ''' A job estimate template, the parent of its JobEstimateTemplateLine rows. Job 0 means the
    ''' template serves any job; IsFixedCost and IsFixedCharge say whether a transaction built from
    ''' it keeps the template's cost and charge.
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateTemplate
        Inherits CalvefenBusinessBase(Of JobEstimateTemplate)
        Implements IExtendedProperty

#Region " Business Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _NumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobEstimateTemplateNumber)
        Public Property JobEstimateTemplateNumber() As String
            Get
                Return GetProperty(_NumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NumberProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
        Public Property Job() As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_JobProperty, value)
            End Set
        End Property

        Public ReadOnly Property JobDetails() As JobDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Job)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsFixedCostProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsFixedCost)
        Public Property IsFixedCost() As Boolean
            Get
                Return GetProperty(_IsFixedCostProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsFixedCostProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IsFixedChargeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsFixedCharge)
        Public Property IsFixedCharge() As Boolean
            Get
                Return GetProperty(_IsFixedChargeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsFixedChargeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LinesProperty As PropertyInfo(Of JobEstimateTemplateLineList) = RegisterProperty(Of JobEstimateTemplateLineList)(Function(c) c.Lines)
        Public ReadOnly Property Lines() As JobEstimateTemplateLineList
            Get
                Return GetProperty(_LinesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' A template is never processed, so its lines keep refusing blocked cost centres and
        ''' stages.
        ''' </summary>
        Public ReadOnly Property AllowWriteAfterProcess() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property TotalCost() As Decimal
            Get
                Return Lines.Sum(Function(obj) obj.BaseCost)
            End Get
        End Property

        Public ReadOnly Property TotalCharge() As Decimal
            Get
                Return Lines.Sum(Function(obj) obj.Charge)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of JobEstimateTemplate)(AddressOf ValidJob, _JobProperty)
        End Sub

        ''' <summary>
        ''' Job 0 is allowed (any job); any other job must exist.
        ''' </summary>
        Private Shared Function ValidJob(ByVal target As JobEstimateTemplate, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Job <> 0 AndAlso Not target.JobDetails.IsValid Then
                e.Description = "This job does not exist"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_LinesProperty, JobEstimateTemplateLineList.NewList)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateTemplate).Name, 0))
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' [jc].[getJobEstimateTemplate] returns the header row, then the lines.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobEstimateTemplate, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[getJobEstimateTemplate]"
                    cmd.Parameters.AddWithValue("@JobEstimateTemplateId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(JobEstimateTemplate))
                        LoadProperty(_IdProperty, dr.GetInteger("JobEstimateTemplateId"))
                        LoadProperty(_NumberProperty, dr.GetString("JobEstimateTemplateNumber"))
                        LoadProperty(_JobProperty, dr.GetInteger("JobId"))
                        LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_NotesProperty, dr.GetString("Notes"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_IsFixedCostProperty, dr.GetBoolean("IsFixedCost"))
                        LoadProperty(_IsFixedChargeProperty, dr.GetBoolean("IsFixedCharge"))
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                        dr.NextResult()
                        LoadProperty(_LinesProperty, JobEstimateTemplateLineList.GetList(dr))
                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimateTemplate).Name, Id))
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
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of JobEstimateTemplate, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobEstimateTemplate]"
                    cmd.Parameters.AddWithValue("@JobEstimateTemplateId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobEstimateTemplate]"
                    Dim pId = cmd.Parameters.AddWithValue("@JobEstimateTemplateId", Id)
                    pId.Direction = ParameterDirection.InputOutput
                    Dim pLastModified = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    pLastModified.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@JobEstimateTemplateNumber", JobEstimateTemplateNumber)
                    cmd.Parameters.AddWithValue("@JobId", Job)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@IsFixedCost", IsFixedCost)
                    cmd.Parameters.AddWithValue("@IsFixedCharge", IsFixedCharge)
                    cmd.Parameters.AddWithValue("@TotalCost", TotalCost)
                    cmd.Parameters.AddWithValue("@TotalCharge", TotalCharge)
                    cmd.Parameters.AddWithValue("@ForeignTotal", Lines.Sum(Function(obj) obj.Cost))
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    cmd.ExecuteNonQuery()
                    ' The lines are saved against the stored id.
                    LoadProperty(_IdProperty, CInt(pId.Value))
                    _LastModifiedDateTime = CDate(pLastModified.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    FieldManager.UpdateChildren(Me)
                    Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The lines of a job estimate template, one subclass per line type (IC, CR, LB).
    ''' </summary>
    <Serializable()> _
    Public Class JobEstimateTemplateLineList
        Inherits CalvefenBusinessListBase(Of JobEstimateTemplateLineList, JobEstimateTemplateLine)

        Public ReadOnly Property RootParent() As JobEstimateTemplate
            Get
                Return TryCast(Me.Parent, JobEstimateTemplate)
            End Get
        End Property

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewList() As JobEstimateTemplateLineList
            Return DataPortal.CreateChild(Of JobEstimateTemplateLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobEstimateTemplateLineList
            Return DataPortal.FetchChild(Of JobEstimateTemplateLineList)(edr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Me.RaiseListChangedEvents = False
            Do While edr.Read()
                Select Case edr.GetEnum(Of JobLineType)("JobLineTypeId")
                    Case JobLineType.IC
                        Me.Add(ICJobEstimateTemplateLine.GetObject(edr))
                    Case JobLineType.CR
                        Me.Add(CRJobEstimateTemplateLine.GetObject(edr))
                    Case JobLineType.LB
                        Me.Add(LBJobEstimateTemplateLine.GetObject(edr))
                End Select
            Loop
            Me.RaiseListChangedEvents = True
        End Sub

    End Class
End Namespace
