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
''' Meter servicing run: its lines are calculated by [sv].[calculateMeterServicing] for the meters due
''' up to MeterServicingTo. Saving, posting and deleting go through the [sv] stored procedures.
''' </summary>
<Serializable()> _
Public NotInheritable Class MeterServicing
    Inherits CalvefenTransactionBase(Of MeterServicing, MeterServicingLineList, MeterServicingLine)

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

    Public Shared ReadOnly _MeterServicingToProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.MeterServicingTo)

    ''' <summary>
    ''' Meters due up to this date are serviced; changing it recalculates the lines.
    ''' </summary>
    Public Property MeterServicingTo() As Date
        Get
            Return GetProperty(_MeterServicingToProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_MeterServicingToProperty, value)
        End Set
    End Property

    Public Overrides ReadOnly Property TransactionType As Core.Enumerations.TransactionType
        Get
            Return Core.Enumerations.TransactionType.MeterServicing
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
        ValidationRules.AddRule(Of MeterServicing, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[sv].[MeterServicing]", "MeterServicingNumber", "MeterServicingId", Nothing))
        ValidationRules.AddRule(Of MeterServicing)(AddressOf CalculateLines, _MeterServicingToProperty)
        ValidationRules.AddRule(Of MeterServicing)(AddressOf AtLeastOneLineRequired, _LinesProperty)
    End Sub

    Private Shared Function CalculateLines(ByVal target As MeterServicing, e As RuleArgs) As Boolean
        ' Only a user change recalculates; fetch and save keep the stored lines.
        If target.RuleState <> ValidationRuleState.None OrElse target.IsProcessed Then Return True
        target.LoadProperty(_LinesProperty, MeterServicingLineList.CalculateList(target.MeterServicingTo))
        target.CheckRules(_LinesProperty)
        Return True
    End Function

    Private Shared Function AtLeastOneLineRequired(ByVal target As MeterServicing, e As RuleArgs) As Boolean
        e.Description = "At least one line is required."
        Return target.Lines.Count > 0
    End Function

    Protected Overrides Sub DoProcess()
        CheckRules(ValidationRuleState.OnUpdate)
        Lines.ToList.ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
        DoInsertUpdate(True)

        ' Posting updates the service warnings of the meters serviced.
        ScalarCommand.ExecuteNonQuery("[sv].[updateServiceMeterWarning]", New Dictionary(Of String, Object) From {{"@MeterServicingId", Id}}, False)
    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If Lines.RaiseListChangedEvents AndAlso (TypeOf e.ChildObject Is MeterServicingLineList OrElse TypeOf e.ChildObject Is MeterServicingLine) Then
            PropertyHasChanged(_LinesProperty.Name)
        End If
    End Sub

    Private Sub New()
    End Sub

#End Region

#Region " DataPortal "

    Protected Overrides Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_MeterServicingToProperty, Date.Today)
        LoadProperty(_LinesProperty, MeterServicingLineList.NewList)
        MyBase.DataPortal_Create()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MeterServicing, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getMeterServicing]"
                cmd.Parameters.AddWithValue("@MeterServicingId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If Not .Read() Then
                            Throw New DoesNotExistException(GetType(MeterServicing))
                        End If

                        LoadProperty(_IdProperty, .GetInteger("MeterServicingId"))
                        LoadProperty(_TransactionNumberProperty, .GetString("MeterServicingNumber"))
                        If UseAutomaticNumbering Then
                            LoadProperty(_IsAutomaticProperty, True)
                        End If
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_NotesProperty, .GetString("Notes"))
                        LoadProperty(_MeterServicingToProperty, .GetDateTime("MeterServicingTo"))
                        If .GetBoolean("IsPosted") Then
                            MarkProcessed()
                        End If

                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        ' Header first, lines in the second result set.
                        .NextResult()
                        LoadProperty(_LinesProperty, MeterServicingLineList.GetList(dr))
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
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of MeterServicing, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteMeterServicing]"
                cmd.Parameters.AddWithValue("@MeterServicingId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(IsPosted As Boolean)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeMeterServicing]"

                With cmd.Parameters
                    Dim parId = .AddWithValue("@MeterServicingId", Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = .AddWithValue("@LastModifiedOn", Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput

                    If IsAutomatic AndAlso IsNew Then
                        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    .AddWithValue("@MeterServicingNumber", TransactionNumber)
                    .AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    .AddWithValue("@IsPosted", IsPosted)
                    .AddWithValue("@MeterServicingTo", MeterServicingTo)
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

                FieldManager.UpdateChildren(Me, IsPosted)
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
