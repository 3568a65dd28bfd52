' Represents one account segment row during an import. It is loaded from [gl].[Segment] by code
' and level, or created fresh when no row matches. GetSegment goes through the data portal, whose
' fetch either fills every property and snapshots the stored account type details, or falls back
' to the create path and runs the rules at once. The business rules check the code against the
' level's edit mask and pattern, and the account type against the level and change limits. They
' also query the database for duplicate codes and for a single profit brought forward segment,
' reading segment options from a list shared by all instances.
Imports Csla
Imports Csla.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    <Serializable()>
    Public Class AccountSegmentImport
        Inherits ImportBusinessBase(Of AccountSegmentImport)

#Region "Fields & Properties"

        ''' <summary>
        ''' Account type id that the profit brought forward rule compares against; the rule only
        ''' applies to level 1 segments.
        ''' </summary>
        Private Const PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE As Integer = 21
        ''' <summary>
        ''' Shared by every instance. It is filled on the first read of SegmentOptions or replaced
        ''' by LoadSegmentOptions, and nothing here clears it, so later option changes are seen only
        ''' after a reload.
        ''' </summary>
        Private Shared _segmentOptions As SegmentOptionInfoList
        Private ReadOnly Property SegmentOptions() As SegmentOptionInfoList
            Get
                ' Lazy load, so the option list is fetched once per process unless
                ' LoadSegmentOptions refreshes it.
                If _segmentOptions Is Nothing Then
                    _segmentOptions = CalvefenReadOnlyListBase(Of SegmentOptionInfoList, SegmentOptionInfo).GetList()
                End If
                Return _segmentOptions
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As AccountSegmentImport) c.Id)

        <RequiredForUpdate()>
        <RequiredForNew()>
        <ImportProperty("SegmentCode")>
        <StringLength(25)>
        Public ReadOnly Property SegmentCode() As String
            Get
                Return GetProperty(_SegmentCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SegmentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As AccountSegmentImport) c.SegmentCode)

        <RequiredForUpdate()>
        <RequiredForNew()>
        <ImportProperty("SegmentLevelId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSegmentLevelLookUpEdit")>
        Public ReadOnly Property SegmentLevel() As Segment.SegmentPriorityLevel
            Get
                Return GetProperty(_SegmentLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _SegmentLevelProperty As PropertyInfo(Of Segment.SegmentPriorityLevel) = RegisterProperty(Of Segment.SegmentPriorityLevel)(Function(c As AccountSegmentImport) c.SegmentLevel)

        <Validation.Required()>
        <RequiredForNew()>
        <StringLength(100)>
        <ImportProperty("SegmentDescription")>
        Public Property SegmentDescription() As String
            Get
                Return GetProperty(_SegmentDescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_SegmentDescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SegmentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As AccountSegmentImport) c.SegmentDescription)

        <ImportProperty("AccountTypeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemAccountTypeLookUpEdit")>
        Public Property AccountType() As Integer
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As AccountSegmentImport) c.AccountType)

        <ImportProperty("IsActive")>
        <RequiredForNew()>
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As AccountSegmentImport) c.Active)

        ''' <summary>
        ''' Account type details as stored when the segment was fetched, which AccountTypeRequired
        ''' compares the edited AccountType against. Within this class only the fetch path loads it,
        ''' so created rows leave it empty.
        ''' </summary>
        Public Property OldAccountTypeDetails() As AccountTypeDetailInfo
            Get
                Return GetProperty(_OldAccountTypeDetailsProperty)
            End Get
            Set(value As AccountTypeDetailInfo)
                SetProperty(_OldAccountTypeDetailsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _OldAccountTypeDetailsProperty As PropertyInfo(Of AccountTypeDetailInfo) = RegisterProperty(Of AccountTypeDetailInfo)(Function(c As AccountSegmentImport) c.OldAccountTypeDetails)

#End Region

#Region "Authorisation Rules"

        ''' <summary>
        ''' Forces a fresh read of the shared option list, replacing whatever the lazy getter cached
        ''' for all instances.
        ''' </summary>
        Friend Shared Sub LoadSegmentOptions()
            _segmentOptions = CalvefenReadOnlyListBase(Of SegmentOptionInfoList, SegmentOptionInfo).GetList()
        End Sub


        ''' <summary>
        ''' Locks columns by state. SegmentLevel is never writable, and AccountType is locked on
        ''' levels above 1. Other properties fall back to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' The code is writable only while blank. A fetched segment keeps its stored code, and
            ' a created one keeps the code from its criteria unless that was empty.
            If propertyName.Equals(_SegmentCodeProperty.Name) Then
                Return String.IsNullOrWhiteSpace(SegmentCode)
            ElseIf propertyName.Equals(_SegmentLevelProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_AccountTypeProperty.Name) AndAlso SegmentLevel > 1 Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Most of these rules hang on AccountType, so they run when the account type changes. The
        ''' mask length check at priority 5 is ordered before the pattern check at 10.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf AccountTypeRequired, _AccountTypeProperty, 5)
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf CheckDuplicateCodes, _AccountTypeProperty, 5)
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf OnlyASingleProfitBroughtForwardAccountAllowed, _AccountTypeProperty, 5)
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf ValidSegmentMaskLength, _SegmentCodeProperty, 5)
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf ValidSegmentMask, _SegmentCodeProperty, 10)
            ValidationRules.AddRule(Of AccountSegmentImport)(AddressOf OnlyASingleProfitBroughtForwardAccountAllowed, _AccountTypeProperty, 10)
        End Sub

        Private Shared Function ValidSegmentMaskLength(target As AccountSegmentImport, e As Csla.Validation.RuleArgs) As Boolean
            ' The maximum length is the length of the edit mask for this segment's level. For
            ' example, a 4 character mask makes "12345" fail and "123" pass. The inner rule's
            ' message is copied out because it was written to a separate RuleArgs.
            Dim lengthTest As Csla.Validation.RuleArgs = New MaxLengthRuleArgs(e.PropertyName, target.SegmentOptions.GetItem(target.SegmentLevel).EditMask.Length)
            If Not StringMaxLength(target, lengthTest) Then
                e.Description = lengthTest.Description
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function ValidSegmentMask(target As AccountSegmentImport, e As Csla.Validation.RuleArgs) As Boolean
            ' The pattern also comes from the segment option for the current level, so the same
            ' code can pass on one level and fail on another.
            If Not RegExMatch(target, New RegExRuleArgs(e.PropertyName, target.SegmentOptions.GetItem(target.SegmentLevel).RegEx)) Then
                e.Description = String.Format("The {0} field does not meet the current mask", e.PropertyName)
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Decides whether the account type is acceptable for this level and, for saved segments,
        ''' whether it may change. A level above 1 must carry no type. Level 1 must have a positive
        ''' type, and an existing level 1 segment faces database and bank checks when its type
        ''' differs from the stored one.
        ''' </summary>
        Private Shared Function AccountTypeRequired(target As AccountSegmentImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.SegmentLevel > 1 AndAlso target.AccountType > 0 Then
                ' This branch records the rejected value in InvalidValues instead of setting a
                ' description.
                target.InvalidValues.Add(e.PropertyName, target.AccountType.ToString())
                Return False
            ElseIf target.SegmentLevel <> Segment.SegmentPriorityLevel.Level1 Then
                Return True
            ElseIf target.AccountType <= 0 Then
                e.Description = String.Format("The {0} field requires a value", e.PropertyName)
                Return False
            Else
                ' New rows and rows whose type is unchanged skip the database and bank checks.
                ' That also keeps OldAccountTypeDetails, which only the fetch path sets, from
                ' being read on created rows.
                If Not target.IsNew AndAlso target.AccountType <> target.OldAccountTypeDetails.Id Then
                    Dim criteria = New Dictionary(Of String, Object) From {
                        {"@AccountId", DBNull.Value},
                        {"@SegmentId", target.Id},
                        {"@AccountTypeId", target.AccountType}
                    }
                    ' Passes a null account id so the scalar function works on the segment as a
                    ' whole. A true result fails the rule.
                    If ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0}({1},{2},{3})", "[gl].[AccountTypeChangeAllowed]", "@AccountId", "@SegmentId", "@AccountTypeId"), criteria) Then
                        e.Description = "The account type cannot be changed due to transactions or being used already in an account"
                        Return False
                    Else
                        Dim newInfo As AccountTypeDetailInfo = AccountTypeDetailInfo.GetObject(target.AccountType)
                        ' Checks bank transitions using the IsBank and IsBase flags. Standard to
                        ' bank fails. Bank with IsBase to bank without it fails, and the reverse
                        ' fails too. A bank type changed to a standard type, or a same-kind bank
                        ' change, passes.
                        If Not target.OldAccountTypeDetails.IsBank AndAlso newInfo.IsBank Then
                            e.Description = "Cannot change account type to a bank once it has been saved with a standard account type"
                            Return False
                        ElseIf target.OldAccountTypeDetails.IsBank AndAlso newInfo.IsBank AndAlso target.OldAccountTypeDetails.IsBase AndAlso Not newInfo.IsBase Then
                            e.Description = "Cannot change account type to a foreign bank once it has been saved with a local bank account type"
                            Return False
                        ElseIf target.OldAccountTypeDetails.IsBank AndAlso newInfo.IsBank AndAlso Not target.OldAccountTypeDetails.IsBase AndAlso newInfo.IsBase Then
                            e.Description = "Cannot change account type to a local bank once it has been saved with a foreign bank account type"
                            Return False
                        End If
                    End If
                End If

                Return True
            End If
        End Function

        Private Shared Function CheckDuplicateCodes(target As AccountSegmentImport, e As Csla.Validation.RuleArgs) As Boolean
            ' Reads the properties without authorisation checks while the criteria are built.
            Using target.BypassPropertyChecks
                Dim criteria = New Dictionary(Of String, Object) From {
                    {"@SegmentId", target.Id},
                    {"@SegmentLevelId", target.SegmentLevel},
                    {"@Code", target.SegmentCode}
                }

                ' Counts other segments at the same level with the same code. Excluding this
                ' SegmentId means an existing row being re-imported does not match itself. For
                ' example, code "100" already on level 1 under another id makes the count 1 and
                ' the rule fails.
                If ScalarCommand.Execute(Of Integer)("SELECT COUNT(SegmentId) FROM [gl].[Segment] WHERE SegmentId <> @SegmentId AND SegmentCode=@Code AND SegmentLevelId = @SegmentLevelId", criteria) > 0 Then
                    e.Description = "A segment with this code already exists"
                    Return False
                End If
            End Using
            Return True
        End Function

        Private Shared Function OnlyASingleProfitBroughtForwardAccountAllowed(target As AccountSegmentImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.SegmentLevel <> Segment.SegmentPriorityLevel.Level1 Then
                Return True
            ElseIf target.AccountType = PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE Then
                ' The message is set before the query so it is already in place if the count below
                ' is non-zero.
                e.Description = String.Format("Only a single account segment can be defined as a profit brought forward.")

                Dim criteria = New Dictionary(Of String, Object) From {
                    {"@SegmentId", target.Id},
                    {"@AccountTypeId", PROFIT_BROUGHT_FORWARD_ACCOUNT_TYPE}
                }
                ' Passes only when no account on another level 1 segment already has this type.
                Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT({0}) FROM {1} WHERE {2} = @AccountTypeId AND {3} <> @SegmentId", "AccountId", "[gl].[AccountExpanded]", "AccountTypeId", "Segment1"), criteria) = 0
            End If
            Return True
        End Function
#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Private so instances come only through the data portal factory below.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Always returns an object: the stored row if one matches the code and level, otherwise a
        ''' new object preset with them.
        ''' </summary>
        Public Shared Function GetSegment(SegmentCode As String, SegmentLevelId As Integer) As AccountSegmentImport
            Return DataPortal.Fetch(Of AccountSegmentImport)(New FilterCriteria(SegmentCode, SegmentLevelId))
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Serializable so it can cross the data portal with the fetch or create call.
        ''' </summary>
        <Serializable()>
        Protected Class FilterCriteria
            Public ReadOnly Property SegmentCode() As String
                Get
                    Return _SegmentCode
                End Get
            End Property
            Private _SegmentCode As String

            Public ReadOnly Property SegmentLevelId() As Integer
                Get
                    Return _SegmentLevelId
                End Get
            End Property
            Private _SegmentLevelId As Integer

            Public Sub New(SegmentCode As String, SegmentLevelId As Integer)
                _SegmentLevelId = SegmentLevelId
                _SegmentCode = SegmentCode
            End Sub
        End Class


        ''' <summary>
        ''' Runs on the client without a database round trip, apart from whatever GetNextId does.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create(criteria As FilterCriteria)
            ' The new row gets its id here. The import script later declares @Id from this value.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SegmentLevelProperty, CType(criteria.SegmentLevelId, Segment.SegmentPriorityLevel))
            LoadProperty(_SegmentCodeProperty, criteria.SegmentCode)

            ' The base create runs first and MarkNew after it, so the object ends up new with the
            ' three loaded values kept.
            MyBase.DataPortal_Create()
            MarkNew()
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As FilterCriteria)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Only the first matching row is read. If none match, the create path below is
                    ' taken.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SegmentCode AND {2} = @SegmentLevelId", "[gl].[Segment]", "SegmentCode", "SegmentLevelId")
                    cmd.Parameters.AddWithValue("@SegmentCode", criteria.SegmentCode)
                    cmd.Parameters.AddWithValue("@SegmentLevelId", criteria.SegmentLevelId)
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read() Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("SegmentId"))
                                LoadProperty(_SegmentCodeProperty, .GetString("SegmentCode"))
                                LoadProperty(_SegmentLevelProperty, .GetEnum(Of Segment.SegmentPriorityLevel)("SegmentLevelId"))
                                LoadProperty(_SegmentDescriptionProperty, .GetString("SegmentDescription"))
                                LoadProperty(_AccountTypeProperty, .GetInteger("AccountTypeId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                ' Audit fields are written straight into the base class fields,
                                ' not registered properties.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Snapshots the stored type's details from the value just loaded,
                                ' for later change checks.
                                LoadProperty(_OldAccountTypeDetailsProperty, AccountTypeDetailInfo.GetObject(Me.AccountType))
                            End With
                        Else
                            ' No stored row, so the row becomes a new segment with the requested
                            ' code and level. Rules are checked at once so the preview shows
                            ' errors immediately.
                            DataPortal_Create(criteria)
                            CheckRules()
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
