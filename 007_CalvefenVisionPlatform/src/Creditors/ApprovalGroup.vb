' Holds and saves approval groups, each with a code, description, active flag and minimum
' threshold, plus child lists of users and limits, using CSLA business objects. ApprovalGroup is
' the editable form: it loads one row and both child lists on fetch, saves through one merge
' stored procedure followed by its children, and deletes through a stored procedure. Changes in
' limits or users feed back into OnPropertyChanged so the children's rules are re-checked whenever
' the parent changes. ApprovalGroupDetailInfo is a read-only view of the same row whose users and
' limits are fetched only when first read, and it reports a missing row through IsValid instead of
' throwing.
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Core
Imports System.ComponentModel
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Localisation

Namespace Creditors

<Serializable()>
Public Class ApprovalGroup
    Inherits Core.CalvefenBusinessBase(Of ApprovalGroup)
    Implements ILockableObject

#Region "Business Methods"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    <Required()>
    <StringLength(25)>
    Public Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required()>
    <StringLength(50)>
    Public Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MinimumThresholdProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumThreshold)
    ''' <summary>
    ''' Accepts values from 0 to 100,000,000 inclusive, so a negative threshold breaks a rule.
    ''' </summary>
    <Range(0.0, 100000000.0)>
    Public Property MinimumThreshold As Decimal
        Get
            Return GetProperty(_MinimumThresholdProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_MinimumThresholdProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _UsersProperty As PropertyInfo(Of ApprovalGroupUserList) = RegisterProperty(Of ApprovalGroupUserList)(Function(c) c.Users)
    Public Property Users As ApprovalGroupUserList
        Get
            Return GetProperty(_UsersProperty)
        End Get
        Set(value As ApprovalGroupUserList)
            SetProperty(_UsersProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _LimitsProperty As PropertyInfo(Of ApprovalGroupLimitList) = RegisterProperty(Of ApprovalGroupLimitList)(Function(c) c.Limits)
    ''' <summary>
    ''' Read-only because the list is only ever replaced through LoadProperty in the data portal
    ''' methods; callers change its contents, not the reference.
    ''' </summary>
    Public ReadOnly Property Limits As ApprovalGroupLimitList
        Get
            Return GetProperty(_LimitsProperty)
        End Get
    End Property

    Private Shared ReadOnly _RequisitionInProgressProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.RequisitionInProgress)
    ''' <summary>
    ''' True only when a purchase requisition for this group was awaiting approval at fetch time; a
    ''' new group starts as False.
    ''' </summary>
    Public ReadOnly Property RequisitionInProgress As Boolean
        Get
            Return GetProperty(_RequisitionInProgressProperty)
        End Get
    End Property

    ''' <summary>
    ''' Any change to a limit or to the limit list is reported as a change of the Limits property,
    ''' which sends it through OnPropertyChanged below so every limit's Id rule is checked again
    ''' after edits to a sibling.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
        If e.ChildObject.GetType Is GetType(ApprovalGroupLimit) OrElse e.ChildObject.GetType Is GetType(ApprovalGroupLimitList) Then
            PropertyHasChanged(_LimitsProperty.Name)
        End If
        MyBase.OnChildChanged(e)
    End Sub

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        ' Limits and Users changes each trigger a pass over every child, so the cost grows with
        ' list size on every edit.
        If propertyName.Equals(_LimitsProperty.Name) Then
            'make sure all the limits validate the limit id
            Limits.ToList.ForEach(Sub(s)
                                      s.CheckRules(ApprovalGroupLimit._IdProperty)
                                  End Sub)
        ElseIf propertyName.Equals(_UsersProperty.Name) OrElse
               propertyName.Equals(_ActiveProperty.Name) Then

            'make sure all the users can be deleted without validating 
            Users.ToList.ForEach(
                Sub(s)
                    ' Re-checks each user's rules for its user property, because a change to Users
                    ' or to the parent's Active flag can change whether those rules pass.
                    s.CheckRules(ApprovalGroupUser._UserProperty)
                End Sub)
        End If
        MyBase.OnPropertyChanged(propertyName)
    End Sub

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Rejects a Code that already exists in [cr].[ApprovalGroup], with ApprovalGroupId given
        ' as the key column; priority 5 places it after rules with lower priority numbers.
        ValidationRules.AddRule(Of Object, Validation.CommonRules.NoDuplicatesAllowedArgs)(
         AddressOf Validation.CommonRules.NoDuplicatesAllowed,
         New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty,
                                                 "[cr].[ApprovalGroup]",
                                                 "Code", "ApprovalGroupId", Nothing), 5)

        ' Tied to the Limits property name, so it is evaluated when that name is checked,
        ' including the changes raised from OnChildChanged.
        ValidationRules.AddRule(Of ApprovalGroup)(AddressOf SingleLimitMustExist, _LimitsProperty.Name)

    End Sub

    ''' <summary>
    ''' Passes when Limits has at least one entry, so removing every limit makes the group invalid
    ''' with the description given here.
    ''' </summary>
    Private Shared Function SingleLimitMustExist(target As ApprovalGroup,
                                                 e As RuleArgs) As Boolean
        e.Description = "A single limit must exist"
        Return target.Limits.Any()
    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private so instances come only from the data portal methods below.
    ''' </summary>
    Private Sub New()
        'require use of factory methods
    End Sub

    ''' <summary>
    ''' New groups start active with no requisition in progress, empty child lists loaded with id 0,
    ''' and one blank limit added so SingleLimitMustExist passes from the start; the limit list must
    ''' be loaded before AddNew is called on it.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ActiveProperty, True)
        LoadProperty(_RequisitionInProgressProperty, False)

        'create child objects
        LoadProperty(_UsersProperty, ApprovalGroupUserList.GetList(0))
        LoadProperty(_LimitsProperty, ApprovalGroupLimitList.GetList(0))

        'create a default limit
        Limits.AddNew()

        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Reads the group by id; a missing row throws DoesNotExistException rather than returning an
    ''' empty object.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ApprovalGroup, Integer))

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = cm.Connection.CreateCommand
                command.CommandType = CommandType.Text
                command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ApprovalGroupId", "[cr].[ApprovalGroup]", "ApprovalGroupId")
                command.Parameters.AddWithValue("@ApprovalGroupId", criteria.Value)

                Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                    If reader.Read Then

                        With reader
                            LoadProperty(_IdProperty, .GetInteger("ApprovalGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_MinimumThresholdProperty, .GetDecimal("MinimumThreshold"))

                            'load child objects
                            LoadProperty(_UsersProperty, ApprovalGroupUserList.GetList(Id))
                            ' Both child lists read Id, so they must load after the Id property at
                            ' the top of this block.
                            LoadProperty(_LimitsProperty, ApprovalGroupLimitList.GetList(Id))

                            'Get the originating information
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With

                        ' Set to True when any purchase requisition for this group has the
                        ' AwaitingApproval status, e.g. one such requisition is enough even if
                        ' others are closed.
                        LoadProperty(_RequisitionInProgressProperty,
                                     ScalarCommand.RecordExists(
                                         String.Format("SELECT NULL FROM {0} WHERE  {1}=@Id AND {2}=@StatusId",
                                                       "[cr].[PurchaseRequisition]",
                                                       "ApprovalGroupId",
                                                       "StatusId"),
                                         New Dictionary(Of String, Object) From {
                                             {"@Id", criteria.Value},
                                             {"@StatusId", PurchaseRequisitionStatus.AwaitingApproval}
                                         }))

                    Else
                        Throw New DoesNotExistException(GetType(ApprovalGroup))
                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate inside a TransactionScope, so the merge and the child
    ''' updates commit or roll back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of ApprovalGroup, Integer))

        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            'log the fact that we have deleted this approval group.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

            Using command = CM.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[cr].[deleteApprovalGroup]"
                command.Parameters.AddWithValue("@ApprovalGroupId", criteria.Value)
                command.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update both go through one merge stored procedure; the procedure, not this code,
    ''' decides whether a row is created or changed.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' Only an existing group being switched to inactive is checked, and the check runs
            ' before anything is written.
            If Not IsNew AndAlso Not Active Then
                InactiveDeleteRule.CanMakeRecordInactive(GetType(ApprovalGroup), Id, True)
            End If

            Using command = CM.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[cr].[mergeApprovalGroup]"

                ' Sent as input and read back after execution, so the id the procedure settles on
                ' becomes the object's Id.
                Dim idParam = command.Parameters.AddWithValue("@ApprovalGroupId", Id)
                idParam.Direction = ParameterDirection.InputOutput

                ' Sent with the local time and read back, so the object holds the timestamp the
                ' procedure actually stored.
                Dim lastModified = command.Parameters.AddWithValue("@LastModifiedOn", Now())
                lastModified.Direction = ParameterDirection.InputOutput

                With command.Parameters
                    .AddWithValue("@Code", Code)
                    .AddWithValue("@Description", Description)
                    .AddWithValue("@IsActive", Active)
                    .AddWithValue("@MinimumThreshold", MinimumThreshold)
                    .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                End With

                command.ExecuteNonQuery()

                ' DirectCast expects an Integer and a Date back; a DBNull would throw
                ' InvalidCastException. The Id is loaded before the child updates below, which
                ' receive this object as their parent.
                LoadProperty(_IdProperty, DirectCast(idParam.Value, Integer))
                _LastModifiedDateTime = DirectCast(lastModified.Value, Date)
                _LastModifiedBy = Principal.CurrentPrincipal.UserName

                ' Creation details are set only while the object is still new, copying the
                ' modification values just read back.
                If IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                'update child objects
                FieldManager.UpdateChildren(Me)

            End Using
        End Using

        ' Logged after the connection is closed; IsNew picks Create for an insert and Modify for
        ' an update.
        ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Modify))

    End Sub

#End Region

    ''' <summary>
    ''' ILockableObject members pass straight through to this object's Description and Id.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
        Get
            Return Description
        End Get
    End Property

    Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
        Get
            Return Id
        End Get
    End Property
End Class

<Serializable()>
Public NotInheritable Class ApprovalGroupDetailInfo
    Inherits Core.CalvefenReadOnlyBase(Of ApprovalGroupDetailInfo)

#Region "Business Methods"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) =
        RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Private Shared ReadOnly _MinimumThresholdProperty As PropertyInfo(Of Decimal) =
        RegisterProperty(Of Decimal)(Function(c) c.MinimumThreshold)
    Public ReadOnly Property MinimumThreshold As Decimal
        Get
            Return GetProperty(_MinimumThresholdProperty)
        End Get
    End Property

    Private Shared ReadOnly _UsersProperty As PropertyInfo(Of List(Of Integer)) =
        RegisterProperty(Of List(Of Integer))(Function(c) c.Users)
    ''' <summary>
    ''' Users is a plain list of user ids, loaded once on first read and then reused.
    ''' </summary>
    Public ReadOnly Property Users As List(Of Integer)
        Get
            'created lazy loading here because issues occur sometimes with sub queries false back a null, this is difficult to 
            'prepare for when binding to an UI 
            If Not FieldManager.FieldExists(_UsersProperty) Then
                ' FOR XML PATH joins the ids with a leading comma and STUFF removes the first
                ' character, e.g. users 4, 9 and 12 give ",4,9,12" then "4,9,12".
                Dim userIds = ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT ',' + CAST({0} AS VARCHAR(10)) FROM {1} WHERE {2} = @ApprovalGroupId FOR XML PATH('')), 1, 1, '' )", "UserId", "[cr].[ApprovalGroupUser]", "ApprovalGroupId"), "@ApprovalGroupId", Id)
                ' A null or empty result becomes an empty list; otherwise each comma-separated
                ' part is parsed, e.g. "4,9,12" gives the list 4, 9, 12.
                LoadProperty(_UsersProperty, If(Not String.IsNullOrEmpty(userIds), userIds.Split(CChar(",")).Select(Function(i) Integer.Parse(i)).ToList, New List(Of Integer)))
            End If
            Return GetProperty(_UsersProperty)
        End Get
    End Property

    Private Shared ReadOnly _LimitsProperty As PropertyInfo(Of ApprovalGroupLimitInfoList) =
        RegisterProperty(Of ApprovalGroupLimitInfoList)(Function(c) c.Limits)
    Public ReadOnly Property Limits As ApprovalGroupLimitInfoList
        Get
            ' Limits are fetched by Id only on first read and kept for later reads.
            If Not FieldManager.FieldExists(_LimitsProperty) Then
                LoadProperty(_LimitsProperty, ApprovalGroupLimitInfoList.GetList(Id))
            End If
            Return GetProperty(_LimitsProperty)
        End Get
    End Property

    ''' <summary>
    ''' False until a fetch finds the row, so callers check it instead of catching an exception.
    ''' </summary>
    Private _IsValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _IsValid
        End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Goes through the data portal, which runs the private DataPortal_Fetch below with the id
    ''' wrapped in SingleCriteria.
    ''' </summary>
    Public Shared Function GetObject(id As Integer) As ApprovalGroupDetailInfo

        Return DataPortal.Fetch(Of ApprovalGroupDetailInfo)(New SingleCriteria(Of ApprovalGroupDetailInfo, Integer)(id))

    End Function

    ''' <summary>
    ''' Loads only the simple columns; Users and Limits are left for their lazy getters.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ApprovalGroupDetailInfo, Integer))

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = cm.Connection.CreateCommand
                command.CommandType = CommandType.Text
                command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[cr].[ApprovalGroup]", "ApprovalGroupId")
                command.Parameters.AddWithValue("@Id", criteria.Value)

                Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                    With reader

                        If .Read Then

                            'load simple properties
                            LoadProperty(_IdProperty, .GetInteger("ApprovalGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_MinimumThresholdProperty, .GetDecimal("MinimumThreshold"))

                            _IsValid = True
                        Else
                            ' With no row found, the properties keep their defaults and IsValid is
                            ' the only sign of it.
                            _IsValid = False
                        End If

                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
