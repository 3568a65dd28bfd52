Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Admin
Imports Csla.Validation
Imports Csla.Core
Imports System
Imports Calvefen.Vision.Platform.Security

Namespace GeneralLedger
    ''' <summary>
    ''' Editable general ledger segment, stored through the [gl].[mergeSegment] and
    ''' [gl].[deleteSegment] procedures. Its validation rules query the database directly, so
    ''' checking a rule can cost a round trip.
    ''' </summary>
    <Serializable()> _
    Public Class Segment
        Inherits CalvefenBusinessBase(Of Segment)
        Implements ILockableObject

        ''' <summary>
        ''' Account type id that OnlyASingleProfitBroughtForwardAccountAllowed compares AccountType
        ''' against.
        ''' </summary>
        Private Const PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE As Integer = 21

#Region " Object Properties "

#Region " Published Properties & Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Decides which mask applies to Code, and whether the account-type rules apply at all.
        ''' They only do at Level1.
        ''' </summary>
        Private Shared ReadOnly _SegmentLevelProperty As PropertyInfo(Of SegmentPriorityLevel) = _
    RegisterProperty(Of SegmentPriorityLevel)(Function(c) c.SegmentLevel)
        <Required()> _
        Public Property SegmentLevel() As SegmentPriorityLevel
            Get
                Return GetProperty(_SegmentLevelProperty)
            End Get
            Set(ByVal value As SegmentPriorityLevel)
                SetProperty(_SegmentLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)
        <Required()> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered with a default of True, so a newly created segment starts out active.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
             RegisterProperty(Of Boolean)(Function(c) c.Active, "Active", True)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ActiveProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = _
             RegisterProperty(Of Integer)(Function(c) c.AccountType)
        Public Property AccountType() As Integer
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_AccountTypeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _SegmentOptionProperty As PropertyInfo(Of SegmentOptionInfoList) = _
            RegisterProperty(Of SegmentOptionInfoList)(Function(c) c.SegmentOptions)
        ''' <summary>
        ''' Loaded lazily on first read from the shared option list, then reused. The two mask rules
        ''' look up the EditMask and RegEx for the current SegmentLevel here, so that level must
        ''' have an entry.
        ''' </summary>
        Private ReadOnly Property SegmentOptions() As SegmentOptionInfoList
            Get
                If Not FieldManager.FieldExists(_SegmentOptionProperty) Then
                    LoadProperty(_SegmentOptionProperty, CalvefenReadOnlyListBase(Of SegmentOptionInfoList, SegmentOptionInfo).GetList)
                End If
                Return ReadProperty(_SegmentOptionProperty)
            End Get
        End Property


        Private Shared ReadOnly _IsProfitAndLossProperty As PropertyInfo(Of Boolean) = _
    RegisterProperty(Of Boolean)(Function(c) c.IsProfitAndLoss)
        Private ReadOnly Property IsProfitAndLoss() As Boolean
            Get
                Return GetProperty(_IsProfitAndLossProperty)
            End Get
        End Property

        Private Shared ReadOnly _OldAccountTypeDetailsProperty As PropertyInfo(Of AccountTypeDetailInfo) = _
   RegisterProperty(Of AccountTypeDetailInfo)(Function(c) c.OldAccountTypeDetails)
        ''' <summary>
        ''' Snapshot of the account type details as last fetched or saved. DataPortal_Create sets it
        ''' to Nothing, and AccountTypeRequired only reads it for segments that are not new.
        ''' </summary>
        Private ReadOnly Property OldAccountTypeDetails() As AccountTypeDetailInfo
            Get
                Return GetProperty(_OldAccountTypeDetailsProperty)
            End Get
        End Property


