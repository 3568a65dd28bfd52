' Represents one line of a service journal: a debit or credit against a service request, with
' offset lines that set its amount and that it posts to the general ledger. The line lives in a
' ServiceJournalLineList under a root journal, and reads its processed state, line number and
' transaction number through that parent chain. Changes to offset lines flow through
' OnChildChanged into UpdateParentProperties, which rewrites Debit and Credit from the offset
' total, and then back into the validation rules. Saving runs a merge stored procedure, takes the
' database id for new lines, and only then saves the offset children.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Service.Management

Namespace Service.Transaction
    <Serializable>
    Partial Public NotInheritable Class ServiceJournalLine
        Inherits CalvefenGeneralBusinessBase(Of ServiceJournalLine)
        Implements IServiceJournalTransactionLine
        Implements IProcessable
        Implements ITransactionLineOffsets
        Implements ICloneAsNew

#Region " Properties "

        ''' <summary>
        ''' Identity of the line; set from GetNextId on create and copy, and replaced by the
        ''' database value after the first insert.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets a value indicating the unique identifier for the transaction line.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo As Integer
            Get
                ' The position in the owning list gives the line number; a line held by any other
                ' parent, or none, reports 0.
                If TypeOf Parent Is ServiceJournalLineList Then
                    Return DirectCast(Parent, ServiceJournalLineList).IndexOf(Me) + 1
                End If
                Return 0
            End Get

        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Get/set for the date of the service journal line.
        ''' </summary>
        ''' <value>date</value>
        ''' <returns>date</returns>
        Public Property TransactionDate As Date Implements ITransactionLineOffsets.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Get/set for the description of the service journal line
        ''' </summary>
        ''' <value>string</value>
        ''' <returns>string</returns>
        <Required, StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        ''' <summary>
        ''' Get/set for the debit amount of the service journal line
        ''' </summary>
        ''' <value>decimal</value>
        ''' <returns>decimal</returns>
        <PositiveRange>
        Public Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
            Set(value As Decimal)
                ' Rounds to the base currency's decimal places, halves away from zero: with 2
                ' decimals, 10.125 becomes 10.13 and -10.125 becomes -10.13.
                SetProperty(_DebitProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        ''' <summary>
        ''' Get/set for the credit amount of the service journal line
        ''' </summary>
        ''' <value>decimal</value>
        ''' <returns>decimal</returns>
        <PositiveRange>
        Public Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
            Set(value As Decimal)
                ' Same rounding as Debit, so both sides always carry the currency's precision
                ' before rules compare them with offset sums.
                SetProperty(_CreditProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceRequest)
        ''' <summary>
        ''' Get/set for the Id of the Service Request in the service journal line
        ''' </summary>
        ''' <value>integer</value>
        ''' <returns>integer</returns>
        <Required>
        Public Property ServiceRequest As Integer
            Get
                Return GetProperty(_ServiceRequestProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ServiceRequestProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        ''' <summary>
        ''' Get/set for the reference of the service journal line
        ''' </summary>
        ''' <value>string</value>
        ''' <returns>string</returns>
        <StringLength(25), Required>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Gets or sets the identity of the analysis code in the service journal line
        ''' </summary>
        ''' <returns>Integer</returns>
        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' Gets or sets the identity of the sales representative in the service journal line
        ''' </summary>
        ''' <returns>Integer</returns>
        Public Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OffsetLinesProperty As PropertyInfo(Of ServiceOffsetLineList) = RegisterProperty(Of ServiceOffsetLineList)(Function(c) c.OffsetLines)
        ''' <summary>
        ''' Gets the list of offset lines tied to this service journal line
        ''' </summary>
        ''' <value>Calvefen.Vision.Platform.Service.Transaction.ServiceOffsetLineList</value>
        ''' <returns>Calvefen.Vision.Platform.Service.Transaction.ServiceOffsetLineList</returns>
        Public ReadOnly Property OffsetLines As ServiceOffsetLineList
            Get
                ' When offsets were never loaded, a new empty list is returned but not stored in
                ' the field, so OffsetsLoaded stays False and OffsetAmount evaluates to 0.
                If Not OffsetsLoaded Then
                    Return ServiceOffsetLineList.NewList
                End If
                Return ReadProperty(_OffsetLinesProperty)
            End Get
        End Property

        Private ReadOnly Property Offsets() As IEnumerable(Of ITransactionOffset) Implements ITransactionLineOffsets.Offsets
            Get
                ' Exposes the same offset lines through the shared offset interface; when offsets
                ' are not loaded, this is the fresh empty list from OffsetLines.
                Return OffsetLines.Cast(Of ITransactionOffset)()
            End Get
        End Property

        ''' <summary>
        ''' Calculates the outstanding amount of this transaction in relation to the ServiceJournalLine Amount
        ''' while taking the transaction method into consideration.
        ''' </summary>
        ''' <returns>Decimal</returns>
        Friend ReadOnly Property Outstanding As Decimal

            Get
                ' Signs the outstanding amount by transaction method: unchanged for a deposit and
                ' negated for a payment, so ValidateOutstanding can test both sides against
                ' positive amounts.
                If TransactionMethod = TransactionMethod.Deposit Then
                    Return OutstandingAmount
                End If
                Return -OutstandingAmount
            End Get

        End Property

        Private Shared ReadOnly _ServiceRequestDetailsProperty As PropertyInfo(Of ServiceRequestDetailInfo) = RegisterProperty(Of ServiceRequestDetailInfo)(Function(c) c.ServiceRequestDetails)
        ''' <summary>
        ''' Gets the details of the Service Request in the service journal line
        ''' </summary>
        ''' <value>Calvefen.Vision.Platform.Service.Transaction.ServiceRequestDetailInfo</value>
        ''' <returns>Calvefen.Vision.Platform.Service.Transaction.ServiceRequestDetailInfo</returns>
        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo
            Get
                ' Cached lookup: the details are fetched when none are held yet, or when the held
                ' details belong to a different service request than the current ServiceRequest
                ' id, for example after the user picks another request.
                If Not FieldManager.FieldExists(_ServiceRequestDetailsProperty) OrElse ReadProperty(Of ServiceRequestDetailInfo)(_ServiceRequestDetailsProperty).Id <> ServiceRequest Then
                    LoadProperty(_ServiceRequestDetailsProperty, ServiceRequestDetailInfo.GetObject(ServiceRequest))
                End If
                Return GetProperty(_ServiceRequestDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the three letter code of the base currency of the system.
        ''' </summary>
        ''' <returns>String</returns>
        Public ReadOnly Property CurrencyCode As String
            Get
                Return CurrencyDetails.Code
            End Get
        End Property

        ''' <summary>
        ''' Gets the description of the base currency of the system.
        ''' </summary>
        ''' <returns>String</returns>
        Public ReadOnly Property CurrencyDescription As String
            Get
                Return CurrencyDetails.Description
            End Get
        End Property

        Private ReadOnly Property RootParent As IServiceJournalTransaction
            Get
                ' A detached line has no root journal; callers such as
                ' PreventValidationRulesWhenProcessed rely on this Nothing to let rules run.
                If Parent Is Nothing Then
                    Return Nothing
                End If
                ' The parent must be a list implementing IServiceJournalTransactionLineList; the
                ' list supplies the journal that owns it.
                Return DirectCast(Parent, IServiceJournalTransactionLineList).RootParent

            End Get
        End Property

        Friend Sub RunLineValidationRefreshRules()
            ' Reruns the rules registered for the OnFetch state; UpdateOffsets returns early in
            ' that state, so offsets are not reloaded here.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

#End Region

#Region " Methods "
        ''' <summary>
        ''' Handles edits made to an offset line: the line's own amounts are rebuilt first, then the
        ''' base class raises its child-changed notification, then the affected properties are
        ''' rechecked.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' Only offset lines drive the amounts, and only a named property change triggers the
            ' rebuild; list-level changes without property arguments skip it.
            If TypeOf e.ChildObject Is ServiceOffsetLine Then
                If Not e.PropertyChangedArgs Is Nothing Then
                    If Not String.IsNullOrEmpty(e.PropertyChangedArgs.PropertyName) Then
                        UpdateParentProperties(e.PropertyChangedArgs.PropertyName)
                    End If
                End If
            End If
            MyBase.OnChildChanged(e)
            ' Marking Debit, Credit and OffsetLines as changed reruns SingleValueOnly,
            ' ValidateOutstanding and HasOffsets against the amounts just rebuilt from the
            ' offsets.
            If TypeOf e.ChildObject Is ServiceOffsetLine AndAlso Not e.PropertyChangedArgs Is Nothing Then
                PropertyHasChanged(_DebitProperty.Name)
                PropertyHasChanged(_CreditProperty.Name)
                PropertyHasChanged(_OffsetLinesProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Recomputes Debit and Credit from the offset total. The propertyName argument does not
        ''' affect the result.
        ''' </summary>
        Private Sub UpdateParentProperties(propertyName As String)
            ' BypassPropertyChecks is needed because CanWriteProperty refuses writes to Debit and
            ' Credit under the ByOffset method; without it these assignments would be rejected.
            Using BypassPropertyChecks
                ' OffsetMethod always returns ByOffset here, so this branch always runs.
                If OffsetMethod = OffsetMethod.ByOffset Then
                    ' The sign of the offset total chooses the side: offsets of 30 and -10 sum to
                    ' 20, a deposit, giving Credit 20 and Debit 0; a total of -50 is a payment,
                    ' giving Debit 50 and Credit 0. A total of 0 counts as a deposit and clears
                    ' both.
                    If TransactionMethod = TransactionMethod.Deposit Then
                        Credit = Math.Abs(OffsetAmount)
                        Debit = 0
                        Return
                    End If
                    Credit = 0
                    Debit = Math.Abs(OffsetAmount)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Builds the ledger entries for the line. It must be called while the line sits in its
        ''' list, because the journal's transaction number is read through Parent.
        ''' </summary>
        Friend Sub AddGeneralLedgerPostings(AutoPostings As Calvefen.Vision.Platform.Core.Transaction.AutoPostingList _
                                            , Postings As List(Of IPostGLTransactionLine))
            Dim ParentJournal As Calvefen.Vision.Platform.Service.Transaction.IServiceJournalTransaction = DirectCast(Parent, IServiceJournalTransactionLineList).RootParent
            ' Posts Debit and Credit as they stand to the service group's work-in-progress control
            ' account.
            Postings.Add(GLPosting.NewObject(ServiceRequestDetails.ServiceItem.ServiceGroup.WorkInProgressControl.Id _
                                             , Debit _
                                             , Credit _
                                             , Description _
                                             , Reference _
                                             , ParentJournal.TransactionNumber _
                                             , TransactionDate _
                                             , TransactionType _
                                             , 0 _
                                             ))
            ' Posts the mirror entry to the closing work-in-progress control with debit and credit
            ' swapped, so the two postings balance.
            Postings.Add(GLPosting.NewObject(ServiceRequestDetails.ServiceItem.ServiceGroup.ClosingWorkInProgressControl.Id _
                                             , Credit _
                                             , Debit _
                                             , Description _
                                             , Reference _
                                             , ParentJournal.TransactionNumber _
                                             , TransactionDate _
                                             , TransactionType _
                                             , 0 _
                                             ))
            ' Every offset line with a valid accrual control adds a balanced pair of automatic
            ' postings; offset lines without one add nothing.
            For Each line In OffsetLines
                If line.AccrualControl.IsValid Then
                    ' A negative quantity reverses the sign of the accrual: quantity -2 with
                    ' AccrualAmount 40 gives -40 on both sides.
                    Dim Multiplier As Integer = If(line.Quantity >= 0, 1, -1)
                    ' Credits the accrual control with the signed accrual amount.
                    AutoPostings.Add(GLPosting.NewObject(line.AccrualControl.Id _
                                                         , 0 _
                                                         , Multiplier * line.AccrualAmount _
                                                         , "AUTOPOSTING" _
                                                         , Reference _
                                                         , ParentJournal.TransactionNumber _
                                                         , TransactionDate _
                                                         , TransactionType _
                                                         , 0 _
                                                         ))
                    ' Debits the closing inventory control with the same signed amount, balancing
                    ' the accrual credit.
                    AutoPostings.Add(GLPosting.NewObject(line.ClosingInventoryControl.Id _
                                                         , Multiplier * line.AccrualAmount _
                                                         , 0 _
                                                         , "AUTOPOSTING" _
                                                         , Reference _
                                                         , ParentJournal.TransactionNumber _
                                                         , TransactionDate _
                                                         , TransactionType _
                                                         , 0 _
                                                         ))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Checks run in order and the first refusal wins. A processed journal locks every property
        ''' before any other check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsProcessed Then
                Return False
            End If

            ' Once any offset is marked for processing, the service request and date are locked,
            ' because the offsets were loaded for that request.
            If propertyName.Equals(_ServiceRequestProperty.Name) AndAlso OffsetLines.OffsetsMarkedForProcess() Then
                Return False
            End If

            If propertyName.Equals(_TransactionDateProperty.Name) AndAlso OffsetLines.OffsetsMarkedForProcess() Then
                Return False
            End If

            ' Under the ByOffset method Debit and Credit are never user-editable; they are derived
            ' from the offsets in UpdateParentProperties.
            If propertyName.Equals(_CreditProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
                Return False
            End If

            If propertyName.Equals(_DebitProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Rules with a lower priority number run first, and the order here matters.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Registers the stop rule at priority -5 on every registered property, so it runs
            ' before all other rules and can halt them once the journal is processed.
            For Each prop As Csla.Core.IPropertyInfo In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf PreventValidationRulesWhenProcessed, prop, -5)
            Next

            ' Priority 0 lets SingleValueOnly clear the opposite amount before ValidateOutstanding
            ' at priority 1 compares amounts.
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf SingleValueOnly, _DebitProperty, 0)
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf SingleValueOnly, _CreditProperty, 0)

            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf ValidateOutstanding, _DebitProperty, 1)
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf ValidateOutstanding, _CreditProperty, 1)

            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)

            ' ValidateServiceRequest at priority 0 loads the request details before UpdateOffsets
            ' at priority 1 reloads offsets for the new request.
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf ValidateServiceRequest, _ServiceRequestProperty, 0)

            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf UpdateOffsets, _ServiceRequestProperty, 1)

            ' Rechecked whenever OffsetLines is marked changed, including from OnChildChanged.
            ValidationRules.AddRule(Of ServiceJournalLine)(AddressOf HasOffsets, _OffsetLinesProperty, 1)

        End Sub

        ''' <summary>
        ''' Always returns True; it only stops later rules for the property, and never fails
        ''' validation itself.
        ''' </summary>
        Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As ServiceJournalLine, _
                                                                    ByVal e As RuleArgs) As Boolean
            ' Rules stop only for a processed root journal that does not allow writes after
            ' processing. With no root parent the nullable test is not True, so rules still run.
            If target.RootParent?.IsProcessed AndAlso target.RootParent?.AllowWriteAfterProcess = False Then
                e.StopProcessing = True
            End If
            Return True
        End Function

        Private Shared Function HasOffsets(ByVal target As ServiceJournalLine, _
                                           ByVal e As RuleArgs) As Boolean
            ' At least one offset must be flagged for processing; an empty list or a list with no
            ' flagged offsets fails.
            If Not target.OffsetLines.Any(Function(obj) obj.Process) Then
                e.Description = "There are no offsets for this journal line"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Keeps only one side of the line non-zero. With Debit 10, entering Credit 5 sets Debit to
        ''' 0. Entering 0 on one side leaves the other side as it is.
        ''' </summary>
        Private Shared Function SingleValueOnly(ByVal target As ServiceJournalLine, _
                                                ByVal e As RuleArgs) As Boolean
            ' Bypass lets the rule clear the opposite amount even when CanWriteProperty would
            ' refuse the write.
            Using target.BypassPropertyChecks
                If e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 Then
                    target.Debit = 0
                ElseIf e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 Then
                    target.Credit = 0
                End If
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Ensures that the outstanding amount does not exceed the service journal line's Amount
        ''' </summary>
        ''' <param name="target">The service journal line to validate</param>
        ''' <param name="e">RuleArgs parameter return whether the rule passed</param>
        ''' <returns>Boolean indication of whether the rule passed</returns>
        Private Shared Function ValidateOutstanding(ByVal target As ServiceJournalLine, _
                                                    ByVal e As RuleArgs) As Boolean
            ' Debit side: the signed outstanding value must lie between 0 and the debit. A payment
            ' with Debit 50 and offsets summing to -50 gives OutstandingAmount 0 and passes; with
            ' offsets of -30 it gives OutstandingAmount 20, Outstanding -20, and fails.
            If e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 Then
                If target.Outstanding > target.Debit OrElse
                    target.Outstanding < 0 Then
                    e.Description = "This outstanding amount cannot be greater than the amount of the Service Request journal line"
                    Return False
                End If
            End If
            ' Credit side uses the negated value: a deposit with Credit 20 and offsets of 15 gives
            ' Outstanding 5, so -5 is below 0 and the rule fails.
            If e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 Then
                If -target.Outstanding > target.Credit OrElse
                    -target.Outstanding < 0 Then
                    e.Description = "This outstanding amount cannot be greater than the amount of the Service Request journal line"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reloads the details for the current id on every run. This also refreshes the cache that
        ''' ServiceRequestDetails reads, so the checks below see the new request.
        ''' </summary>
        Private Shared Function ValidateServiceRequest(ByVal target As ServiceJournalLine, _
                                                       ByVal e As RuleArgs) As Boolean
            target.LoadProperty(_ServiceRequestDetailsProperty, ServiceRequestDetailInfo.GetObject(target.ServiceRequest))
            ' A request that does not resolve to valid details fails first; an inactive one fails
            ' second.
            If Not target.ServiceRequestDetails.IsValid Then
                e.Description = "This Service Request does not exist"
                Return False
            ElseIf Not target.ServiceRequestDetails.Active Then
                e.Description = "This Service Request is inactive"
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Attempts to reload the offsets of a service journal line when the service request
        ''' of the line has changed.
        ''' </summary>
        ''' <param name="target">Service Journal Line that has changed</param>
        ''' <param name="e">Rule Args parameter determines where the rule passes or fails</param>
        ''' <returns>A Boolean signifying whether the rule has passed or not</returns>
        ''' <remarks>This will only update if the offsets have already been loaded.</remarks>
        Private Shared Function UpdateOffsets(ByVal target As ServiceJournalLine, _
                                              ByVal e As RuleArgs) As Boolean
            ' No reload happens on fetch refreshes, on processed journals, or when offsets were
            ' never loaded. An unloaded list is fetched later through the fetch path.
            If target.RuleState = ValidationRuleState.OnFetch _
            OrElse target.IsProcessed _
            OrElse Not target.OffsetsLoaded Then
                Return True
            End If
            ' Replaces the whole offset list with the offsets for the new request, dropping any
            ' edits made to the old list.
            target.LoadProperty(_OffsetLinesProperty, ServiceOffsetLineList.GetList(target.Id, target.ServiceRequest))
            Return True
        End Function

#End Region

#Region " Common "

        ''' <summary>
        ''' Instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
            ' Prevent parents from trying to edit the child directly

            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Builds the line from the current reader row through the data portal, which calls
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceJournalLine
            Return DataPortal.FetchChild(Of ServiceJournalLine)(edr)
        End Function

        Friend Shared Function NewObject() As ServiceJournalLine
            Return DataPortal.CreateChild(Of ServiceJournalLine)()
        End Function

        Friend Shared Function NewObject(ByVal source As ServiceJournalLine) As ServiceJournalLine
            Return DataPortal.CreateChild(Of ServiceJournalLine)(source)
        End Function

        ''' <summary>
        ''' New lines get an id from GetNextId and the user's system date before the base class
        ''' finishes creation.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Delegates to the parameterless Child_Create, so the line gets a new id and the system
        ''' date.
        ''' </summary>
        Private Sub Child_Create(ByVal source As ServiceJournalLine)
            Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            OnFetch(edr)
        End Sub

        Private Sub Child_Insert(ByVal parent As ServiceJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As ServiceJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As ServiceJournal)
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Loads the columns from the reader. Debit and Credit are not read from the row; they are
        ''' rebuilt from the offsets afterwards.
        ''' </summary>
        Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ServiceJournalLineId"))
                LoadProperty(_ServiceRequestProperty, .GetInteger("ServiceRequestId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                ' Offsets are fetched only when the row reports that some exist. Otherwise the
                ' field stays unset and OffsetsLoaded is False.
                If .GetBoolean("OffsetsExist") Then
                    LoadProperty(_OffsetLinesProperty, ServiceOffsetLineList.GetList(Id, ServiceRequest))
                End If
                ' Derives Debit and Credit from the loaded offsets. With no offsets the total is
                ' 0, so both stay 0.
                UpdateParentProperties(_OffsetLinesProperty.Name)
            End With

        End Sub

        Private Sub OnDeleteSelf(ByVal parent As ServiceJournal)
            ' Deletes the line by id through a stored procedure on the platform connection; the
            ' parent argument is not used.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceJournalLine]"
                    With cmd.Parameters
                        .AddWithValue("@ServiceJournalLineId", Id)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts or updates through one merge procedure. The same path serves both Child_Insert
        ''' and Child_Update.
        ''' </summary>
        Private Sub OnInsertUpdate(ByVal parent As ServiceJournal)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceJournalLine]"
                    With cmd.Parameters
                        ' InputOutput lets the procedure return the database id for a new line in
                        ' the same parameter.
                        Dim IdParameter = .AddWithValue("@ServiceJournalLineId", Id)
                        IdParameter.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@ServiceJournalId", parent.Id)
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@TransactionDate", TransactionDate)
                        .AddWithValue("@Reference", Reference)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@Debit", Debit)
                        .AddWithValue("@Credit", Credit)
                        .AddWithValue("@ServiceRequestId", ServiceRequest)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        cmd.ExecuteNonQuery()
                        ' New lines take the returned database id, replacing the one from
                        ' GetNextId.
                        If IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(IdParameter.Value))
                        End If
                        ' Children are saved after the id is set, so the offset lines are written
                        ' against the line's database id.
                        FieldManager.UpdateChildren(parent, Me)
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " Interface methods "

        ''' <summary>
        ''' Uses the framework's deep Clone, then gives the copy a new id and marks it new, so
        ''' saving it inserts a new row instead of updating the source.
        ''' </summary>
        Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim copiedLine As ServiceJournalLine = Clone()
            copiedLine.LoadProperty(_IdProperty, GetNextId)
            copiedLine.MarkNew()
            ' Reruns the fetch-state rules on the copy; UpdateOffsets returns early then, so the
            ' cloned offsets are kept.
            copiedLine.RunLineValidationRefreshRules()
            Return copiedLine
        End Function

        Private Sub DoProcess() Implements ITransactionLine.DoProcess
            'Method is not used

        End Sub

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' Marks the object dirty through the framework so the line is included in the next
            ' save.
            MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Reads processability from the root journal through the parent list.
        ''' </summary>
        ReadOnly Property IsProcessable() As Boolean Implements IProcessable.IsProcessable
            Get
                Return DirectCast(CType(Parent, IServiceJournalTransactionLineList).RootParent, IProcessable).IsProcessable
            End Get
        End Property

        ReadOnly Property IsProcessed() As Boolean Implements IProcessable.IsProcessed
            Get
                ' A detached line reports not processed, so CanWriteProperty then leaves writes to
                ' the other checks.
                If Parent Is Nothing Then
                    Return False
                End If
                Return DirectCast(CType(Parent, IServiceJournalTransactionLineList).RootParent, IProcessable).IsProcessed

            End Get
        End Property

        ReadOnly Property PartyType() As String Implements ITransactionLineOffsets.PartyType
            Get
                Return "Service Request"
            End Get
        End Property

        ReadOnly Property AccountCode() As String Implements ITransactionLineOffsets.AccountCode
            Get
                ' Both account fields come from the cached service request details, which may
                ' trigger a fetch.
                Return ServiceRequestDetails.ServiceRequestNumber
            End Get
        End Property

        ReadOnly Property AccountName() As String Implements ITransactionLineOffsets.AccountName
            Get
                Return ServiceRequestDetails.Description
            End Get
        End Property

        ''' <summary>
        ''' Runs only under the ByTransaction method. Each offset with an unpaid balance takes the
        ''' smaller of its unpaid amount and the current outstanding amount, and the loop stops as
        ''' soon as the outstanding amount reaches 0.
        ''' </summary>
        Private Sub AutomaticallyOffset() Implements ITransactionLineOffsets.AutomaticallyOffset
            If Not OffsetMethod = OffsetMethod.ByTransaction Then
                Return
            End If
            For Each offset In Offsets
                If OutstandingAmount <> 0 Then
                    If offset.UnPaid > 0 Then
                        ' Outstanding 100 against unpaid 60 adds 60 to the offset; outstanding 40
                        ' against unpaid 60 adds 40.
                        If OutstandingAmount >= offset.UnPaid Then
                            offset.Amount += offset.UnPaid
                        Else
                            offset.Amount += OutstandingAmount
                        End If
                    End If
                Else
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unflags every offset; does nothing when offsets were never loaded.
        ''' </summary>
        Private Sub ClearAllOffsets() Implements ITransactionLineOffsets.ClearAllOffsets
            If Not OffsetsLoaded Then
                Return
            End If
            ' Only flagged offsets are changed, so unflagged ones raise no change notification.
            For Each offset In Offsets
                If offset.Process Then
                    offset.Process = False
                End If
            Next
        End Sub

        Private ReadOnly Property IsDiscountingAllowed As Boolean Implements ITransactionLineOffsets.IsDiscountingAllowed
            Get
                Return False
            End Get
        End Property

        ReadOnly Property OffsetAmount As Decimal Implements ITransactionLineOffsets.OffsetAmount
            Get
                ' Sums the Amount of every offset line, flagged or not; an empty or unloaded list
                ' gives 0.
                Return OffsetLines.Sum(Function(obj) obj.Amount)
            End Get
        End Property

        ReadOnly Property OffsetDiscount As Decimal Implements ITransactionLineOffsets.OffsetDiscount
            Get
                Return 0D
            End Get
        End Property

        ReadOnly Property OffsetMethod As OffsetMethod Implements ITransactionLineOffsets.OffsetMethod
            Get
                Return OffsetMethod.ByOffset
            End Get
        End Property

        Private ReadOnly Property OffsetsLoaded As Boolean
            Get
                ' Loaded means the field was set to an actual list; CloneAsNew sets it to Nothing,
                ' which counts as not loaded.
                Return FieldManager.FieldExists(_OffsetLinesProperty) AndAlso ReadProperty(_OffsetLinesProperty) IsNot Nothing
            End Get
        End Property

        ReadOnly Property OffsetTotal As Decimal Implements ITransactionLineOffsets.OffsetTotal
            Get
                Return OffsetAmount + OffsetDiscount
            End Get
        End Property

        ReadOnly Property OutstandingAmount As Decimal Implements ITransactionLineOffsets.OutstandingAmount
            Get
                ' Deposit: 20 credited with offsets summing to 20 leaves 0 outstanding; payment:
                ' 50 debited with offsets summing to -50 also leaves 0, since the negative offsets
                ' are added.
                If TransactionMethod = TransactionMethod.Deposit Then
                    Return TransactionAmount - OffsetAmount
                End If
                Return TransactionAmount + OffsetAmount
            End Get
        End Property

        ReadOnly Property OutstandingDiscount As Decimal Implements ITransactionLineOffsets.OutstandingDiscount
            Get
                ' OffsetMethod always returns ByOffset, so this value and OutstandingTotal below
                ' are always 0.
                If OffsetMethod = OffsetMethod.ByTransaction Then
                    Return TransactionDiscount - OffsetDiscount
                End If
                Return 0
            End Get
        End Property

        ReadOnly Property OutstandingTotal As Decimal Implements ITransactionLineOffsets.OutstandingTotal
            Get
                If OffsetMethod = OffsetMethod.ByTransaction Then
                    Return OutstandingAmount + OutstandingDiscount
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Clears all flags first, then flags every offset, so afterwards every loaded offset is
        ''' set to process.
        ''' </summary>
        Private Sub ProcessAllOffsets() Implements ITransactionLineOffsets.ProcessAllOffsets
            If Not OffsetsLoaded Then
                Return
            End If
            ClearAllOffsets()
            For Each offset In Offsets
                If Not offset.Process Then
                    offset.Process = True
                End If
            Next
        End Sub

        ReadOnly Property TransactionReference As String Implements ITransactionLineOffsets.TransactionReference
            Get
                Return Reference
            End Get
        End Property

        ''' <summary>
        ''' Refetches offsets for the current request only when a list is already loaded.
        ''' </summary>
        Private Sub ReloadOffsets() Implements ITransactionLineOffsets.ReloadOffsets
            If Not OffsetsLoaded Then
                Return
            End If
            LoadProperty(_OffsetLinesProperty, ServiceOffsetLineList.GetList(Id, ServiceRequest))
        End Sub

        ReadOnly Property TransactionAmount As Decimal Implements ITransactionLineOffsets.TransactionAmount
            Get
                ' Picks the side that matches the offset sign: Credit for a deposit, Debit for a
                ' payment.
                If TransactionMethod = TransactionMethod.Deposit Then
                    Return Credit
                End If
                Return Debit
            End Get
        End Property

        ReadOnly Property TransactionDiscount As Decimal Implements ITransactionLineOffsets.TransactionDiscount
            Get
                Return 0D
            End Get
        End Property

        ReadOnly Property TransactionMethod As TransactionMethod Implements ITransactionLineOffsets.TransactionMethod
            Get
                ' A total of exactly 0, including an empty list, counts as a deposit.
                If OffsetAmount >= 0 Then
                    Return TransactionMethod.Deposit
                End If
                Return TransactionMethod.Payment
            End Get
        End Property

        ReadOnly Property TransactionMethodDescription As String Implements ITransactionLineOffsets.TransactionMethodDescription
            Get
                ' A deposit is shown as a credit line and a payment as a debit line, matching the
                ' sides set in UpdateParentProperties.
                If TransactionMethod = TransactionMethod.Deposit Then
                    Return "Credit"
                End If
                Return "Debit"
            End Get
        End Property

        ReadOnly Property TransactionTotal As Decimal Implements ITransactionLineOffsets.TransactionTotal
            Get
                Return TransactionAmount + TransactionDiscount
            End Get
        End Property

        ReadOnly Property TransactionType As TransactionType Implements ITransactionLineOffsets.TransactionType
            Get
                Return TransactionType.ServiceJournal
            End Get
        End Property

        ReadOnly Property TransactionTypeDescription As String Implements ITransactionLineOffsets.TransactionTypeDescription
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo Implements ITransactionLineOffsets.CurrencyDetails
            Get
                ' Lines are always in the base currency, which is also the source of decimal
                ' places for Debit and Credit rounding.
                Return BaseCurrencyDetails
            End Get
        End Property

        ReadOnly Property BaseCurrencyDetails As Common.CurrencyDetailInfo Implements ITransactionLineOffsets.BaseCurrencyDetails
            Get
                ' Read from the user default manager on each access, not cached on the line.
                Return Common.UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        ReadOnly Property OffsetsValid As Boolean Implements ITransactionLineOffsets.OffsetsValid
            Get
                ' Reflects the list's own validity; when offsets are not loaded, this checks the
                ' fresh empty list.
                Return OffsetLines.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Resets the line in place to act as a new line: it is marked new, gets a new id and
        ''' today's system date, its amounts are zeroed and its offsets are dropped, so OffsetLines
        ''' returns an empty list until offsets are loaded.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_DebitProperty, 0D)
            LoadProperty(_CreditProperty, 0D)
            LoadProperty(_OffsetLinesProperty, Nothing)
            'Changes ID Property so that it gets inserted rather than updated
        End Sub

#End Region


    End Class
End Namespace
