Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace JobCosting.Transaction

    ''' <summary>
    ''' A job journal line: it offsets the job's outstanding transactions (its offset lines), and
    ''' its debit or credit is the sum of the amounts offset.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobJournalLine
        Inherits CalvefenGeneralBusinessBase(Of JobJournalLine)
        Implements ITransactionLine

#Region " Properties "

        ''' <summary>
        ''' Backing field for the line's key; it starts as a value from GetNextId in Child_Create
        ''' and becomes the stored key once OnInsertUpdate reads back the output parameter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The one-based position in the owning list, or 0 outside one.
        ''' </summary>
        Public ReadOnly Property LineNo As Integer
            Get
                ' The position is computed from the list on every read, so removing or inserting a
                ' line shifts the numbers of the lines after it; the third line in the list gives
                ' 3.
                If TypeOf Parent Is JobJournalLineList Then Return DirectCast(Parent, JobJournalLineList).IndexOf(Me) + 1
                Return 0
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
        Public Property Job As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(value As Integer)
                SetProperty(_JobProperty, value)
            End Set
        End Property

        Public ReadOnly Property JobDetails As JobDetailInfo
            Get
                ' Looked up in DetailInfoCache by the job id on every read, so changing Job
                ' changes what this returns; ValidJob and the posting and save code all read
                ' through here.
                Return DetailInfoCache.GetCache().GetObject(Of JobDetailInfo)(Job)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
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
        ''' There is no setter, so Debit and Credit change only through UpdateAmounts or when loaded
        ''' from the database row in Child_Fetch.
        ''' </summary>
        Public ReadOnly Property Debit As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OffsetLinesProperty As PropertyInfo(Of JobOffsetLineList) = RegisterProperty(Of JobOffsetLineList)(Function(c) c.OffsetLines)
        ''' <summary>
        ''' The job's outstanding transactions, loaded when the job is set or the line is fetched.
        ''' </summary>
        Public ReadOnly Property OffsetLines As JobOffsetLineList
            Get
                ' A line whose offsets were never loaded gets an empty list, so OffsetAmount,
                ' HasOffsets and the posting loop can always enumerate it.
                If Not FieldManager.FieldExists(_OffsetLinesProperty) Then LoadProperty(_OffsetLinesProperty, JobOffsetLineList.NewList)
                Return GetProperty(_OffsetLinesProperty)
            End Get
        End Property

        Public ReadOnly Property OffsetAmount As Decimal
            Get
                ' Sums the amount of every offset in the list, whatever its Process flag; an empty
                ' list gives 0.
                Return OffsetLines.Sum(Function(obj) obj.Amount)
            End Get
        End Property

        Private ReadOnly Property RootParent As IJobJournalTransaction
            Get
                ' A line that is not in a list has no root, and callers such as CanWriteProperty
                ' and UpdateOffsets treat Nothing as not processed; a parent that is not an
                ' IJobJournalTransactionLineList makes the cast fail.
                If Parent Is Nothing Then Return Nothing
                Return DirectCast(Parent, IJobJournalTransactionLineList).RootParent
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Runs the rules in the OnFetch state, which UpdateOffsets recognises and skips, so the
        ''' offsets already on the line are kept while the other rules still run; AddNewCore and
        ''' Copy rely on this.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' A positive offset total is a credit, a negative one a debit.
        ''' </summary>
        Private Sub UpdateAmounts()
            ' The amount is read once and split by sign, so only one side is ever non-zero: a
            ' total of 150 loads Credit 150 and Debit 0, a total of -40 loads Debit 40 and Credit
            ' 0, and zero loads both as 0.
            Dim total As Decimal = OffsetAmount
            ' LoadProperty does not raise change notifications, which is why OnChildChanged
            ' announces Debit and Credit itself afterwards.
            LoadProperty(_DebitProperty, If(total < 0, -total, 0D))
            LoadProperty(_CreditProperty, If(total >= 0, total, 0D))
        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' The amounts are recalculated before the base handler raises its own events, so
            ' anything reacting to the child change already sees the new Debit and Credit.
            If TypeOf e.ChildObject Is JobOffsetLine Then UpdateAmounts()
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is JobOffsetLine Then
                ' Debit and Credit are refreshed with LoadProperty, so these explicit notices are
                ' what let bindings and rules see that they changed.
                PropertyHasChanged(_DebitProperty.Name)
                PropertyHasChanged(_CreditProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Each offset moves its amount out of its cost centre's work in progress into closing
        ''' work in progress; an accrued stock cost also moves from the accrual control to the
        ''' closing inventory control.
        ''' </summary>
        Friend Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            ' RootParent is dereferenced without a check, so this must only be called on a line
            ' that sits in a list under a journal.
            Dim journalNumber As String = RootParent.TransactionNumber
            For Each line In OffsetLines
                ' Offsets with a zero amount produce no postings at all, including no accrual
                ' postings.
                If line.Amount = 0 Then Continue For
                ' Each non-zero offset yields a pair of postings for the same amount: against the
                ' cost centre's work-in-progress control the amount is passed in the third
                ' argument, and against the closing work-in-progress control in the second, so the
                ' pair balances. Both carry the job's project.
                Postings.Add(GLPosting.NewObject(line.CostCentreDetail.WorkInProgressControl.Id, 0, line.Amount, Description, Reference, journalNumber, TransactionDate, TransactionType.JobJournal, JobDetails.ProjectId))
                Postings.Add(GLPosting.NewObject(line.CostCentreDetail.ClosingWorkInProgressControl.Id, line.Amount, 0, Description, Reference, journalNumber, TransactionDate, TransactionType.JobJournal, JobDetails.ProjectId))
                ' Accrual postings are made only when the product resolves an accrual control,
                ' that is, a valid diminishing-stock product; for other offsets AccrualControl
                ' returns a lookup whose IsValid decides this.
                If line.AccrualControl.IsValid Then
                    ' The accrual follows the sign of the stored quantity: with Quantity -2 and an
                    ' AccrualAmount of 30 both postings carry -30. These go to AutoPostings rather
                    ' than Postings, and they carry no project.
                    Dim multiplier As Integer = If(line.Quantity >= 0, 1, -1)
                    AutoPostings.Add(GLPosting.NewObject(line.AccrualControl.Id, 0, multiplier * line.AccrualAmount, "AUTOPOSTING", Reference, journalNumber, TransactionDate, TransactionType.JobJournal, 0))
                    AutoPostings.Add(GLPosting.NewObject(line.ClosingInventoryControl.Id, multiplier * line.AccrualAmount, 0, "AUTOPOSTING", Reference, journalNumber, TransactionDate, TransactionType.JobJournal, 0))
                End If
            Next
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Once the owning journal is processed, every property becomes read-only unless the
            ' journal allows writing after processing; a line with no root falls through to the
            ' base check.
            If RootParent IsNot Nothing AndAlso RootParent.IsProcessed AndAlso Not RootParent.AllowWriteAfterProcess Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Both job rules are tied to the Job property, and ValidJob has priority 0 while
            ' UpdateOffsets has priority 1, so validation of the job is ordered before the offsets
            ' are reloaded.
            ValidationRules.AddRule(Of JobJournalLine)(AddressOf ValidJob, _JobProperty, 0)
            ValidationRules.AddRule(Of JobJournalLine)(AddressOf UpdateOffsets, _JobProperty, 1)
            ' HasOffsets is tied to OffsetLines, so it is evaluated when that property's rules run
            ' rather than when Job changes.
            ValidationRules.AddRule(Of JobJournalLine)(AddressOf HasOffsets, _OffsetLinesProperty)
        End Sub

        Private Shared Function ValidJob(target As JobJournalLine, e As Csla.Validation.RuleArgs) As Boolean
            ' The checks run in order, and only the first failure is reported: a missing job, then
            ' a job the cache does not find as valid, then an inactive job.
            If target.Job = 0 Then
                e.Description = "A job is required"
                Return False
            ElseIf Not target.JobDetails.IsValid Then
                e.Description = "This job does not exist"
                Return False
            ElseIf Not target.JobDetails.Active Then
                e.Description = "This job is inactive"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A changed job brings that job's outstanding transactions; on fetch the loaded ones stay.
        ''' </summary>
        Private Shared Function UpdateOffsets(target As JobJournalLine, e As Csla.Validation.RuleArgs) As Boolean
            ' On fetch or copy the offsets were already loaded from the database or cloned, and a
            ' processed journal must keep the offsets it was posted with, so in both cases the
            ' list is left untouched.
            If target.RuleState = Validation.ValidationRuleState.OnFetch OrElse (target.RootParent IsNot Nothing AndAlso target.RootParent.IsProcessed) Then Return True
            ' A cleared job gives an empty list. Otherwise the job's offsets are fetched with this
            ' line's id, which for an unsaved line is still the id from GetNextId.
            target.LoadProperty(_OffsetLinesProperty, If(target.Job = 0, JobOffsetLineList.NewList, JobOffsetLineList.GetList(target.Id, target.Job)))
            ' The new list replaces the old one with LoadProperty, which does not trigger
            ' OnChildChanged, so the amounts are recalculated here.
            target.UpdateAmounts()
            Return True
        End Function

        Private Shared Function HasOffsets(target As JobJournalLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Fails both when the list is empty and when no offset has Process set, so a line must
            ' select at least one transaction to offset.
            If Not target.OffsetLines.Any(Function(obj) obj.Process) Then
                e.Description = "There are no offsets for this journal line"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewObject() As JobJournalLine
            ' Goes through the data portal so Child_Create assigns the temporary id and default
            ' date.
            Return DataPortal.CreateChild(Of JobJournalLine)()
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JobJournalLine
            Return DataPortal.FetchChild(Of JobJournalLine)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()
            ' GetNextId supplies an id for an unsaved line, and OffsetLines are fetched against it
            ' until the insert replaces it with the stored key.
            LoadProperty(_IdProperty, GetNextId())
            ' A new line defaults to the system date from the user default manager; AddNewCore may
            ' then overwrite it from the previous line.
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobJournalLineId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_JobProperty, .GetInteger("JobId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Debit and Credit come from the stored row rather than being recomputed from the
                ' offsets, so they only change again when an offset changes.
                LoadProperty(_DebitProperty, .GetDecimal("Debit"))
                LoadProperty(_CreditProperty, .GetDecimal("Credit"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
            End With
            ' Loaded after the Id and Job fields because the offset query needs both;
            ' UpdateOffsets skips the fetch state, so this list is the one that is kept.
            LoadProperty(_OffsetLinesProperty, JobOffsetLineList.GetList(Id, Job))
        End Sub

        Private Sub Child_Insert(parent As JobJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As JobJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As JobJournal)
            ' Deletes only the line row through the stored procedure; nothing here deletes its
            ' offsets.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteJobJournalLine]"
                    cmd.Parameters.AddWithValue("@JobJournalLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub OnInsertUpdate(parent As JobJournal)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobJournalLine]"
                    With cmd.Parameters
                        ' The id is sent in both directions so the procedure can tell a merge of
                        ' an existing row from an insert and return the new key.
                        Dim idParameter = .AddWithValue("@JobJournalLineId", Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@JobJournalId", parent.Id)
                        .AddWithValue("@TransactionDate", TransactionDate)
                        .AddWithValue("@JobId", Job)
                        ' LineNo is taken from the current list position at save time, which is
                        ' why the list marks the other lines dirty when lines are added or
                        ' removed.
                        .AddWithValue("@LineNo", LineNo)
                        .AddWithValue("@Reference", Reference)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@Debit", Debit)
                        .AddWithValue("@Credit", Credit)
                        ' The project is read through JobDetails at save time, so a job the cache
                        ' cannot find affects what is stored.
                        .AddWithValue("@ProjectId", JobDetails.ProjectId)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        cmd.ExecuteNonQuery()
                        ' Only a new line replaces its temporary id with the key the procedure
                        ' returned; an existing line keeps its id.
                        If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                    End With
                End Using
            End Using
            ' Offsets are saved against the id just stored.
            FieldManager.UpdateChildren(parent, Me)
        End Sub

#End Region

#Region " ITransactionLine "

        Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            ' Clone copies the offsets as well, and those are what the copied line keeps.
            Dim copiedLine As JobJournalLine = Clone()
            ' The copy needs its own temporary id and the new state so that it is inserted as a
            ' new row and does not overwrite the line it came from.
            copiedLine.LoadProperty(_IdProperty, copiedLine.GetNextId)
            copiedLine.MarkNew()
            ' Running the rules in the OnFetch state keeps the cloned offsets instead of reloading
            ' them, while the job and offset rules still re-check the copy.
            copiedLine.RunLineValidationRefreshRules()
            Return copiedLine
        End Function

        Private Sub DoProcess() Implements ITransactionLine.DoProcess
            ' The journal posts through its own AddGeneralLedgerPostings.
        End Sub

        Private Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            ' Lets the list force a line that is otherwise unchanged to be saved again, so that
            ' its LineNo is rewritten.
            MarkDirty(True)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A journal's lines. Adding or removing a line marks its siblings dirty so that their
    ''' positions are saved again, new lines take defaults from the last line of the journal, and
    ''' the journal is reached through the parent.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobJournalLineList
        Inherits CalvefenBusinessListBase(Of JobJournalLineList, JobJournalLine)
        Implements IJobJournalTransactionLineList

#Region " Authorisation Rules "

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Override this event to mark all other sibling line items as dirty when a child line is removed.
        ''' This was required to cascade an update / refresh of totals whe
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub RemoveItem(index As Integer)
            ' After a removal every later line has a new position, so each line that was clean is
            ' marked dirty and will be saved with its new LineNo.
            MyBase.RemoveItem(index)
            ' ToList takes a snapshot, and marking a line dirty does not change the list being
            ' iterated.
            Call Me.ToList().ForEach(Sub(obj)
                                         If Not obj.IsDirty Then DirectCast(obj, Core.Transaction.ITransactionLine).MarkAsDirty()
                                     End Sub)
        End Sub

        ''' <summary>
        ''' Override to mark all other line item as dirty when a new child line item is added.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As JobJournalLine)
            MyBase.InsertItem(index, item)
            ' Child_Fetch turns list events off while adding, so lines loaded from the database
            ' are not marked dirty just by being loaded.
            If RaiseListChangedEvents Then
                Call Me.ToList().ForEach(Sub(obj)
                                             If Not obj.IsDirty Then DirectCast(obj, Core.Transaction.ITransactionLine).MarkAsDirty()
                                         End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Override the creation of a new line item to use default from line and batch.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object

            Dim NewLine As JobJournalLine = JobJournalLine.NewObject
            ' The previous line is taken before the new one is added, because afterwards the last
            ' line would be the new line itself; it is read from the root's Lines collection, and
            ' an empty journal gives Nothing.
            Dim PreviousLine As JobJournalLine = TryCast(Me.RootParent.Lines.LastOrDefault, JobJournalLine)

            ' The line is added before the defaults are applied so that it already has its parent
            ' when its properties are set and its rules run.
            MyBase.Add(NewLine)

            UpdateNewLineBatchValues(NewLine, PreviousLine)

            ' Runs the rules in the OnFetch state so that the new line shows its validation state
            ' at once without loading any offsets; Job is still 0 here.
            NewLine.RunLineValidationRefreshRules()

            Return NewLine

        End Function

        ''' <summary>
        ''' Update the initial defaults provided in the add new method.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(NewLine As JobJournalLine, previousLine As JobJournalLine)

            Dim Batch As JobJournal = TryCast(Me.RootParent, JobJournal)

            ' Without a journal root or a previous line the new line keeps the defaults from
            ' Child_Create.
            If Not Batch Is Nothing AndAlso Not previousLine Is Nothing Then

                If Batch.CopyPreviousLinesDescription Then NewLine.Description = previousLine.Description
                If Batch.CopyPreviousLinesReference Then NewLine.Reference = previousLine.Reference
                If Batch.CopyPreviousLinesDate Then NewLine.TransactionDate = previousLine.TransactionDate
                ' Runs after the copy of the reference, so with both options on the incremented
                ' reference wins over the plain copy.
                If Batch.IncrementReference Then NewLine.Reference = IncrementReference(previousLine.Reference)

            End If

        End Sub

        Private Shared Function IncrementReference(Reference As String) As String

            ' The increment itself is done by the shared command, based on the previous line's
            ' reference.
            Return Platform.Commands.CommonCommands.IncrementReferenceNumber(Reference)

        End Function

        Friend Function ContainsDeleted() As Boolean
            ' Only lines that had been saved before count: a line that is added and then removed
            ' before any save is still new and does not make this return True.
            For Each lineItem In MyBase.DeletedList
                If Not lineItem.IsNew Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As JobJournalLineList
            Return DataPortal.CreateChild(Of JobJournalLineList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As JobJournalLineList
            Return DataPortal.FetchChild(Of JobJournalLineList)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub


        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' List events are off during loading so that InsertItem does not mark the loaded lines
            ' dirty; Finally turns them back on even if a read fails.
            Me.RaiseListChangedEvents = False
            Try
                With edr
                    Do While .Read
                        Me.Add(JobJournalLine.GetObject(edr))
                    Loop
                End With
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

        Public ReadOnly Property RootParent As IJobJournalTransaction Implements IJobJournalTransactionLineList.RootParent
            Get
                ' Any parent that is not an IJobJournalTransaction makes this cast fail, and a
                ' list with no parent returns Nothing.
                Return CType(Me.Parent, IJobJournalTransaction)
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One outstanding job transaction that a journal line can offset, with its quantity, cost
    ''' centre, stage, product, location and accrual settings as loaded from the database.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobOffsetLine
        Inherits TransactionOffset(Of JobOffsetLine)
        Implements IJobOffset

#Region " Properties and Methods "

#Region " Interface Properties "

        Public Overrides ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
            Get
                ' Offsets are always valued in the base currency, which is also the currency whose
                ' decimal places are used for rounding below.
                Return BaseCurrencyDetails
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                Return Enumerations.PartyType.Customer
            End Get
        End Property

#End Region

#Region " Data Properties "

        Private Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostCentreProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)
        Public ReadOnly Property CostCentre As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
        End Property

        Private Shared ReadOnly _StageProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)
        Public ReadOnly Property Stage As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Public ReadOnly Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Private ReadOnly Property Product As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaximumAccrualValueProperty As Csla.PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumAccrualValue)
        ''' <summary>
        ''' Nothing means no cap applies; AccrualAmount treats it as Decimal.MaxValue.
        ''' </summary>
        Public ReadOnly Property MaximumAccrualValue As Decimal?
            Get
                Return GetProperty(_MaximumAccrualValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccrualUnitValueProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AccrualUnitValue)
        Friend ReadOnly Property AccrualUnitValue As Decimal
            Get
                Return GetProperty(_AccrualUnitValueProperty)
            End Get
        End Property

#End Region

#Region " Calculation Methods "


        Friend ReadOnly Property AccrualAmount As Decimal
            Get
                ' An offset with a zero amount accrues nothing, whatever its unit value.
                If Me.Amount = 0 Then Return 0
                ' The unit value times the quantity share from IJobOffset_Quantity is rounded away
                ' from zero to the base currency's decimals and compared to the cap by magnitude.
                ' A unit value of 2.5, a quantity of 3 and 2 decimals give 7.50; a cap of 5 makes
                ' the result 5, and with no cap the result is 7.50.
                If Math.Abs(Math.Round(Me.AccrualUnitValue * CType(Me, IJobOffset).Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) > Math.Abs(Me.MaximumAccrualValue.GetValueOrDefault(Decimal.MaxValue)) Then
                    ' When the cap applies it is returned as stored, with its own sign rather than
                    ' the sign of the product.
                    Return Me.MaximumAccrualValue.Value
                Else
                    Return Math.Round(Me.AccrualUnitValue * CType(Me, IJobOffset).Quantity, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                End If
            End Get
        End Property

#End Region

#Region " Object References "

        Friend ReadOnly Property CostCentreDetail As CostCentreDetailInfo
            Get
                ' The cost centre's work-in-progress and closing work-in-progress controls used in
                ' AddGeneralLedgerPostings come from this cache lookup.
                Return DetailInfoCache.GetCache().GetObject(Of CostCentreDetailInfo)(Me.CostCentre)
            End Get
        End Property


        Friend ReadOnly Property StageDetail As StageDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of StageDetailInfo)(Me.Stage)
            End Get
        End Property

        Friend ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Private ReadOnly Property ProductDetails As Inventory.ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(Me.Product)
            End Get
        End Property

        ''' <summary>
        ''' Get the job accrual control from the group or location. 
        ''' </summary>
        Friend ReadOnly Property AccrualControl As GeneralLedger.AccountDetailInfo
            Get
                ' Only a valid diminishing-stock product has a job accrual control. The product's
                ' posting method chooses between the product group and the stock location.
                ' LocationDetails uses a location id that OnFetch loads only when there is a
                ' product.
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.JobAccrualControl
                    Else
                        Return LocationDetails.JobAccrualControl
                    End If
                End If
                ' All other offsets get the lookup for id 0, and AddGeneralLedgerPostings decides
                ' from its IsValid whether to post accruals.
                Return DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

        ''' <summary>
        ''' Get the oosting and / transaction control from the location or group.
        ''' </summary>
        Friend ReadOnly Property ClosingInventoryControl As GeneralLedger.AccountDetailInfo
            Get
                ' This uses the same choice between group and location as AccrualControl, so both
                ' sides of an accrual posting follow the same setting.
                If ProductDetails.IsValid AndAlso ProductDetails.IsDiminishingStock Then
                    If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                        Return ProductDetails.Group.CostOfJobControl
                    Else
                        Return LocationDetails.CostOfJobControl
                    End If
                End If
                Return DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(0)
            End Get
        End Property

#End Region

        Private ReadOnly Property IJobOffset_Id As Integer Implements IJobOffset.Id
            Get
                Return MyBase.Id
            End Get
        End Property

        Private Property IJobOffset_Quantity As Decimal Implements IJobOffset.Quantity
            Get
                ' Scales the full quantity to the part being offset by dividing by Total over
                ' Amount. With Quantity 10, Total 200 and Amount 50 this is 10 divided by 4, which
                ' gives 2.5. The result is truncated to 10 decimal places.
                Return Me.Quantity.SafeDivide(MyBase.Total.SafeDivide(Me.Amount)).PrecisionTruncate(10)
            End Get
            Set(value As Decimal)

            End Set
        End Property

        Private ReadOnly Property IJobOffset_TransactionId As Integer Implements IJobOffset.TransactionId
            Get
                Return MyBase.TransactionId
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, JobId As Integer) As JobOffsetLine
            Return DataPortal.FetchChild(Of JobOffsetLine)(edr, JobId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, JobId As Integer)
            ' JobId is passed through the data portal but is not used in loading the row.
            OnFetch(edr)
        End Sub

        Private Sub Child_Insert(parent As JobJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As JobJournalLine)
            OnInsertUpdate(parent)
        End Sub

        Private Sub OnFetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("JobJournalLineOffsetId"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                ' Total is the net of the row's debit and credit, so a credit gives a negative
                ' total.
                LoadProperty(_TotalProperty, .GetDecimal("Debit") - .GetDecimal("Credit"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                ' Outstanding is scaled only when there is a quantity. Debit 100, Credit 0,
                ' Quantity 4 and an outstanding quantity of 3 give 25 times 3, which is 75. A row
                ' with quantity 0 leaves Outstanding and AmountDue at their defaults.
                If .GetDecimal("Quantity") <> 0 Then
                    LoadProperty(_OutstandingProperty, Math.Round((.GetDecimal("Debit") - .GetDecimal("Credit")) / .GetDecimal("Quantity") * .GetDecimal("Outstanding"), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    ' A MaximumOutstandingAmount that is null means no limit. Otherwise a cap of
                    ' 60 would turn the 75 above into 60, compared by magnitude and stored with
                    ' its own sign.
                    If Math.Abs(Outstanding) > Math.Abs(.GetNullableDecimal("MaximumOutstandingAmount").GetValueOrDefault(Decimal.MaxValue)) Then
                        LoadProperty(_OutstandingProperty, .GetDecimal("MaximumOutstandingAmount"))
                    End If
                End If
                LoadProperty(_SettlementDiscountProperty, 0D)
                LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_AmountDueProperty, Outstanding)
                LoadProperty(_DiscountAmountProperty, 0D)
                LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                LoadProperty(_StageProperty, .GetInteger("StageId"))
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                If Product <> 0 Then
                    ' The accrual values and the location are read only for rows that have a
                    ' product, so offsets without a product keep the defaults for these fields.
                    LoadProperty(_AccrualUnitValueProperty, .GetDecimal("AccrualUnitValue"))
                    LoadProperty(_MaximumAccrualValueProperty, .GetNullableDecimal("MaximumAccrualValue"))
                    LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                End If

                ' Only offsets that are not yet posted have their amount rule checked when they
                ' are loaded; posted ones load without that check.
                If Not edr.GetBoolean("IsPosted") Then
                    ValidationRules.CheckRules(_AmountProperty)
                End If

            End With
        End Sub

        Private Sub OnInsertUpdate(parent As JobJournalLine)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeJobJournalLineOffset]"
                    With cmd
                        .Parameters.AddWithValue("@JobJournalLineOffsetId", Me.Id).Direction = ParameterDirection.InputOutput
                        ' parent.Id is read after the line's own save, so a new line's offsets are
                        ' stored against the key that line has just received.
                        .Parameters.AddWithValue("@JobJournalLineId", parent.Id)
                        .Parameters.AddWithValue("@Amount", Me.Amount)
                        .Parameters.AddWithValue("@TransactionId", Me.TransactionId)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION-KEY-PLACEHOLDER")
                        .ExecuteNonQuery()

                        ' As for the line, only a new offset takes the key returned in the output
                        ' parameter.
                        If MyBase.IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@JobJournalLineOffsetId").Value))
                    End With
                End Using
            End Using
        End Sub


#End Region

    End Class

    ''' <summary>
    ''' The list of offsets for one journal line, filled by a single stored procedure call for a
    ''' line and job and saved one item at a time against that line.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobOffsetLineList
        Inherits CalvefenBusinessListBase(Of JobOffsetLineList, JobOffsetLine)

#Region " Constructors "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As JobOffsetLineList
            Return DataPortal.CreateChild(Of JobOffsetLineList)()
        End Function

        Friend Shared Function GetList(Id As Integer, JobId As Integer) As JobOffsetLineList
            Return DataPortal.FetchChild(Of JobOffsetLineList)(Id, JobId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(Id As Integer, JobId As Integer)
            ' Events stay off while the rows are added and are turned back on in Finally, even
            ' when the query throws.
            Me.RaiseListChangedEvents = False
            Try
                Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[jc].[getJobJournalLineOffsets]"
                        ' Both the line id and the job id are passed, so the procedure receives
                        ' the line being edited as well as the job whose transactions are listed;
                        ' for an unsaved line the id is still the temporary one.
                        cmd.Parameters.AddWithValue("@JobJournalLineId", Id)
                        cmd.Parameters.AddWithValue("@JobId", JobId)
                        Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                            With edr
                                Do While .Read
                                    Me.Add(JobOffsetLine.GetObject(edr, JobId))
                                Loop
                            End With
                        End Using
                    End Using
                End Using
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

        Public Sub Child_Update(journal As JobJournal, line As JobJournalLine)
            Me.RaiseListChangedEvents = False
            Try
                ' Each current item is saved with the line as its parent, so the merge procedure
                ' links it to that line's id.
                For Each child As JobOffsetLine In Me
                    DataPortal.UpdateChild(child, line)
                Next
            Finally
                Me.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

    End Class

End Namespace