#End Region

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA runs lower priority values first. The mask-length check, at the default priority,
        ''' therefore runs before the regex, account-type, duplicate and profit-brought-forward
        ''' checks at priority 10.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of Segment)(AddressOf ValidSegmentMaskLength, _CodeProperty)
            ValidationRules.AddRule(Of Segment)(AddressOf ValidSegmentMask, _CodeProperty, 10)

            ValidationRules.AddRule(Of Segment)(AddressOf AccountTypeRequired, _AccountTypeProperty, 10)
            ValidationRules.AddRule(Of Segment)(AddressOf CheckDuplicateCodes, _CodeProperty, 10)
            ValidationRules.AddRule(Of Segment)(AddressOf OnlyASingleProfitBroughtForwardAccountAllowed, _AccountTypeProperty, 10)

            ' Changing SegmentLevel re-runs the AccountType rules, since both of them only enforce
            ' anything when the level is Level1.
            ValidationRules.AddDependentProperty(_SegmentLevelProperty, _AccountTypeProperty)
        End Sub

        ''' <summary>
        ''' The maximum length comes from the length of the current level's EditMask. For example, a
        ''' mask 4 characters long makes a 5-character Code fail, with CSLA's standard max-length
        ''' message.
        ''' </summary>
        Private Shared Function ValidSegmentMaskLength(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim raMaxLength As New Csla.Validation.CommonRules.MaxLengthRuleArgs(e.PropertyName, target.SegmentOptions.GetItem(target.SegmentLevel).EditMask.Length)
            If Not Csla.Validation.CommonRules.StringMaxLength(target, raMaxLength) Then
                e.Description = raMaxLength.Description
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Code must match the regular expression configured for the current level in
        ''' SegmentOptions; any mismatch gives a generic mask message.
        ''' </summary>
        Private Shared Function ValidSegmentMask(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not Csla.Validation.CommonRules.RegExMatch(target, _
                                                        New Csla.Validation.CommonRules.RegExRuleArgs(e.PropertyName, DirectCast(target, Segment).SegmentOptions.GetItem(target.SegmentLevel).RegEx)) Then
                e.Description = String.Format("The {0} field does not meet the current mask", e.PropertyName)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only Level1 segments need an account type. A positive value is required. For saved
        ''' segments, a database function decides whether the type may change. Bank transitions are
        ''' then checked against OldAccountTypeDetails.
        ''' </summary>
        Private Shared Function AccountTypeRequired(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.SegmentLevel <> SegmentPriorityLevel.Level1 Then
                Return True
            End If
            If target.AccountType <= 0 Then
                e.Description = String.Format("The {0} field requires a value", e.PropertyName)
                Return False
            End If
            If Not target.IsNew Then
                Dim selectedTypeDetails As AccountTypeDetailInfo = AccountTypeDetailInfo.GetObject(target.AccountType)
                'Check account type change is allowed
                ' check bank details
                Dim allowAccountTypeChange As Boolean
                ' @AccountId is DBNull because this asks about the segment as a whole rather than
                ' a single account.
                Dim args = New System.Collections.Generic.Dictionary(Of String, Object)
                args.Add("@AccountId", DBNull.Value)
                args.Add("@SegmentId", target.Id)
                args.Add("@AccountTypeId", target.AccountType)
                allowAccountTypeChange = ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0}({1},{2},{3})", _
                                               "[gl].[AccountTypeChangeAllowed]", _
                                               "@AccountId", _
                                               "@SegmentId", _
                                               "@AccountTypeId"), args)
                ' Re-saving with an unchanged type passes the bank checks below, because each of
                ' them needs the old and new IsBank or IsBase flags to differ.
                If Not allowAccountTypeChange Then
                    e.Description = "The account type cannot be changed due to transactions or being used already in an account"
                    Return False
                Else
                    ' Additional bank account checks
                    ' - has changed account from bank to non-bank
                    If Not target.OldAccountTypeDetails.IsBank AndAlso selectedTypeDetails.IsBank Then
                        e.Description = "Cannot change account type to a bank once it has been saved with a standard account type"
                        Return False
                    End If
                    ' - has changed bank from a foreign bank to a local bank
                    If target.OldAccountTypeDetails.IsBank AndAlso selectedTypeDetails.IsBank AndAlso target.OldAccountTypeDetails.IsBase AndAlso Not selectedTypeDetails.IsBase Then
                        e.Description = "Cannot change account type to a foreign bank once it has been saved with a local bank account type"
                        Return False
                    End If
                    ' - has changed bank from a local bank to a foreign bank
                    If target.OldAccountTypeDetails.IsBank AndAlso selectedTypeDetails.IsBank AndAlso Not target.OldAccountTypeDetails.IsBase AndAlso selectedTypeDetails.IsBase Then
                        e.Description = "Cannot change account type to a local bank once it has been saved with a foreign bank account type"
                        Return False
                    End If
                End If
            End If
            Return True
        End Function

        Private Shared Function AccountTypeIsValid(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.SegmentLevel = SegmentPriorityLevel.Level1 AndAlso target.AccountType <= 0 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Counts other segments at the same level with the same code. Excluding the segment's own
        ''' Id means re-saving it does not clash, and the same code at a different level is allowed.
        ''' For example, a Level2 segment with Id 7 and code "100" fails if the segment with Id 9 at
        ''' Level2 also uses "100".
        ''' </summary>
        Private Shared Function CheckDuplicateCodes(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Property reads inside this block skip CSLA's authorization checks.
            Using target.BypassPropertyChecks
                Dim args = New System.Collections.Generic.Dictionary(Of String, Object)
                args.Add("@SegmentId", target.Id)
                args.Add("@SegmentLevelId", target.SegmentLevel)
                args.Add("@Code", target.Code)
                Dim select_stm = "SELECT COUNT(SegmentId) FROM [gl].[Segment] WHERE SegmentId <> @SegmentId AND SegmentCode=@Code AND SegmentLevelId = @SegmentLevelId"
                If ScalarCommand.Execute(Of Integer)(select_stm, args) > 0 Then
                    e.Description = "A segment with this code already exists"
                    Return False
                End If
            End Using
            Return True
        End Function

        'only 1 account type should be able to be set as a profit brought forward
        Private Shared Function OnlyASingleProfitBroughtForwardAccountAllowed(ByVal target As Segment, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Level1 only. For the profit-brought-forward type, it counts rows in
            ' [gl].[AccountExpanded] of that type whose Segment1 is not this segment's Id; a count
            ' of zero means the rule passes. The description is set up front but only shows when
            ' the result is False.
            If target.SegmentLevel <> SegmentPriorityLevel.Level1 Then
                Return True
            End If
            Dim returnValue As Boolean
            If target.AccountType = PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE Then
                e.Description = String.Format("Only a single account segment can be defined as a profit brought forward.")
                Dim args = New System.Collections.Generic.Dictionary(Of String, Object)
                args.Add("@SegmentId", target.Id)
                args.Add("@AccountTypeId", PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE)
                returnValue = (ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @AccountTypeId AND {3} <> @SegmentId", _
                                                                         "AccountId", "[gl].[AccountExpanded]", "AccountTypeId", "Segment1"), args) = 0)
            Else
                returnValue = True
            End If
            Return returnValue
        End Function

#End Region

#Region " Authorization Rules "


#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new segment for the given level through the data portal.
        ''' </summary>
        Public Overloads Shared Function NewObject(ByVal SegmentLevel As SegmentPriorityLevel) As Segment
            Return DataPortal.Create(Of Segment)(New SingleCriteria(Of Segment, SegmentPriorityLevel)(SegmentLevel))
        End Function

        ''' <summary>
        ''' Runs on the client. The Id from GetNextId is only provisional: DoInsertUpdate sends it
        ''' to the stored procedure and replaces it with the value returned.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of Segment, SegmentPriorityLevel))
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_SegmentLevelProperty, criteria.Value)
            LoadProperty(_OldAccountTypeDetailsProperty, Nothing)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one segment by Id and throws DoesNotExistException when no row matches.
        ''' OldAccountTypeDetails is set from the fetched type to serve as the baseline for the
        ''' change rules.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Segment, Integer))
            Using CentralConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = CentralConnection.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SegmentId", _
                                                    "[gl].[Segment]", "SegmentId")
                    cmd.Parameters.AddWithValue("@SegmentId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("SegmentId"))
                                LoadProperty(_SegmentLevelProperty, CType(.GetInteger("SegmentLevelId"), SegmentPriorityLevel))
                                LoadProperty(_CodeProperty, .GetString("SegmentCode"))
                                LoadProperty(_DescriptionProperty, .GetString("SegmentDescription"))
                                LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                ' The audit fields are kept in base-class fields.
                                ' _LastModifiedDateTime is later sent to mergeSegment as an in/out
                                ' value.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                                LoadProperty(_OldAccountTypeDetailsProperty, AccountTypeDetailInfo.GetObject(Me.AccountType))
                            End With
                        Else
                            Throw New Core.Exception.DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, because the merge procedure handles both. Each
        ''' call runs inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Segment, Integer))
            Using CentralConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd As SqlCommand = CentralConnection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[deleteSegment]"
                    cmd.Parameters.AddWithValue("@SegmentId", criteria.Value)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' When an existing segment is being made inactive,
        ''' InactiveDeleteRule.CanMakeRecordInactive is called before anything is written.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using CentralConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(Segment), Me.Id, True)
                End If
                Using cmd As SqlCommand = CentralConnection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[mergeSegment]"

                    ' Sends the current, possibly provisional, Id and reads back the Id the
                    ' procedure assigns.
                    Dim param As SqlParameter = cmd.Parameters.AddWithValue("@SegmentId", ReadProperty(_IdProperty))
                    param.Direction = ParameterDirection.InputOutput

                    ' Sends the last known modification time and receives the new one. The
                    ' returned value updates the modified time, and for new segments the creation
                    ' time as well.
                    Dim lmonParameter As SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                    lmonParameter.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@SegmentLevel", Convert.ToInt32(ReadProperty(_SegmentLevelProperty)))
                    cmd.Parameters.AddWithValue("@Code", ReadProperty(_CodeProperty))
                    cmd.Parameters.AddWithValue("@Description", ReadProperty(_DescriptionProperty))
                    cmd.Parameters.AddWithValue("@AccountTypeId", ReadProperty(_AccountTypeProperty))
                    cmd.Parameters.AddWithValue("@IsActive", ReadProperty(_ActiveProperty))
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)

                    cmd.ExecuteNonQuery()
                    ' Output parameters are only filled after ExecuteNonQuery, so this must follow
                    ' the call. OldAccountTypeDetails is refreshed so later edits are compared
                    ' against the type now stored.
                    LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
                    LoadProperty(_OldAccountTypeDetailsProperty, AccountTypeDetailInfo.GetObject(Me.AccountType))
                    ' IsNew is still True here during an insert, so the same flag decides whether
                    ' the creation time is set and whether the log records an Insert or an Update.
                    If Me.IsNew Then
                        _CreationDateTime = CType(lmonParameter.Value, Date)
                    End If
                    _LastModifiedDateTime = CType(lmonParameter.Value, Date)
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                End Using
            End Using
        End Sub

#End Region
        ''' <summary>
        ''' Explicit implementation: the lockable description is the segment Code.
        ''' </summary>
        Private ReadOnly Property ILockableObjectDescription As String Implements ILockableObject.Description
            Get
                Return Me.Code
            End Get
        End Property
        Private ReadOnly Property ILockableObjectId As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property


        ''' <summary>
        ''' Values 1 to 5 map one-to-one onto the integer SegmentLevelId column. They are cast in
        ''' both directions on fetch and on save.
        ''' </summary>
        Public Enum SegmentPriorityLevel
            Level1 = 1
            Level2 = 2
            Level3 = 3
            Level4 = 4
            Level5 = 5
        End Enum


    End Class

End Namespace
