Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Service.Transaction
''' <summary>
''' Meter billing run: its lines are calculated by [sv].[calculateMeterBilling] for the meters due
''' up to MeterBillingTo. Saving, posting and deleting go through the [sv] stored procedures.
''' </summary>
<Serializable()> _
Public NotInheritable Class MeterBilling
    Inherits CalvefenTransactionBase(Of MeterBilling, MeterBillingLineList, MeterBillingLine)

#Region " Business Properties and Methods "

    Public Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(Of Integer)(_IdProperty)
        End Get
    End Property

    Public Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    <StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

    Public Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly _MeterBillingToProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.MeterBillingTo)

    ''' <summary>
    ''' Meters due up to this date are billed; changing it recalculates the lines.
    ''' </summary>
    Public Property MeterBillingTo() As Date
        Get
            Return GetProperty(_MeterBillingToProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_MeterBillingToProperty, value)
        End Set
    End Property

    Public Overrides ReadOnly Property TransactionType As Core.Enumerations.TransactionType
        Get
            Return Core.Enumerations.TransactionType.MeterBilling
        End Get
    End Property

    ''' <summary>
    ''' Each line checks its own due date.
    ''' </summary>
    Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
        Get
            Return New List(Of Date)
        End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of MeterBilling, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[sv].[MeterBilling]", "MeterBillingNumber", "MeterBillingId", Nothing))
        ValidationRules.AddRule(Of MeterBilling)(AddressOf CalculateLines, _MeterBillingToProperty)
        ValidationRules.AddRule(Of MeterBilling)(AddressOf AtLeastOneLineRequired, _LinesProperty)
    End Sub

    Private Shared Function CalculateLines(ByVal target As MeterBilling, e As RuleArgs) As Boolean
        ' Only a user change recalculates; fetch and save keep the stored lines.
        If target.RuleState <> ValidationRuleState.None OrElse target.IsProcessed Then Return True
        target.LoadProperty(_LinesProperty, MeterBillingLineList.CalculateList(target.MeterBillingTo))
        target.CheckRules(_LinesProperty)
        Return True
    End Function

    Private Shared Function AtLeastOneLineRequired(ByVal target As MeterBilling, e As RuleArgs) As Boolean
        e.Description = "At least one line is required."
        Return target.Lines.Count > 0
    End Function

    Protected Overrides Sub DoProcess()
        CheckRules(ValidationRuleState.OnUpdate)
        Lines.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
        DoInsertUpdate(True)

        ' Posting updates the billing warnings of the meters billed.
        ScalarCommand.ExecuteNonQuery("[sv].[updateBillingMeterWarning]", New Dictionary(Of String, Object) From {{"@MeterBillingId", Id}}, False)
    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If Lines.RaiseListChangedEvents AndAlso (TypeOf e.ChildObject Is MeterBillingLineList OrElse TypeOf e.ChildObject Is MeterBillingLine) Then
            PropertyHasChanged(_LinesProperty.Name)
        End If
    End Sub

    Private Sub New()
    End Sub

#End Region

#Region " DataPortal "

    Protected Overrides Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_MeterBillingToProperty, Date.Today)
        LoadProperty(_LinesProperty, MeterBillingLineList.NewList)
        MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MeterBilling, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getMeterBilling]"
                cmd.Parameters.AddWithValue("@MeterBillingId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If Not .Read() Then
                            Throw New DoesNotExistException(GetType(MeterBilling))
                        End If

                        LoadProperty(_IdProperty, .GetInteger("MeterBillingId"))
                        LoadProperty(_TransactionNumberProperty, .GetString("MeterBillingNumber"))
                        If UseAutomaticNumbering Then
                            LoadProperty(_IsAutomaticProperty, True)
                        End If
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_NotesProperty, .GetString("Notes"))
                        LoadProperty(_MeterBillingToProperty, .GetDateTime("MeterBillingTo"))
                        If .GetBoolean("IsPosted") Then
                            MarkProcessed()
                        End If

                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        ' Header first, lines in the second result set.
                        .NextResult()
                        LoadProperty(_LinesProperty, MeterBillingLineList.GetList(dr))
                    End With
                End Using
            End Using
            CheckRules(ValidationRuleState.OnFetch)
        End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of MeterBilling, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteMeterBilling]"
                cmd.Parameters.AddWithValue("@MeterBillingId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(IsPosted As Boolean)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeMeterBilling]"

                With cmd.Parameters
                    Dim parId = .AddWithValue("@MeterBillingId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = .AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput

                    If IsAutomatic AndAlso IsNew Then
                        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    .AddWithValue("@MeterBillingNumber", TransactionNumber)
                    .AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    .AddWithValue("@IsPosted", IsPosted)
                    .AddWithValue("@MeterBillingTo", MeterBillingTo)
                    .AddWithValue("@Description", Description)
                    .AddWithValue("@Notes", Notes)
                    .AddWithValue("@BatchNo", IIf(IsPosted, BatchNo, DBNull.Value))
                    .AddWithValue("@SequenceNo", IIf(IsPosted, SequenceNo, DBNull.Value))
                    .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()
                    _LastModifiedDateTime = DirectCast(parLastModifiedOn.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    If IsNew Then
                        LoadProperty(_IdProperty, DirectCast(parId.Value, Integer))
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End With

                If IsPosted Then
                    ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Process)
                Else
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                End If

                FieldManager.UpdateChildren(Me)
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
