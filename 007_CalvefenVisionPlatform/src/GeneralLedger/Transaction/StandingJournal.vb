' Keeps a recurring general-ledger journal with balanced debit and credit lines, its repeat
' schedule and its expiry rules, and posts one journal for each due occurrence. A normal fetch
' loads it for editing, and DoInsertUpdate(False) merges the header and saves the lines after it.
' A fetch with ProcessCriteria marks it processable and dates it at its next due date; DoProcess
' then posts it, advances the schedule and can post an automatic reversal. That reversal is a
' second instance fetched with its debits and credits swapped, in ReversalMode, so it does not
' advance the schedule again. Validation rules keep the header project and analysis code in step
' with the lines, and keep the expiry fields in step with the expiry method.
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace GeneralLedger.Transaction

    <Serializable()> _
    Partial Public NotInheritable Class StandingJournal
        Inherits CalvefenTransactionBase(Of StandingJournal, StandingJournalLineList, StandingJournalLine)
        Implements IJournalTransaction, ICloneAsNew

#Region " Properties "
        ''' <summary>
        ''' Registered CSLA property descriptors; every property below reads and writes its value
        ''' through these, and the rule and data code refers to them by Name.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _ExpiryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.ExpiryDate)
        Private Shared ReadOnly _ExpiryMethodProperty As PropertyInfo(Of ExpiryMethod) = RegisterProperty(Of ExpiryMethod)(Function(c) c.ExpiryMethod)
        Private Shared ReadOnly _NextDueOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.NextDueOn)
        Private Shared ReadOnly _OccurencesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Occurences)
        Private Shared ReadOnly _RemainingOccurencesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemainingOccurences)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Private Shared ReadOnly _ScheduleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Schedule)
        Private Shared ReadOnly _AutomaticReversalProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AutomaticReversal)
        Private Shared ReadOnly _CopyPreviousLinesDescriptionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDescription)
        Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
        Private Shared ReadOnly _IncrementReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncrementReference)
        Private Shared ReadOnly _ReversalModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReversalMode)
        ''' <summary>
        ''' Loaded only by the ProcessCriteria fetch, so an instance fetched for editing or newly
        ''' created reads as not processable.
        ''' </summary>
        Private Shared ReadOnly _IsProcessable As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProcessable)

        ''' <summary>
        ''' Gets the transaction Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Set only by LoadProperty in create, fetch, save and clone; there is no setter.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the transaction type
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                ' Every standing journal reports itself as a Journal, so it posts as an ordinary
                ' journal type.
                Return Enumerations.TransactionType.Journal
            End Get
        End Property

        ''' <summary>
        ''' Alias for TransactionNumber, kept so callers using the old name still read and write the
        ''' same value.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")> _
        Public Overloads Property JournalNumber() As String
            Get
                Return Me.TransactionNumber
            End Get
            Set(ByVal value As String)
                Me.TransactionNumber = value
            End Set
        End Property

        <Required()> _
        <StringLength(50)> _
        Public Shadows Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When fetched for processing this holds the next due date, or the reversal date in
        ''' reversal mode; CanWriteProperty refuses writes through the normal property path.
        ''' </summary>
        Public Shadows Property TransactionDate() As Date Implements IJournalTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property ExpiryDate() As DateTime
            Get
                Return GetProperty(_ExpiryDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_ExpiryDateProperty, Value)
            End Set
        End Property

        Public Property ExpiryMethod() As ExpiryMethod
            Get
                Return GetProperty(_ExpiryMethodProperty)
            End Get
            Set(ByVal Value As ExpiryMethod)
                SetProperty(_ExpiryMethodProperty, Value)
            End Set
        End Property

        Public Property NextDueOn() As DateTime
            Get
                Return GetProperty(_NextDueOnProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_NextDueOnProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Total number of repeats; it is used only when ExpiryMethod is Occurrences, and
        ''' CanWriteProperty locks it for the other methods.
        ''' </summary>
        <Range(0, 100000)> _
        Public Property Occurences() As Integer
            Get
                Return GetProperty(_OccurencesProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_OccurencesProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Repeats still to post; the schedule update returns it after each posting, and the merge
        ''' resets it when Occurences changes.
        ''' </summary>
        <Range(0, 100000)> _
        Public Property RemainingOccurences() As Integer
            Get
                Return GetProperty(_RemainingOccurencesProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_RemainingOccurencesProperty, Value)
            End Set
        End Property

        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Schedule of 0 means none chosen yet; PropertyHasChanged computes NextDueOn only once
        ''' this is 1 or more.
        ''' </summary>
        <Required()> _
        Public Property Schedule() As Integer
            Get
                Return GetProperty(_ScheduleProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ScheduleProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' When set, DoProcess posts a reversing journal dated at the next period start after each
        ''' posting.
        ''' </summary>
        Public Property AutomaticReversal() As Boolean
            Get
                Return GetProperty(_AutomaticReversalProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_AutomaticReversalProperty, Value)
            End Set
        End Property

        Public Property CopyPreviousLinesDescription() As Boolean Implements IJournalTransaction.CopyPreviousLinesDescription
            Get
                Return GetProperty(_CopyPreviousLinesDescriptionProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CopyPreviousLinesDescriptionProperty, Value)
            End Set
        End Property

        Public Property CopyPreviousLinesReference() As Boolean Implements IJournalTransaction.CopyPreviousLinesReference
            Get
                Return GetProperty(_CopyPreviousLinesReferenceProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CopyPreviousLinesReferenceProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Only meaningful while CopyPreviousLinesReference is on; IncrementReferenceAllowed clears
        ''' it and CanWriteProperty locks it otherwise.
        ''' </summary>
        Public Property IncrementReference() As Boolean Implements IJournalTransaction.IncrementReference
            Get
                Return GetProperty(_IncrementReferenceProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncrementReferenceProperty, Value)
            End Set
        End Property

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Only the single transaction date is offered to the base class date checks, not the
        ''' start, next due or expiry dates.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                Return New List(Of Date) From {Me.TransactionDate}
            End Get
        End Property

        ''' <summary>
        ''' A standing journal is reused for each occurrence, so it must stay writable after it has
        ''' been processed once.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowWriteAfterProcess() As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region " IJournal "

        ''' <summary>
        ''' Both this instance's flag from the ProcessCriteria fetch and the base class must agree.
        ''' </summary>
        Public Overrides ReadOnly Property IsProcessable As Boolean
            Get
                Return ReadProperty(_IsProcessable) AndAlso MyBase.IsProcessable
            End Get
        End Property

        ''' <summary>
        ''' Identifies this object as operating in reversal mode (reversal of other transaction types)
        ''' </summary>
        Public ReadOnly Property ReversalMode() As Boolean
            Get
                ' Set only by the reversal fetch; it stops DoProcess from reversing again and
                ' stops DoInsertUpdate from advancing the schedule twice.
                Return GetProperty(_ReversalModeProperty)
            End Get
        End Property

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Standing journals carry no batch, so the base class always gets 0.
        ''' </summary>
        Protected Overrides Function GetBatchNo() As Integer

            Return 0

        End Function

        ''' <summary>
        ''' Checks the rules on the lines for every child change
        ''' </summary>
        ''' <param name="e"></param>
        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)

            ' A change to the line list or to any line re-runs the rules attached to the lines
            ' property, chiefly the balance check, so the header's broken rules track line edits.
            If TypeOf e.ChildObject Is StandingJournalLineList OrElse TypeOf e.ChildObject Is StandingJournalLine Then

                '' Re-validate the rules on the lines
                ValidationRules.CheckRules(_LinesProperty)

            End If

            ' Base handling still runs for every child change, whether or not the rules were
            ' rechecked.
            MyBase.OnChildChanged(e)

        End Sub

        ''' <summary>
        ''' Overrides the standard is valid check to ensure that the transaction is not considered valid
        ''' while the user is still in the process of entering lines
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get

                ' Any header error makes the journal invalid once it has lines; a line without an
                ' account (0 or below) also fails before the base check.
                If MyBase.BrokenRulesCollection.ErrorCount > 0 AndAlso Lines.Any Then Return False

                '' Ensure account has been entered
                If Lines.Any(Function(obj) obj.Account <= 0) Then Return False

                Return MyBase.IsValid

            End Get
        End Property

        ''' <summary>
        ''' Recomputes the next due date as soon as a schedule and start date are known on a new
        ''' journal, so the user sees it before saving.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)

            ' A DataPortalException from the scalar call is swallowed, so a failed lookup leaves
            ' NextDueOn as it was and the change still goes through.
            Try

                ' Only Schedule and StartDate changes trigger the lookup; other properties go
                ' straight to the base handling.
                If propertyName.Equals(_ScheduleProperty.Name) OrElse _
                   propertyName.Equals(_StartDateProperty.Name) Then

                    ' Existing journals keep their stored NextDueOn, since the server advances it
                    ' on each posting; Schedule 0 means no schedule yet.
                    If IsNew AndAlso Schedule >= 1 Then

                        ' The database function is asked for the first date on the schedule from
                        ' the start date, with its charge-immediate check switched on.
                        Dim params As New Dictionary(Of String, Object) From {{"@ScheduleId", Schedule},
                                                                              {"@LastDate", StartDate},
                                                                              {"@CheckChargeImmediate", True}}
                        Dim result As Date = ScalarCommand.Execute(Of Date)("SELECT [cm].[getNextScheduleDate](@ScheduleId,@LastDate,@CheckChargeImmediate)", params)
                        ' LoadProperty stores the date without marking a property change, so no
                        ' further PropertyHasChanged call or loop follows.
                        LoadProperty(_NextDueOnProperty, result)

                    End If

                End If

            Catch ex As DataPortalException
                '' No System date in transaction - nop~

            End Try

            ' Runs after the lookup so base rule checks see the new NextDueOn, including
            ' NextDueCannotBeBeforeStartDate.
            MyBase.PropertyHasChanged(propertyName)

        End Sub

        ''' <summary>
        ''' Posts the current occurrence and, when asked, queues its reversal.
        ''' </summary>
        Protected Overrides Sub DoProcess()

            ' Captured first because DoInsertUpdate(True) overwrites TransactionDate with the next
            ' due date returned by the server.
            Dim PreviousDate As Date = TransactionDate

            ' Posts the journal and advances the schedule; see DoInsertUpdate.
            DoInsertUpdate(True)

            ' The reversal instance has ReversalMode set, so when it is processed in turn this
            ' branch is skipped and reversals do not chain.
            If AutomaticReversal AndAlso Not ReversalMode Then

                '' Create a reversal against the original StandingJournal
                ProcessingEngine.Execute(GetReversal(Me, Id, ScalarCommand.Execute(Of Date)("SELECT TOP 1 StartDate FROM [gl].[Period] WHERE StartDate > @TransDate ORDER BY PeriodId ASC", "@TransDate", PreviousDate)))

            End If

        End Sub

        ''' <summary>
        ''' Decides which fields the UI may edit, checking number rules first, then expiry-method
        ''' locks, then the fixed locks, and finally the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' An auto-numbered journal gets its number at save time, so the number cannot be
            ' typed.
            If propertyName.Equals("TransactionNumber") AndAlso IsAutomatic Then
                Return False
            ElseIf propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then
                Return False
            Else
                ' Locks the fields that the chosen expiry method ignores; e.g. with Never,
                ' ExpiryDate, Occurences and RemainingOccurences are all read-only.
                Select Case ExpiryMethod
                    Case Enumerations.ExpiryMethod.Never
                        If propertyName.Equals(_ExpiryDateProperty.Name) OrElse _
                            propertyName.Equals(_OccurencesProperty.Name) OrElse _
                            propertyName.Equals(_RemainingOccurencesProperty.Name) Then
                            Return False
                        End If
                    Case Enumerations.ExpiryMethod.ExpiryDate
                        If propertyName.Equals(_OccurencesProperty.Name) OrElse propertyName.Equals(_RemainingOccurencesProperty.Name) Then
                            Return False
                        End If
                    Case Enumerations.ExpiryMethod.Occurrences
                        If propertyName.Equals(_ExpiryDateProperty.Name) Then
                            Return False
                        End If
                End Select
                ' Transaction date is always derived from the schedule (next due date or reversal
                ' date), never typed.
                If propertyName.Equals(_TransactionDateProperty.Name) Then
                    Return False
                ElseIf propertyName.Equals(_IncrementReferenceProperty.Name) AndAlso Not CopyPreviousLinesReference Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            End If
        End Function

        ''' <summary>
        ''' Registers the header rules on top of those from the base class.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of StandingJournal)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

            ' The value-updated rules get priority 1 so that, in CSLA's ascending priority order,
            ' they run after the priority-0 required checks on the same property.
            ValidationRules.AddRule(Of StandingJournal)(AddressOf ProjectValueUpdated, _ProjectProperty, 1)
            ValidationRules.AddRule(Of StandingJournal)(AddressOf ProjectRequired, _ProjectProperty)

            ValidationRules.AddRule(Of StandingJournal)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 1)
            ValidationRules.AddRule(Of StandingJournal)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

            ' Attached to the lines property so OnChildChanged can recheck balance after any line
            ' edit.
            ValidationRules.AddRule(Of StandingJournal)(AddressOf TransactionMustBeBalanced, _LinesProperty)

            ' Checks the number against the stored standing journals, by number and id columns, so
            ' two journals cannot share an auto number.
            ValidationRules.AddRule(Of StandingJournal, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[gl].[StandingJournal]", "StandingJournalNumber", "StandingJournalId", Nothing))

            ValidationRules.AddRule(Of StandingJournal)(AddressOf IncrementReferenceAllowed, _CopyPreviousLinesReferenceProperty)

            ValidationRules.AddRule(Of StandingJournal)(AddressOf NextDueCannotBeBeforeStartDate, _NextDueOnProperty)

            ValidationRules.AddRule(Of StandingJournal)(AddressOf ExpiryDateCannotBeBeforeStartDate, _ExpiryDateProperty)

            ' Changing StartDate rechecks the NextDueOn and ExpiryDate rules, since both compare
            ' against it.
            ValidationRules.AddDependentProperty(_StartDateProperty, _NextDueOnProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _ExpiryDateProperty)

        End Sub

        ''' <summary>
        ''' Keeps the number in step with the automatic flag on new journals only; saved journals
        ''' keep their number.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            ' Rules run in other states (such as on fetch) pass without changing anything.
            If target.RuleState <> ValidationRuleState.Live Then Return True

            If target.IsNew Then

                ' Turning automatic on shows the placeholder default text; turning it off clears
                ' that text, but leaves a number the user typed.
                If target.IsAutomatic Then
                    target.LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                ElseIf target.TransactionNumber.Equals(TransactionAutoNumber.GetDefaultText()) Then
                    target.LoadProperty(_TransactionNumberProperty, String.Empty)
                End If

                ' The number changed by LoadProperty without raising rules, so its own rules are
                ' run here by hand.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _TransactionNumberProperty)

            End If

            Return True

        End Function

        ''' <summary>
        ''' Forces IncrementReference off whenever CopyPreviousLinesReference is off; always passes.
        ''' </summary>
        Private Shared Function IncrementReferenceAllowed(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.Live Then Return True
            If Not target.CopyPreviousLinesReference Then
                target.LoadProperty(_IncrementReferenceProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fails only when the defaults demand a project at header level and Project is 0.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            '' Allow processed transactions to pass validation...
            If target.IsProcessed Then Return True

            ' With project levels other than header, the project lives on the lines, so the header
            ' passes.
            If target.Defaults.GL.ForceProject AndAlso target.Defaults.GL.ProjectLevel = TransactionLevelMethod.ByHeader Then

                e.Description = "A project is required"
                Return (target.Project <> 0)

            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Makes the header project follow the project level setting, and always passes.
        ''' </summary>
        Private Shared Function ProjectValueUpdated(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Live Then Return True

            ' Line notifications are suspended so that setting each line's project does not fire
            ' OnChildChanged and recheck the lines once per line.
            target.Lines.RaiseListChangedEvents = False

            ' Below header level the header must stay empty; setting Project through the property
            ' reruns this rule, which then finds 0 and does nothing.
            If target.Defaults.GL.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso target.Project <> 0 Then

                target.Project = 0

            ElseIf target.Defaults.GL.ProjectLevel = TransactionLevelMethod.ByHeader Then

                For Each ln As StandingJournalLine In target.Lines
                    ln.Project = target.Project
                Next

            End If

            ' Must be restored on every path, or later line edits would no longer reach
            ' OnChildChanged.
            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function

        ''' <summary>
        ''' Same as ProjectRequired, using the analysis code settings.
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            '' Allow processed transactions to pass validation...
            If target.IsProcessed Then Return True

            If target.Defaults.GL.ForceAnalysisCode AndAlso target.Defaults.GL.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then

                e.Description = "An analysis code is required"
                Return (target.AnalysisCode <> 0)

            Else

                Return True

            End If

        End Function

        ''' <summary>
        ''' Same as ProjectValueUpdated for the analysis code: cleared on the header below header
        ''' level, copied to each line at header level.
        ''' </summary>
        Private Shared Function AnalysisCodeValueUpdated(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.Live Then Return True

            ' Suspends line notifications while the lines are updated, as in ProjectValueUpdated.
            target.Lines.RaiseListChangedEvents = False

            If target.Defaults.GL.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> 0 Then

                target.AnalysisCode = 0

            ElseIf target.Defaults.GL.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then

                For Each ln As StandingJournalLine In target.Lines
                    ln.AnalysisCode = target.AnalysisCode
                Next

            End If

            ' Turns line notifications back on after the update.
            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function

        ''' <summary>
        ''' Sums debit minus credit over all lines; an empty journal sums to 0 and passes.
        ''' </summary>
        Private Shared Function TransactionMustBeBalanced(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean

            Dim totalValue As Decimal = target.Lines.Sum(Function(o) o.Debit - o.Credit)

            ' E.g. debits 100 and credits 60 give 40, reported as out of balance by 40 on the
            ' debit side; a negative total is reported by its absolute value on the credit side.
            If totalValue <> 0 Then

                ' The amount is formatted with the company currency's number format.
                e.Description = String.Format(UserDefaultManager.GetManager.CM.Currency.NumberFormat, _
                                              "The journal is out of balance by {0:n} on the {1:n} side", _
                                              System.Math.Abs(totalValue), If(totalValue < 0, "credit", "debit"))
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Compares full DateTime values; equal dates pass.
        ''' </summary>
        Private Shared Function NextDueCannotBeBeforeStartDate(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean
            If target.NextDueOn < target.StartDate Then
                e.Description = "Next due on cannot be before start date"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function ExpiryDateCannotBeBeforeStartDate(ByVal target As StandingJournal, ByVal e As RuleArgs) As Boolean
            ' Only checked when expiry is by date; with other methods the expiry date is ignored.
            If target.ExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate Then
                If target.ExpiryDate < target.StartDate Then
                    e.Description = "Expiry date cannot be before the start date"
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Instances come from the data portal and the factory methods only.
        ''' </summary>
        Private Sub New()
            ''' Force use of Factory Methods
        End Sub

        ''' <summary>
        ''' Loads a journal for posting: processable and dated at its next due date, not reversed.
        ''' </summary>
        Public Shared Function GetProcess(ByVal sourceObject As ITransaction, ByVal Id As Integer) As StandingJournal

            Return DataPortal.Fetch(Of StandingJournal)(New ProcessCriteria(Id))

        End Function

        ''' <summary>
        ''' Loads the same journal for posting as a reversal, with swapped amounts and the given
        ''' date; used only by DoProcess.
        ''' </summary>
        Private Shared Function GetReversal(ByVal sourceObject As ITransaction, ByVal Id As Integer, ByVal TransactionDate As Date) As StandingJournal

            Return DataPortal.Fetch(Of StandingJournal)(New ProcessCriteria(Id, TransactionDate))

        End Function

        ''' <summary>
        ''' Resolves a journal number to its id, then loads it by id.
        ''' </summary>
        Public Shared Overloads Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As StandingJournal

            ' The scalar result is Nothing when no row matches, which the nullable Integer
            ' catches.
            Dim journalId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "StandingJournalId", "[gl].[StandingJournal]", "StandingJournalNumber"), "@TransactionNumber", transactionNumber)

            ' An unknown number raises DoesNotExistException rather than returning Nothing.
            If journalId.HasValue Then Return GetObject(sourceObject, journalId.Value) Else Throw New DoesNotExistException(GetType(StandingJournal))

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sets defaults for a new journal before the base class finishes creation.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' A provisional id from GetNextId; the merge on first save sends it as an input/output
            ' parameter and reloads it from the value returned.
            LoadProperty(_IdProperty, GetNextId())

            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' No schedule, so PropertyHasChanged does not look up a due date until one is picked.
            LoadProperty(_ScheduleProperty, 0)
            ' Start and next due both default to the system date, so
            ' NextDueCannotBeBeforeStartDate passes; expiry is one year later but unused while the
            ' method is Never.
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_NextDueOnProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_ExpiryDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(1))
            LoadProperty(_ExpiryMethodProperty, Enumerations.ExpiryMethod.Never)
            LoadProperty(_LinesProperty, StandingJournalLineList.NewList)

            LoadProperty(_AutomaticReversalProperty, False)
            LoadProperty(_ReversalModeProperty, False)
            ' Both on together, consistent with IncrementReferenceAllowed.
            LoadProperty(_CopyPreviousLinesReferenceProperty, True)
            LoadProperty(_IncrementReferenceProperty, True)

            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Plain load for editing; IsProcessable stays false and TransactionDate is not set from
        ''' the row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StandingJournal, Integer))

            Using scm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = scm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getStandingJournal]"

                    '' Add Parameters
                    cmd.Parameters.AddWithValue("@StandingJournalId", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' The first result set must hold the header row; an empty result raises
                        ' DoesNotExistException.
                        If Not edr.Read() Then Throw New DoesNotExistException(MyBase.GetType)

                        Fetch(edr)

                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Load for posting, optionally as a reversal.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ProcessCriteria)

            Using scm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = scm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getStandingJournal]"

                    '' Add Parameters
                    cmd.Parameters.AddWithValue("@StandingJournalId", criteria.Id)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        If Not edr.Read() Then Throw New DoesNotExistException(MyBase.GetType)

                        ' Read before Fetch, which does not touch TransactionDate; the occurrence
                        ' is dated at its next due date.
                        LoadProperty(_IsProcessable, True)
                        LoadProperty(_TransactionDateProperty, edr.GetDateTime("NextDueOn"))

                        Fetch(edr)

                        '' Invert debits and credits on all lines if reversal mode has been identified
                        If criteria.Reversal Then

                            ' Set after Fetch so the loaded header cannot overwrite it, and the
                            ' reversal date replaces the next due date.
                            LoadProperty(_ReversalModeProperty, True)
                            LoadProperty(_TransactionDateProperty, criteria.TransactionDate)

                            ' Each line's amounts swap, e.g. debit 250 and credit 0 becomes debit
                            ' 0 and credit 250, so the balance still nets to 0.
                            For Each ln As StandingJournalLine In Me.Lines

                                Dim InverseAmount As Decimal

                                InverseAmount = ln.Debit
                                ln.Debit = ln.Credit
                                ln.Credit = InverseAmount

                            Next

                        End If

                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared reader for both fetches: header from the first result set, lines from the second.
        ''' </summary>
        Private Overloads Sub Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("StandingJournalId"))

                LoadProperty(_TransactionNumberProperty, .GetString("StandingJournalNumber"))

                ' The automatic flag is not read from the row; it mirrors the automatic numbering
                ' setting.
                LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_AutomaticReversalProperty, .GetBoolean("AutomaticReversal"))

                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_ScheduleProperty, .GetInteger("ScheduleId"))
                LoadProperty(_OccurencesProperty, .GetInteger("Occurrences"))
                LoadProperty(_RemainingOccurencesProperty, .GetInteger("RemainingOccurrences"))
                LoadProperty(_ExpiryMethodProperty, .GetEnum(Of Enumerations.ExpiryMethod)("ExpiryMethodId"))

                ' A null NextDueOn leaves the property at its current value.
                If Not .IsDBNull("NextDueOn") Then LoadProperty(_NextDueOnProperty, .GetDateTime("NextDueOn"))

                ' A null expiry date falls back to one year after the system date, the same
                ' default DataPortal_Create uses.
                If Not .IsDBNull("ExpiryDate") Then
                    LoadProperty(_ExpiryDateProperty, .GetDateTime("ExpiryDate"))
                Else
                    LoadProperty(_ExpiryDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(1))
                End If

                LoadProperty(_CopyPreviousLinesDescriptionProperty, edr.GetBoolean("CopyPreviousLinesDescription"))
                LoadProperty(_CopyPreviousLinesReferenceProperty, edr.GetBoolean("CopyPreviousLinesReference"))
                LoadProperty(_IncrementReferenceProperty, edr.GetBoolean("IncrementReference"))

                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

            End With

            ' Moves to the second result set, which holds the lines.
            edr.NextResult()

            LoadProperty(_LinesProperty, StandingJournalLineList.GetList(edr))

            ' Runs rules in the OnFetch state, so rules that act only in the Live state (the
            ' value-updated ones) make no changes during a load.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub

        ''' <summary>
        ''' Insert and update share the merge path; the transaction scope covers the header, the
        ''' lines and the log entry.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()

            DoInsertUpdate(False)

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()

            DoInsertUpdate(False)

        End Sub

        ''' <summary>
        ''' Deletes by id through a stored procedure inside a transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of StandingJournal, Integer))

            Using scm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = scm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[deleteStandingJournal]"

                    '' Add Parameters
                    cmd.Parameters.AddWithValue("@StandingJournalId", criteria.Value)

                    cmd.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' With IsPosted and a processable instance it posts a journal; otherwise it saves the
        ''' definition.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)

            Using scm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' A definition fetched for editing is never posted here even if IsPosted is True;
                ' it is merged instead.
                If IsPosted AndAlso IsProcessable Then

                    ' Journal.CreateJournal receives this instance, so the posted journal uses its
                    ' current TransactionDate and lines.
                    Journal.CreateJournal(Me)

                    ' A reversal posts a journal only; the schedule was already advanced by the
                    ' original posting.
                    If Not ReversalMode Then

                        Using cmd As SqlClient.SqlCommand = scm.Connection.CreateCommand

                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[gl].[updateStandingJournal]"

                            '' Add Parameters
                            cmd.Parameters.AddWithValue("@StandingJournalId", Id)
                            ' Output parameters; the values given here are only placeholders that
                            ' fix their types before the call.
                            cmd.Parameters.AddWithValue("@NextDueOn", Date.Now).Direction = ParameterDirection.Output
                            cmd.Parameters.AddWithValue("@RemainingOccurrences", 0).Direction = ParameterDirection.Output
                            cmd.Parameters.AddWithValue("@ApplicationKey", "<application-key>")

                            '' Execute Request
                            cmd.ExecuteNonQuery()

                            '' Update properties with return values
                            LoadProperty(_NextDueOnProperty, DirectCast(cmd.Parameters("@NextDueOn").Value, DateTime))
                            ' TransactionDate moves to the new due date as well, so this instance
                            ' is ready to post the next occurrence.
                            LoadProperty(_TransactionDateProperty, DirectCast(cmd.Parameters("@NextDueOn").Value, DateTime))

                            ' Remaining occurrences come back only when expiry counts occurrences;
                            ' other methods keep their value.
                            If ExpiryMethod = Enumerations.ExpiryMethod.Occurrences Then
                                LoadProperty(_RemainingOccurencesProperty, DirectCast(cmd.Parameters("@RemainingOccurrences").Value, Integer))
                            End If

                        End Using

                    End If

                Else

                    ' Saves the definition; the procedure inserts or updates depending on the id.
                    Using cmd As SqlClient.SqlCommand = scm.Connection.CreateCommand

                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[gl].[mergeStandingJournal]"

                        With cmd

                            Dim pId As SqlClient.SqlParameter = .Parameters.AddWithValue("@StandingJournalId", Id)
                            ' Input/output parameters: the id comes back for a new row, and the
                            ' server's modification time comes back for the audit fields.
                            pId.Direction = ParameterDirection.InputOutput
                            Dim pLastModified As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                            pLastModified.Direction = ParameterDirection.InputOutput

                            ' The real auto number is taken only at first save, replacing the
                            ' placeholder text.
                            If Me.IsAutomatic AndAlso IsNew Then
                                LoadProperty(Of String)(_TransactionNumberProperty, TransactionAutoNumber.GetNext(MyBase.GetType()))
                            End If

                            .Parameters.AddWithValue("@StandingJournalNumber", TransactionNumber)
                            .Parameters.AddWithValue("@Description", Description)
                            .Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                            .Parameters.AddWithValue("@ProjectId", Me.Project)
                            .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                            .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .Parameters.AddWithValue("@StartDate", StartDate)
                            .Parameters.AddWithValue("@NextDueOn", NextDueOn)
                            .Parameters.AddWithValue("@ExpiryMethodId", Convert.ToInt32(ExpiryMethod))
                            .Parameters.AddWithValue("@ScheduleId", Schedule)
                            .Parameters.AddWithValue("@AutomaticReversal", AutomaticReversal)

                            '' 4.8
                            .Parameters.AddWithValue("@CopyPreviousLinesDescription", CopyPreviousLinesDescription)
                            .Parameters.AddWithValue("@CopyPreviousLinesReference", CopyPreviousLinesReference)
                            .Parameters.AddWithValue("@IncrementReference", IncrementReference)

                            ' Only the field that the expiry method uses is sent; the other one is
                            ' left out.
                            Select Case ExpiryMethod

                                Case Enumerations.ExpiryMethod.ExpiryDate
                                    .Parameters.AddWithValue("@ExpiryDate", ExpiryDate)

                                Case Enumerations.ExpiryMethod.Occurrences
                                    .Parameters.AddWithValue("@Occurrences", Occurences)
                                    '' Only reset remaining occurrences if occurrences has been changed...
                                    If FieldManager.IsFieldDirty(_OccurencesProperty) OrElse IsNew Then
                                        .Parameters.AddWithValue("@RemainingOccurrences", Occurences)
                                    Else
                                        .Parameters.AddWithValue("@RemainingOccurrences", RemainingOccurences)
                                    End If

                            End Select

                            .Parameters.AddWithValue("@ApplicationKey", "<application-key>")

                            .ExecuteNonQuery()

                            _LastModifiedBy = Principal.CurrentPrincipal.UserName
                            _LastModifiedDateTime = Convert.ToDateTime(pLastModified.Value)

                            ' IsNew is still true during the save, so creation audit fields copy
                            ' the modification values only for the first insert.
                            If Me.IsNew Then
                                LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                                _CreatedBy = _LastModifiedBy
                                _CreationDateTime = _LastModifiedDateTime
                            End If

                            ' Lines are saved after the header, so they can use the header id that
                            ' has just been set.
                            FieldManager.UpdateChildren(Me)

                            ' The log action is picked by IsNew, which is still set at this point,
                            ' so a first save logs Insert.
                            ApplicationLog.WriteEntry(Me.Id, MyBase.GetType(), IIf(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                        End With

                    End Using

                End If

            End Using

        End Sub

#End Region

#Region " ICloneAsNew "

        ''' <summary>
        ''' Turns this loaded journal into a new unsaved copy with a fresh id and no number.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            MarkNew()

            SetProperty(_IdProperty, GetNextId)

            ' The placeholder text under automatic numbering, otherwise blank for the user to fill
            ' in.
            LoadProperty(_TransactionNumberProperty, If(UseAutomaticNumbering, TransactionAutoNumber.GetDefaultText, String.Empty))

            ' Rechecked in the OnFetch state, so Live-only rules do not rewrite the copied values.
            CheckRules(ValidationRuleState.OnFetch)

        End Sub

#End Region

#Region " Process Criteria "

        <Serializable()> _
        Partial Private Class ProcessCriteria
            Inherits Csla.CriteriaBase

            ''' <summary>
            ''' Criteria for the processing fetch; Reversal and TransactionDate are set only by the
            ''' two-argument constructor.
            ''' </summary>
            Private _id As Integer
            Private _reversal As Boolean
            Private _transactionDate As Date

            Public ReadOnly Property Id() As Integer
                Get
                    Return _id
                End Get
            End Property
            Public ReadOnly Property Reversal() As Boolean
                Get
                    Return _reversal
                End Get
            End Property
            Public ReadOnly Property TransactionDate() As Date
                Get
                    Return _transactionDate
                End Get
            End Property

            ''' <summary>
            ''' Ordinary processing: no reversal, and TransactionDate stays at its default and is
            ''' not used.
            ''' </summary>
            Public Sub New(ByVal Id As Integer)

                Me._id = Id
                Me._reversal = False

            End Sub

            ''' <summary>
            ''' Reversal processing: the fetch swaps line amounts and uses this date as the
            ''' transaction date.
            ''' </summary>
            Public Sub New(ByVal Id As Integer, ByVal transactionDate As Date)

                Me._id = Id
                Me._reversal = True
                Me._transactionDate = transactionDate

            End Sub

        End Class

#End Region

    End Class

End Namespace
